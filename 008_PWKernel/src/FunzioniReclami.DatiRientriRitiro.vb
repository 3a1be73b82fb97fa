' Keeps the return and pickup data of complaint records (dt_reclami) in step with the rows in
' dt_reclami_ddtfor that link each complaint to supplier DDT lines, and reads complaint
' attachments from dt_reclami_all. Each operation has up to three overloads. The outermost opens
' its own connections and transaction, commits only when the inner call returns True, and rolls
' back otherwise. The middle one opens only a read connection and leaves commit or rollback to the
' caller's transaction. The core overload does the work, reading complaint types on the read
' connection and writing inside the transaction. Every method logs an exception and returns False
' or Nothing instead of rethrowing it.
Imports System.Web
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports Serialization
Imports System.Web.Hosting


Imports OfficeOpenXml


Partial Public Class FunzioniReclami

    ''' <summary>
    ''' Removes every dt_reclami_ddtfor row for the given DDT line and then recomputes totals and
    ''' state on the complaints that were linked to it. It neither commits nor rolls back, so a
    ''' False result leaves the caller to roll back its transaction.
    ''' </summary>
    Public Function EliminaRigaDDTRientrodaChiaveRigaDDT(ByRef DBdataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ObjRigaDDT As FunzioniDDTFornitore.RigaDDT) As Boolean
        Try
            ' The complaint keys are taken before the delete runs, so the recalculation below
            ' still reaches the complaints whose links are being removed.
            Dim ListaReclami As ArrayList = RecuperaListaChiaviReclamiDaRigaDDTFor(DBdata, DBdataTran, ObjRigaDDT.Chiave, 0)

            Dim param As New Collections.Specialized.StringCollection
            param.Add("CHIAVERIGADDT=" & ObjRigaDDT.Chiave)
            ' With the company mode on, a row matches when it has no company or has the logged-in
            ' company, so shared rows are deleted as well.
            If UsaDittaNuovo Then
                param.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Utility.ValidateSQL(If(Login.Azienda, "")) & "')")
            End If
            ' Only a negative result counts as a failure, so a line with no linked rows deletes
            ' nothing and still succeeds.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_reclami_ddtfor", param, True) < 0 Then
                Throw New Exception("er_delete_dt_reclami_ddtfor_CHIAVERIGADDT_" & ObjRigaDDT.Chiave)
            End If


            'aggiorno i reclami se presenti
            If ListaReclami IsNot Nothing AndAlso ListaReclami.Count > 0 Then
                ' The recalculation uses the same transaction, so it sees the rows as they are
                ' after the delete.
                If Not AggiornaDatiRientriSuReclami(DBdataRead, DBdata, DBdataTran, ListaReclami) Then
                    Throw New Exception("er_AggiornaDatiRientriSuReclami")
                End If
            End If


            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Two connections with the same connection string: DBRead serves lookups outside the
    ''' transaction, and DBData carries the transaction that every write runs in.
    ''' </summary>
    Public Function AggiornaDatiRientriSuReclami(ListaReclami As ArrayList) As Boolean
        Dim DBRead As New OdbcConnection
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBRead.ConnectionString = Login.DBAziendaString
            DBRead.Open()
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not AggiornaDatiRientriSuReclami(DBRead, DBData, DBDataTran, ListaReclami) Then
                Throw New Exception("er_AggiornaDatiRientriSuReclami")
            End If

            ' Committed only after the whole list is processed, so a failure on any complaint
            ' discards the updates already made to the earlier ones.
            DBDataTran.Commit()
            DBData.Close()
            DBRead.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If

            Return False
        Finally
            ' Closes both connections on every path, including after a rollback.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
            If DBRead.State <> ConnectionState.Closed Then
                DBRead.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open transaction. It opens only the read connection and
    ''' never commits or rolls back.
    ''' </summary>
    Public Function AggiornaDatiRientriSuReclami(DBdata As OdbcConnection, DBdataTran As OdbcTransaction, ListaChiaviRecl As ArrayList) As Boolean
        Dim DBRead As New OdbcConnection

        Try
            DBRead.ConnectionString = Login.DBAziendaString
            DBRead.Open()

            If Not AggiornaDatiRientriSuReclami(DBRead, DBdata, DBdataTran, ListaChiaviRecl) Then
                Throw New Exception("er_AggiornaDatiRientriSuReclami")
            End If

            DBRead.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBRead.State <> ConnectionState.Closed Then
                DBRead.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Processes each complaint key in turn. It loads the complaint within the transaction, sums
    ''' the active link rows, derives the new state, writes the totals back, and sends a
    ''' notification when one was chosen. The first failure stops the loop and returns False, and
    ''' the updates already made stay pending in the caller's transaction.
    ''' </summary>
    Public Function AggiornaDatiRientriSuReclami(DbdataRead As OdbcConnection, DBdata As OdbcConnection, DBdataTran As OdbcTransaction, ListaChiaviRecl As ArrayList) As Boolean
        Try

            Dim SQLQuery As String = ""
            Dim DBCmd As OdbcCommand = Nothing
            Dim DBDataAdp As OdbcDataAdapter = Nothing
            Dim TbQta As DataTable = Nothing
            Dim QtaRicevuta As Decimal = 0
            Dim CollRicevuti As Integer = 0
            Dim DtaRicevuta As Integer = 0
            Dim StatoReclamo As StatoReclamo = StatoReclamo.NonImpostato
            Dim TipoNotifica As String = ""

            ' Loaded once per call on the read connection and reused for every complaint in the
            ' list.
            Dim ListaTipologieReclamo As Dictionary(Of Integer, TipologiaReclamo) = RecuperaListaTipologieReclami(DbdataRead, False)
            Dim ObjTipoReclamo As New TipologiaReclamo
            Dim ObjTestataRecl As New Reclamo

            If ListaChiaviRecl IsNot Nothing AndAlso ListaChiaviRecl.Count > 0 Then

                ' Items are converted to Integer, so a list holding anything else raises an error
                ' and the method returns False.
                For Each ChiaveReclamo As Integer In ListaChiaviRecl

                    ObjTestataRecl = RecuperaReclamo(DBdata, DBdataTran, ChiaveReclamo)
                    ' A key of zero or less means the complaint was not found in this company's
                    ' data.
                    If ObjTestataRecl.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaReclamo_" & ChiaveReclamo)
                    End If

                    ' An unknown type falls back to a new object instead of raising
                    ' KeyNotFoundException, and the key check below then rejects it.
                    ObjTipoReclamo = If(ListaTipologieReclamo.ContainsKey(ObjTestataRecl.TipologiaReclamo), ListaTipologieReclamo(ObjTestataRecl.TipologiaReclamo), New TipologiaReclamo)
                    If ObjTipoReclamo.Chiave <= 0 Then
                        Throw New Exception("er_ListaTipologieReclamo_" & ObjTestataRecl.TipologiaReclamo)
                    End If

                    StatoReclamo = ObjTestataRecl.StatoReclamo

                    ' Reset for each complaint, because the query returns no row when no active
                    ' link rows remain, and values from the previous complaint must not carry
                    ' over.
                    QtaRicevuta = 0
                    CollRicevuti = 0
                    DtaRicevuta = 0
                    TipoNotifica = ""

                    ' Only link rows with an empty STATO are counted. Grouping by a single
                    ' complaint key yields at most one row, and MAX gives 0 through COALESCE when
                    ' no dates are present.
                    SQLQuery = "SELECT SUM(QTA) as QTA,SUM(COLLI) as COLLI,COALESCE(MAX(DATARIC),0) AS DATARIC FROM dt_reclami_ddtfor" &
                    " WHERE (STATO IS NULL OR STATO='')"
                    If UsaDittaNuovo Then
                        SQLQuery &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                    End If

                    SQLQuery &= " AND CHIAVERECLAMO=" & ObjTestataRecl.Chiave
                    SQLQuery &= " GROUP BY CHIAVERECLAMO"

                    DBCmd = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
                    If UsaDittaNuovo Then
                        ' ODBC binds parameters by position, so they must be added in the same
                        ' order as the ? marks; the names are ignored.
                        DBCmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
                    End If
                    DBDataAdp = New OdbcDataAdapter(DBCmd)
                    TbQta = New DataTable
                    DBDataAdp.Fill(TbQta)

                    ' Runs at most once, because of the GROUP BY on a single key.
                    For Each Rigariclotto In TbQta.Rows

                        QtaRicevuta = Rigariclotto("QTA")
                        CollRicevuti = Rigariclotto("COLLI")
                        DtaRicevuta = Rigariclotto("DATARIC")

                    Next

                    ''verifico lo stato del reclamo:
                    If CInt(StatoReclamo) <= 4 Then '(solo per gli stati minori di "Reclamo rientrato" forzo lo stato)
                        ' Only states numbered 4 or below are recalculated. Example with 10
                        ' claimed: 10 received gives AnalisiCompletata with "completaanalisi" for
                        ' CommercialeRicezione, or AttesaAnalisi with "inviaaqualita" for the
                        ' quality section, and other sections keep their state. 4 received gives
                        ' Rientrato with "inviaamagazzino". 0 received gives AttesaRientro with no
                        ' notification. The comparison is an exact Decimal equality.
                        If ObjTestataRecl.QuantitaReclamo = QtaRicevuta Then
                            If ObjTipoReclamo.TipoSezione = SezioneTipoReclamo.CommercialeRicezione Then 'imposto tipo email cooresata solo per le ricezioni.

                                StatoReclamo = StatoReclamo.AnalisiCompletata 'STATO ANALISI COMPLETATA
                                TipoNotifica = "completaanalisi"
                            ElseIf ObjTipoReclamo.TipoSezione = SezioneTipoReclamo.CommercialeRicezioneQualità Then

                                StatoReclamo = StatoReclamo.AttesaAnalisi 'STATO ATTESA ANALISI
                                TipoNotifica = "inviaaqualita"
                            End If


                        Else
                            If QtaRicevuta = 0 Then
                                StatoReclamo = StatoReclamo.AttesaRientro
                            Else
                                StatoReclamo = StatoReclamo.Rientrato
                                TipoNotifica = "inviaamagazzino"
                            End If
                        End If
                    End If


                    ' The totals and state are written even when they have not changed, and
                    ' PWDATA, PWUTENTE and PWPROGRAMMA record who made the change and from where.
                    SQLQuery = "UPDATE dt_reclami SET "
                    SQLQuery &= " PWDATA=CURRENT_TIMESTAMP,"
                    SQLQuery &= " PWUTENTE=?,"
                    SQLQuery &= " PWPROGRAMMA=?,"
                    SQLQuery &= " STATORECLAMO=" & CInt(StatoReclamo) & ","
                    SQLQuery &= " QTARIC=" & QtaRicevuta.ToSql(6) & ","
                    SQLQuery &= " COLLIRIC=" & CollRicevuti & ","
                    SQLQuery &= " DATARIC=" & DtaRicevuta
                    SQLQuery &= " WHERE CHIAVE=" & ObjTestataRecl.Chiave

                    If UsaDittaNuovo Then
                        SQLQuery &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                    End If

                    DBCmd = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
                    DBCmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
                    DBCmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
                    If UsaDittaNuovo Then
                        DBCmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
                    End If
                    ' Exactly one row must change. Zero rows (for example, a complaint of another
                    ' company) or several rows abort the whole list.
                    If DBCmd.ExecuteNonQuery <> 1 Then
                        Throw New Exception("er_update_AggiornaDatiRientriSuReclami_" & ObjTestataRecl.Chiave)
                    End If

                    'Inviare una mail ad ogni passaggio di stato.
                    If If(TipoNotifica, "").Trim <> "" Then
                        ' Sent whenever a notification type was chosen above, even if the stored
                        ' state already had that value. A failure to build it aborts the update.
                        If Not CostruisciNotifica(DBdata, DBdataTran, TipoNotifica, ObjTestataRecl, ObjTipoReclamo) Then
                            Throw New Exception("er_CostruisciNotificaqualita_" & ObjTestataRecl.Chiave)
                        End If
                    End If
                Next

            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and transaction around the propagation, commits on success and
    ''' rolls back on failure.
    ''' </summary>
    Public Function AggiornaRiferimentiDDTRientro(ChiaveDDT As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not AggiornaRiferimentiDDTRientro(DBData, DBDataTran, ChiaveDDT) Then
                Throw New Exception("er_AggiornaRiferimentiDDTRientro_" & ChiaveDDT)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Copies the number, date and movements date from the supplier DDT header onto every link row
    ''' of that DDT. It then recomputes DATARIC on the linked complaints as the latest DATARIC among
    ''' all their link rows.
    ''' </summary>
    Public Function AggiornaRiferimentiDDTRientro(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ChiaveDDT As Integer) As Boolean
        Try
            ' Built with the same Login, so the header is read under the same user and company
            ' context.
            Dim ObjFunzioniDDTFor As New FunzioniDDTFornitore(Login)
            Dim TestataDDTFor As FunzioniDDTFornitore.TestataDDTFornitore = ObjFunzioniDDTFor.RecuperaTestataDDTFornitore(DBData, DBDataTran, ChiaveDDT)
            If TestataDDTFor.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataDDTFornitore_" & ChiaveDDT)
            End If


            Dim SQLQuery As String

            SQLQuery = "UPDATE dt_reclami_ddtfor"
            SQLQuery &= " SET PWDATA = CURRENT_TIMESTAMP,"
            SQLQuery &= " PWUTENTE=?,"
            SQLQuery &= " PWPROGRAMMA=?"
            ' A field is overwritten only when the header supplies a value, so an empty number or
            ' an invalid date leaves the stored column as it was.
            If TestataDDTFor.NumeroDDT.IsNotEmpty Then
                SQLQuery &= ", NUMERODDT='" & Utility.ValidateSQL(If(TestataDDTFor.NumeroDDT, "")) & "'"
            End If
            If Utility.IsDate(TestataDDTFor.DataDDT) Then
                ' The date is appended as a bare number, so the column is compared and stored as
                ' an integer.
                SQLQuery &= ", DATADDT=" & TestataDDTFor.DataDDT
            End If
            If Utility.IsDate(TestataDDTFor.DataMovimenti) Then
                SQLQuery &= ", DATARIC=" & TestataDDTFor.DataMovimenti
            End If
            SQLQuery &= " WHERE CHIAVEDDT = " & TestataDDTFor.Chiave

            Dim DBCmd As New OdbcCommand(SQLQuery, DBData, DBDataTran)
            DBCmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            DBCmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' No link rows for this DDT means there is nothing to propagate, which is treated as
            ' success.
            If DBCmd.ExecuteNonQuery <= 0 Then
                Return True
            End If

            ' Only complaints linked to this delivery note get DATARIC recomputed.
            SQLQuery = "UPDATE dt_reclami SET DATARIC = (SELECT COALESCE(MAX(DATARIC), 0) FROM dt_reclami_ddtfor WHERE dt_reclami_ddtfor.CHIAVERECLAMO = dt_reclami.CHIAVE)"
            SQLQuery &= " WHERE CHIAVE IN (SELECT CHIAVERECLAMO FROM dt_reclami_ddtfor WHERE CHIAVEDDT = " & TestataDDTFor.Chiave & ")"

            ' This recomputation uses all link rows whatever their STATO, applies no company
            ' filter and does not set PWDATA. The number of rows it affects is not checked.
            DBCmd = New OdbcCommand(SQLQuery, DBData, DBDataTran)
            DBCmd.ExecuteNonQuery()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a transactional write connection and a separate read connection, commits when the core
    ''' overload succeeds, and rolls back otherwise.
    ''' </summary>
    Public Function ModificaDatiRitiro(ChiaveReclamo As Integer, CodiceRitiro As String, DataRitiro As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBRead As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            DBRead.ConnectionString = Login.DBAziendaString
            DBRead.Open()

            If Not ModificaDatiRitiro(DBRead, DBData, DBDataTran, ChiaveReclamo, CodiceRitiro, DataRitiro) Then
                Throw New Exception("er_ModificaDatiRitiro")
            End If

            DBDataTran.Commit()
            DBData.Close()
            DBRead.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
            If DBRead.State <> ConnectionState.Closed Then
                DBRead.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold a transaction. It opens only the read connection for the type
    ''' lookup.
    ''' </summary>
    Public Function ModificaDatiRitiro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveReclamo As Integer, CodiceRitiro As String, DataRitiro As Integer) As Boolean
        Dim DBRead As New OdbcConnection
        Try
            DBRead.ConnectionString = Login.DBAziendaString
            DBRead.Open()

            If Not ModificaDatiRitiro(DBRead, DBdata, DBdataTran, ChiaveReclamo, CodiceRitiro, DataRitiro) Then
                Throw New Exception("er_ModificaDatiRitiro")
            End If

            DBRead.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBRead.State <> ConnectionState.Closed Then
                DBRead.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Sets the pickup code and date on one complaint and derives its new state. It spreads the
    ''' same pickup data to other eligible complaints of the same order, then sends the quality
    ''' notification when the state becomes AttesaAnalisi.
    ''' </summary>
    Public Function ModificaDatiRitiro(ByRef DBdataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveReclamo As Integer, CodiceRitiro As String, DataRitiro As Integer) As Boolean
        Try

            Dim ListaTipologieReclamo As Dictionary(Of Integer, TipologiaReclamo) = RecuperaListaTipologieReclami(DBdataRead, False)

            'recupero tipologia e dati del reclamo
            Dim ObjReclamo As Reclamo = RecuperaReclamo(DBdata, DBdataTran, ChiaveReclamo)
            If ObjReclamo.Chiave <= 0 Then
                Throw New Exception("er_RecuperaReclamo_" & ChiaveReclamo)
            End If

            ' Direct indexing: an unknown type raises KeyNotFoundException, which is caught and
            ' turns into False.
            Dim ObjTipoReclamo As TipologiaReclamo = ListaTipologieReclamo(ObjReclamo.TipologiaReclamo)
            If ObjTipoReclamo.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTIpoReclamo_" & ObjReclamo.TipologiaReclamo)
            End If


            Dim Sqlquery As String = ""
            Dim DBCmd As OdbcCommand = Nothing


            Dim StatoReclamo As StatoReclamo = ObjReclamo.StatoReclamo
            Dim ListaReclami As ArrayList = Nothing

            'verifico risultato 
            If VerificaPresenzaDDTRientroReclamoDaReclamo(DBdata, DBdataTran, ObjReclamo.Chiave) = stResult.Eseguito Then
                ' QtaRicevuta is the value stored on the complaint record; it is not recomputed
                ' here.
                If ObjReclamo.QuantitaReclamo = ObjReclamo.QtaRicevuta Then
                    If ObjTipoReclamo.TipoSezione = SezioneTipoReclamo.CommercialeRicezione Then 'imposto tipo email cooresata solo per le ricezioni.

                        StatoReclamo = StatoReclamo.AnalisiCompletata 'STATO ANALISI COMPLETATA

                    ElseIf ObjTipoReclamo.TipoSezione = SezioneTipoReclamo.CommercialeRicezioneQualità Then

                        StatoReclamo = StatoReclamo.AttesaAnalisi 'STATO ATTESA ANALISI

                    End If
                Else
                    StatoReclamo = StatoReclamo.Rientrato 'STATO RECLAMO RIENTRATO
                End If
            Else
                If If(CodiceRitiro, "").Trim <> "" Then

                    StatoReclamo = StatoReclamo.AttesaRientro
                    ' Other complaints of the same order are loaded only when a pickup code is set
                    ' and the order key is positive.
                    If ObjReclamo.KOrdineColl > 0 Then ListaReclami = RecuperaListaReclamiDaOrdVen(DBdata, DBdataTran, ObjReclamo.KOrdineColl)
                Else
                    StatoReclamo = StatoReclamo.DaRitirare
                End If
            End If

            ' ARCHIVIATO is forced to 0, so saving pickup data always brings the complaint back
            ' from the archive.
            Sqlquery = "UPDATE dt_reclami SET"
            Sqlquery &= " PWDATA=CURRENT_TIMESTAMP,"
            Sqlquery &= " PWUTENTE=?,"
            Sqlquery &= " PWPROGRAMMA=?,"
            Sqlquery &= " STATORECLAMO=" & CInt(StatoReclamo) & ","
            Sqlquery &= " ARCHIVIATO=0,"
            Sqlquery &= " CODICERITIRO=?,"
            Sqlquery &= " DATARITIRO=" & DataRitiro
            Sqlquery &= " WHERE CHIAVE=" & ChiaveReclamo

            If UsaDittaNuovo Then
                Sqlquery &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            End If

            DBCmd = New OdbcCommand(Sqlquery, DBdata, DBdataTran)
            DBCmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            DBCmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' A null result from the validation is written as an empty code.
            DBCmd.Parameters.AddWithValue("@CODICERITIRO", If(Utility.ValidateString(CodiceRitiro, MatchType.Libero), ""))
            If UsaDittaNuovo Then
                DBCmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            End If
            ' Exactly one row must change, otherwise the whole operation fails and the caller
            ' rolls back.
            If DBCmd.ExecuteNonQuery() <> 1 Then
                Throw New Exception("er_update_dt_reclami_" & ChiaveReclamo)
            End If


            ' Spreading happens only when the new state is AttesaRientro and other complaints of
            ' the same order exist.
            If StatoReclamo = FunzioniReclami.StatoReclamo.AttesaRientro AndAlso ListaReclami IsNot Nothing AndAlso ListaReclami.Count > 0 Then
                For Each ObjReclamoColl As Reclamo In ListaReclami
                    ' Skips the complaint itself, complaints that already have a pickup code, and
                    ' those whose state number is 3 or higher.
                    If ObjReclamoColl.Chiave <> ObjReclamo.Chiave AndAlso If(ObjReclamoColl.CodiceRitiro, "").Trim = "" AndAlso CInt(ObjReclamoColl.StatoReclamo) < 3 Then
                        'controllo incrociato su tipologia
                        ObjTipoReclamo = ListaTipologieReclamo(ObjReclamoColl.TipologiaReclamo)
                        ' Only the two commercial reception sections receive the shared pickup
                        ' data; complaints of other types are left untouched. Reassigning
                        ' ObjTipoReclamo here does not affect the notification below, because this
                        ' loop runs only in the AttesaRientro state.
                        If ObjTipoReclamo.Chiave > 0 AndAlso (ObjTipoReclamo.TipoSezione = SezioneTipoReclamo.CommercialeRicezione OrElse
                            ObjTipoReclamo.TipoSezione = SezioneTipoReclamo.CommercialeRicezioneQualità) Then

                            Sqlquery = "UPDATE dt_reclami SET"
                            Sqlquery &= " PWDATA=CURRENT_TIMESTAMP,"
                            Sqlquery &= " PWUTENTE=?,"
                            Sqlquery &= " PWPROGRAMMA=?,"
                            Sqlquery &= " STATORECLAMO=" & CInt(StatoReclamo) & ","
                            Sqlquery &= " ARCHIVIATO=0,"
                            Sqlquery &= " CODICERITIRO=?,"
                            Sqlquery &= " DATARITIRO=" & DataRitiro
                            Sqlquery &= " WHERE CHIAVE=" & ObjReclamoColl.Chiave

                            If UsaDittaNuovo Then
                                Sqlquery &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                            End If

                            DBCmd = New OdbcCommand(Sqlquery, DBdata, DBdataTran)
                            DBCmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
                            DBCmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
                            DBCmd.Parameters.AddWithValue("@CODICERITIRO", If(Utility.ValidateString(CodiceRitiro, MatchType.Libero), ""))
                            If UsaDittaNuovo Then
                                DBCmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
                            End If
                            ' A failed update of any other complaint aborts the whole operation,
                            ' including the main complaint's update.
                            If DBCmd.ExecuteNonQuery() <> 1 Then
                                Throw New Exception("er_update_dt_reclami_" & ObjReclamoColl.Chiave)
                            End If
                        End If
                    End If

                Next
            End If


            'Inviare una mail ad ogni passaggio di stato.
            If StatoReclamo = FunzioniReclami.StatoReclamo.AttesaAnalisi Then
                ' AttesaAnalisi is the only state that sends a notification from here.
                If Not CostruisciNotifica(DBdata, DBdataTran, "inviaaqualita", ObjReclamo, ObjTipoReclamo) Then
                    Throw New Exception("er_CostruisciNotificaqualita_" & ObjReclamo.Chiave)
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Maps the reader's current row. A column that cannot be converted is logged, and Nothing is
    ''' returned for that row.
    ''' </summary>
    Private Function RiempiStrutturaAllegatoReclamo(ByRef DBRead As OdbcDataReader) As AllegatoReclamo
        Try
            Dim allegato As New AllegatoReclamo
            allegato.Chiave = DBRead.Item("CHIAVE")
            allegato.KReclamo = DBRead.Item("CHIAVERECLAMO")
            allegato.CodiceDocumento = DBRead.Item("CODICEDOCUMENTO")
            allegato.Descrizione = DBRead.Item("DESCRIZIONE")
            allegato.TipoDocumento = DBRead.Item("TIPODOCUMENTO")
            allegato.Auto = DBRead.Item("AUTO")

            Return allegato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and reads without a transaction.
    ''' </summary>
    Public Function RecuperaAllegatoReclamo(Chiave As Integer) As AllegatoReclamo
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim riturnAllegato As AllegatoReclamo = RecuperaAllegatoReclamo(DBData, Nothing, Chiave)

            DBData.Close()

            Return riturnAllegato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaAllegatoReclamo(ByRef DBdata As OdbcConnection, Chiave As Integer) As AllegatoReclamo
        Try
            Return RecuperaAllegatoReclamo(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up one attachment by key, filtered by company when that mode is on. It returns Nothing
    ''' when no row matches; if several rows match, the last one read is kept.
    ''' </summary>
    Public Function RecuperaAllegatoReclamo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As AllegatoReclamo
        Try

            Dim cmdtext As String = "SELECT * FROM dt_reclami_all WHERE CHIAVE=" & Chiave

            If UsaDittaNuovo Then
                cmdtext &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            End If

            Dim DBCmd As OdbcCommand = Nothing
            ' The transaction is passed to the command only when present, so the same code serves
            ' reads inside and outside a transaction.
            If DBdataTran Is Nothing Then
                DBCmd = New OdbcCommand(cmdtext, DBdata)
            Else
                DBCmd = New OdbcCommand(cmdtext, DBdata, DBdataTran)
            End If
            If UsaDittaNuovo Then
                DBCmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            End If

            Dim DBRead As OdbcDataReader = DBCmd.ExecuteReader
            Dim objAllegato As AllegatoReclamo = Nothing
            While DBRead.Read
                objAllegato = RiempiStrutturaAllegatoReclamo(DBRead)
            End While
            DBRead.Close()

            Return objAllegato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection for the list lookup and returns Nothing on any error.
    ''' </summary>
    Public Function RecuperaAllegatiReclamo(KReclamo As Integer, Optional TipiDoc As IEnumerable(Of String) = Nothing, Optional Pubblicazione As FunzioniDocumentale.Pubblicazione = FunzioniDocumentale.Pubblicazione.NonSpecificata) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim riturnAllegati As ArrayList = RecuperaAllegatiReclamo(DBData, KReclamo, TipiDoc, Pubblicazione)

            DBData.Close()

            Return riturnAllegati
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
    ''' Forwards with no transaction, passing the type filter and publication option unchanged.
    ''' </summary>
    Public Function RecuperaAllegatiReclamo(ByRef DBdata As OdbcConnection, KReclamo As Integer, Optional TipiDoc As IEnumerable(Of String) = Nothing, Optional Pubblicazione As FunzioniDocumentale.Pubblicazione = FunzioniDocumentale.Pubblicazione.NonSpecificata) As ArrayList
        Try
            Return RecuperaAllegatiReclamo(DBdata, Nothing, KReclamo, TipiDoc, Pubblicazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
