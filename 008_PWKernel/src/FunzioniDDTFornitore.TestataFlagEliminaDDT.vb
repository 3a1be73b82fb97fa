' Keeps supplier DDT headers in the company database consistent. It copies header references onto
' DDT rows and warehouse movements, sets the printed and sent flags, checks that a DDT number is
' not already used for a supplier, and deletes a DDT together with its rows and any archive data.
' Most operations come in pairs. The public overload opens its own connection and transaction,
' calls the overload that takes a connection and transaction, then commits on True or rolls back
' when that call returns False. The inner overloads log any exception through Utility.LogRecord
' and return False. They never commit a transaction they were handed, so callers that already hold
' one must commit it themselves.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniDDTFornitore

    ''' <summary>
    ''' Copies header number, date and supplier onto every dt_ddtfor_rows row with this CHIAVEDDT,
    ''' and onto the matching dt_maga_mov movements. PWDATA, PWUTENTE and PWPROGRAMMA are always
    ''' stamped. A Nothing string or a zero date leaves that column unchanged, so callers pass only
    ''' what changed. Everything runs on the caller's transaction and nothing is committed here; a
    ''' failure, including a locked movement date, is logged and returns False so the caller can
    ''' roll back.
    ''' </summary>
    Private Function AggiornaRiferimentiTestataDDTFornitoreSuRigheDDTeMovimentiMagazzino(ByRef DBdata As System.Data.Odbc.OdbcConnection,
                                                                                         ByRef DBdataTran As System.Data.Odbc.OdbcTransaction,
                                                                                         ByVal ChiaveDDT As Integer,
                                                                                         ByVal NumeroDDT As String,
                                                                                         ByVal DataDDT As Integer,
                                                                                         ByVal DataMovimenti As Integer,
                                                                                         ByVal CodiceFornitore As String,
                                                                                         Optional AggiornaDataMovimenti As Boolean = True) As Boolean
        Try
            Dim StringaSQL As String
            StringaSQL = "UPDATE dt_ddtfor_rows"
            StringaSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            StringaSQL &= " PWUTENTE='" & Login.Utente & "',"
            StringaSQL &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' Nothing skips the column, but an empty string is still written, so passing "" blanks
            ' the number rather than leaving it alone.
            If NumeroDDT IsNot Nothing Then StringaSQL &= " NUMERODDT='" & Utility.ValidateString(NumeroDDT & "", TelnoVan.TelnoVan.MatchType.SQL) & "',"
            ' Dates are integers here, and zero means "not supplied".
            If DataDDT <> 0 Then StringaSQL &= " DATADDT=" & DataDDT & ","
            If CodiceFornitore IsNot Nothing Then StringaSQL &= " CODICEFORNITORE='" & Utility.ValidateString(CodiceFornitore & "", TelnoVan.TelnoVan.MatchType.SQL) & "',"

            ' The audit assignments always end with a comma, so the SET list is never empty and
            ' this trim always removes exactly the trailing separator before WHERE is appended.
            If StringaSQL.EndsWith(",") Then StringaSQL = StringaSQL.TrimEnd(",")
            StringaSQL &= " WHERE CHIAVEDDT=" & ChiaveDDT
            Dim dbCommand As New OdbcCommand(StringaSQL, DBdata, DBdataTran)
            dbCommand.ExecuteNonQuery()

            'Aggiornamento righe DT_MAGA_MOV relative al DDT
            If AggiornaDataMovimenti Then
                ' The lock check runs even when DataMovimenti is zero, although the DATA column is
                ' written only for a non-zero date. Throwing here lands in the Catch after the row
                ' update has already executed, so that update is undone only if the caller rolls
                ' back.
                If Login.DataMovimentoBloccata(DataMovimenti) Then Throw New Exception("er_DATABLOCKMOV")
            End If
            StringaSQL = "UPDATE dt_maga_mov"
            StringaSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            StringaSQL &= " PWUTENTE='" & Login.Utente & "',"
            StringaSQL &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            If NumeroDDT IsNot Nothing Then StringaSQL &= " NUMERODDT='" & Utility.ValidateString(NumeroDDT & "", TelnoVan.TelnoVan.MatchType.SQL) & "',"
            If DataDDT <> 0 Then StringaSQL &= " DATADDT=" & DataDDT & ","
            ' DATA changes only when both the flag is set and a date is given. With
            ' AggiornaDataMovimenti False, movements keep their own date even if DataMovimenti is
            ' non-zero.
            If AggiornaDataMovimenti AndAlso DataMovimenti <> 0 Then StringaSQL &= " DATA=" & DataMovimenti & ","
            If CodiceFornitore IsNot Nothing Then
                ' A supplier change also rewrites TIPOELEMENTO, so the element type and element
                ' code of the movement are set together.
                StringaSQL &= " TIPOELEMENTO='FORNITORE',"
                StringaSQL &= " CODICEELEMENTO='" & Utility.ValidateString(CodiceFornitore & "", TelnoVan.TelnoVan.MatchType.SQL) & "',"
            End If

            If StringaSQL.EndsWith(",") Then StringaSQL = StringaSQL.TrimEnd(",")
            ' Movements with a null or empty DITTA match as well as those of the current company,
            ' and only movements whose TIPODDT is 'F' are touched.
            StringaSQL &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CHIAVEDDT=" & ChiaveDDT & " AND TIPODDT='F'"
            dbCommand = New OdbcCommand(StringaSQL, DBdata, DBdataTran)
            dbCommand.ExecuteNonQuery()

            ' The claims update receives the same connection and transaction, so its changes
            ' commit or roll back together with the two updates above.
            Dim FunzioniReclami As New FunzioniReclami(Login, Nothing)
            If FunzioniReclami.AggiornaRiferimentiDDTRientro(DBdata, DBdataTran, ChiaveDDT) = False Then Throw New Exception("er_AggiornaRiferimentiDDTRientro_" & ChiaveDDT)

            AggiornaRiferimentiTestataDDTFornitoreSuRigheDDTeMovimentiMagazzino = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            AggiornaRiferimentiTestataDDTFornitoreSuRigheDDTeMovimentiMagazzino = False
        End Try
    End Function

    ''' <summary>
    ''' Runs the flag update in its own transaction on a fresh company connection. The result is
    ''' True only if the inner overload succeeded and the commit went through.
    ''' </summary>
    Public Function SettaFlagStampatoTestataDDTFornitore(ByVal ChiaveDDT As Integer,
                                                 ByVal NewStato As Boolean) As Boolean
        Dim DbDati As New OdbcConnection
        Dim DbDatiTran As OdbcTransaction = Nothing
        Try
            DbDati.ConnectionString = Login.DBAziendaString
            DbDati.Open()

            DbDatiTran = DbDati.BeginTransaction

            If SettaFlagStampatoTestataDDTFornitore(DbDati, DbDatiTran, ChiaveDDT, NewStato) = False Then Throw New Exception("er_SettaFlagStampatoTestataDDTFornitore")
            DbDatiTran.Commit()
            DbDati.Close()
            SettaFlagStampatoTestataDDTFornitore = True
        Catch ex As Exception
            ' DbDatiTran is still Nothing if Open or BeginTransaction failed, so rollback is
            ' attempted only when a transaction actually exists.
            If DbDatiTran IsNot Nothing Then DbDatiTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            SettaFlagStampatoTestataDDTFornitore = False
        Finally
            ' Closes the connection when an exception skipped the Close inside Try.
            If DbDati.State <> ConnectionState.Closed Then DbDati.Close()
        End Try
    End Function
    ''' <summary>
    ''' Sets STAMPATO on the header whose CHIAVE matches, on the caller's transaction. Any SetFlag
    ''' result other than 1 counts as failure, and the caller decides whether to roll back.
    ''' </summary>
    Public Function SettaFlagStampatoTestataDDTFornitore(ByRef DBdata As System.Data.Odbc.OdbcConnection,
                                                 ByRef DBdataTran As System.Data.Odbc.OdbcTransaction,
                                                 ByVal ChiaveDDT As Integer,
                                                 ByVal NewStato As Boolean) As Boolean
        Try
            Dim FiltroSelect As New Collections.Specialized.StringCollection
            FiltroSelect.Add("CHIAVE=" & ChiaveDDT)
            ' The Boolean is passed as lowercase text, for example True becomes "true".
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ddtfor_head", NewStato.ToString.ToLower, "STAMPATO", FiltroSelect) <> 1 Then Throw New Exception("er_SetFlag")

            SettaFlagStampatoTestataDDTFornitore = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            SettaFlagStampatoTestataDDTFornitore = False
        End Try
    End Function

    ''' <summary>
    ''' Same open, transaction, commit or rollback pattern as the printed flag, but the new state
    ''' arrives as an Integer.
    ''' </summary>
    Public Function SettaFlagInviato(ByVal ChiaveDDT As Integer,
                                     ByVal NewStato As Integer) As Boolean
        Dim DbDati As New OdbcConnection
        Dim DbDatiTran As OdbcTransaction = Nothing
        Try
            DbDati.ConnectionString = Login.DBAziendaString
            DbDati.Open()

            DbDatiTran = DbDati.BeginTransaction

            If SettaFlagInviato(DbDati, DbDatiTran, ChiaveDDT, NewStato) = False Then Throw New Exception("er_SettaFlagInviato_" & ChiaveDDT)
            DbDatiTran.Commit()
            DbDati.Close()
            SettaFlagInviato = True
        Catch ex As Exception
            If DbDatiTran IsNot Nothing Then DbDatiTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            SettaFlagInviato = False
        Finally
            If DbDati.State <> ConnectionState.Closed Then DbDati.Close()
        End Try
    End Function
    ''' <summary>
    ''' Writes INVIATO on the header with this CHIAVE, converting the Integer state through
    ''' Utility.Convert_IntToBoolean first. As with STAMPATO, a SetFlag result other than 1 is
    ''' turned into False.
    ''' </summary>
    Public Function SettaFlagInviato(ByRef DBdata As System.Data.Odbc.OdbcConnection,
                                     ByRef DBdataTran As System.Data.Odbc.OdbcTransaction,
                                     ByVal ChiaveDDT As Integer,
                                     ByVal NewStato As Integer) As Boolean
        Try
            Dim FiltroSelect As New Collections.Specialized.StringCollection
            FiltroSelect.Add("CHIAVE=" & ChiaveDDT)
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ddtfor_head", Utility.Convert_IntToBoolean(NewStato), "INVIATO", FiltroSelect) <> 1 Then Throw New Exception("er_SetFlag")

            SettaFlagInviato = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            SettaFlagInviato = False
        End Try
    End Function

    ''' <summary>
    ''' Read-only check on its own connection, with no transaction. Any error, including a failed
    ''' Open, also returns False, so False can mean either a duplicate number or a failed check.
    ''' </summary>
    Public Function ControllaNumeroDDTUnivoco(ByVal NumeroDDT As String,
                                              ByVal DataDDT As Integer,
                                              ByVal CodiceFornitore As String,
                                              ByVal ChiaveDDT As Integer,
                                              ByVal TrasformaDDTInTransito As Boolean) As Boolean
        Dim DBDati As New OdbcConnection
        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()

            Dim XReturn As Boolean = ControllaNumeroDDTUnivoco(DBDati, NumeroDDT, DataDDT, CodiceFornitore, ChiaveDDT, TrasformaDDTInTransito)

            DBDati.Close()
            Return XReturn
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' ConnectionState.Closed is zero, so this is the same test the other methods write as
            ' State <> ConnectionState.Closed.
            If DBDati.State <> 0 Then DBDati.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when the number is unused. First it searches headers with the same date,
    ''' number and supplier, excluding this DDT. Then, unless in-transit rows are being transformed,
    ''' it searches dt_ddtfor_tran for the same number and supplier.
    ''' </summary>
    Public Function ControllaNumeroDDTUnivoco(ByRef DBdata As System.Data.Odbc.OdbcConnection,
                                              ByVal NumeroDDT As String,
                                              ByVal DataDDT As Integer,
                                              ByVal CodiceFornitore As String,
                                              ByVal ChiaveDDT As Integer,
                                              ByVal TrasformazioneRigheInTransito As Boolean) As Boolean
        Try
            Dim dbCommand As OdbcCommand
            Dim StringaSQL As String

            StringaSQL = "SELECT NUMERODDT FROM dt_ddtfor_head"
            ' The number is bound as an ODBC positional parameter for the "?" placeholder. The
            ' header check matches the exact date, so an existing header with the same number and
            ' supplier but a different date does not block it.
            StringaSQL &= " WHERE DATADDT=" & DataDDT & " AND NUMERODDT=? AND CODICEFORNITORE='" & Utility.ValidateString(CodiceFornitore & "", TelnoVan.TelnoVan.MatchType.SQL) & "'"
            ' A key of 0 treats every header as a possible clash. A non-zero key excludes the DDT
            ' being edited so it does not collide with itself.
            If ChiaveDDT <> 0 Then StringaSQL &= " AND CHIAVE<>" & ChiaveDDT

            dbCommand = New OdbcCommand(StringaSQL, DBdata)
            dbCommand.Parameters.AddWithValue("@NumeroDDT", NumeroDDT & "")
            ' ExecuteScalar yields Nothing when no row matches, and & "" turns that into an empty
            ' string. A stored number made only of blanks is also treated as no match.
            If (dbCommand.ExecuteScalar & "").Trim = "" Then
                ' When transforming in-transit rows the transit table is not consulted, so only
                ' the header check decides.
                If Not TrasformazioneRigheInTransito Then
                    ' Unlike the header check, this one ignores date and key: any transit row with
                    ' the same number and supplier makes the number non-unique.
                    StringaSQL = "SELECT DISTINCT NUMERODDT FROM dt_ddtfor_tran"
                    StringaSQL &= " WHERE NUMERODDT=? AND CODICEFORNITORE='" & Utility.ValidateString(CodiceFornitore & "", TelnoVan.TelnoVan.MatchType.SQL) & "'"
                    dbCommand = New OdbcCommand(StringaSQL, DBdata)
                    dbCommand.Parameters.AddWithValue("@NumeroDDT", NumeroDDT & "")
                    If (dbCommand.ExecuteScalar & "").Trim = "" Then
                        ControllaNumeroDDTUnivoco = True
                    Else
                        ControllaNumeroDDTUnivoco = False
                    End If
                Else
                    ControllaNumeroDDTUnivoco = True
                End If
            Else
                ControllaNumeroDDTUnivoco = False
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ControllaNumeroDDTUnivoco = False
        End Try
    End Function

    ''' <summary>
    ''' Wraps the CYVINOR deletion in its own company transaction, rolling everything back if any
    ''' row, header or order update fails.
    ''' </summary>
    Public Function EliminaDDTFornitore_CYVINOR(ByVal ChiaveDDT As Integer) As Boolean
        Dim DbDati As New OdbcConnection
        Dim DbDatiTran As OdbcTransaction = Nothing
        Try
            DbDati.ConnectionString = Login.DBAziendaString
            DbDati.Open()

            DbDatiTran = DbDati.BeginTransaction

            If EliminaDDTFornitore_CYVINOR(DbDati, DbDatiTran, ChiaveDDT) = False Then Throw New Exception("er_EliminaDDTFornitore")
            DbDatiTran.Commit()
            DbDati.Close()
            EliminaDDTFornitore_CYVINOR = True
        Catch ex As Exception
            If DbDatiTran IsNot Nothing Then DbDatiTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            EliminaDDTFornitore_CYVINOR = False
        Finally
            If DbDati.State <> ConnectionState.Closed Then DbDati.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes every row through EliminaRigaDDTFornitore_CYVINOR, then the header, then
    ''' recalculates delivery progress of each linked purchase or CL order. Rows are read before
    ''' deletion because order keys come from them, and progress is recalculated after the header is
    ''' gone.
    ''' </summary>
    Public Function EliminaDDTFornitore_CYVINOR(ByRef DBdata As System.Data.Odbc.OdbcConnection,
                                              ByRef DBdataTran As System.Data.Odbc.OdbcTransaction,
                                              ByVal ChiaveDDT As Integer) As Boolean
        Try
            Dim ListaOrdiniAcquistoDaAggiornare As New ArrayList
            Dim ListaOrdiniCLDaAggiornare As New ArrayList

            ' Rows are read on the same connection and transaction that the deletions use.
            Dim RigheDdt As ArrayList = RecuperaRigheDDTFornitore(DBdata, DBdataTran, ChiaveDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, True, "", "", "", "")
            For Each RigaDDT As RigaDDT In RigheDdt
                If EliminaRigaDDTFornitore_CYVINOR(DBdata, DBdataTran, RigaDDT.Chiave, False, False) = False Then Throw New Exception("er_EliminaRigaDDTFornitore_" & RigaDDT.Chiave)

                'Aggiungere in ListaOrdiniAcquistoDaAggiornare l'eventuale ordine acquisto collegato alla riga del DDT
                If RigaDDT.ChiaveOrdine > 0 AndAlso RigaDDT.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Acquisto Then
                    ' Contains compares boxed Integers by value, so each order is collected once;
                    ' three rows on the same purchase order give a single recalculation.
                    If ListaOrdiniAcquistoDaAggiornare.Contains(RigaDDT.ChiaveOrdine) = False Then
                        ListaOrdiniAcquistoDaAggiornare.Add(RigaDDT.ChiaveOrdine)
                    End If
                ElseIf RigaDDT.ChiaveOrdine > 0 AndAlso RigaDDT.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro Then
                    If ListaOrdiniCLDaAggiornare.Contains(RigaDDT.ChiaveOrdine) = False Then
                        ListaOrdiniCLDaAggiornare.Add(RigaDDT.ChiaveOrdine)
                    End If
                End If
            Next

            Dim FiltroSelect As New Collections.Specialized.StringCollection
            FiltroSelect.Add("CHIAVE=" & ChiaveDDT)
            ' The header delete must report exactly one record. Otherwise the thrown error makes
            ' the caller roll back the row deletions already done.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ddtfor_head", FiltroSelect, True) <> 1 Then Throw New Exception("er_EliminaDDTFornitore")

            'Aggiornare la tabella avanzamento ordini
            If ListaOrdiniAcquistoDaAggiornare.Count > 0 Then
                Dim FunzioniOrdiniAcquisto As New FunzioniOrdiniAcquisto(Login)
                For Each ChiaveOrdineAcquisto As Integer In ListaOrdiniAcquistoDaAggiornare
                    If FunzioniOrdiniAcquisto.AggiornaAvanzamentoBollettazioneTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdineAcquisto) = False Then Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataOrdineAcquisto_" & ChiaveOrdineAcquisto)
                Next
            End If

            'Aggiornare la tabella avanzamento ordini
            If ListaOrdiniCLDaAggiornare.Count > 0 Then
                ' CL orders get the same once-per-order recalculation through their own helper.
                Dim FunzioniOrdiniCL As New FunzioniOrdiniContoLavoro(Login)
                For Each ChiaveOrdineContoLavoro As Integer In ListaOrdiniCLDaAggiornare
                    If FunzioniOrdiniCL.AggiornaAvanzamentoBollettazioneTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdineContoLavoro) = False Then Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataOrdineContoLavoro_" & ChiaveOrdineContoLavoro)
                Next
            End If

            EliminaDDTFornitore_CYVINOR = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            EliminaDDTFornitore_CYVINOR = False
        End Try
    End Function

    ''' <summary>
    ''' Uses three connections. The company one and the archive one each get a transaction, and a
    ''' second company connection without a transaction is passed as the read connection. The two
    ''' transactions are independent: the company one commits first, so an archive commit failure
    ''' cannot undo it.
    ''' </summary>
    Public Function EliminaDDTFornitore(ByVal ChiaveDDT As Integer) As Boolean
        Dim DbTestata As New OdbcConnection
        Dim DbTestataTran As OdbcTransaction = Nothing
        Dim DbArchivio As New OdbcConnection
        Dim DbArchivioTran As OdbcTransaction = Nothing
        Dim dbRif As New OdbcConnection
        Try
            DbTestata.ConnectionString = Login.DBAziendaString
            DbTestata.Open()

            DbTestataTran = DbTestata.BeginTransaction

            DbArchivio.ConnectionString = Login.DBArchivioString
            DbArchivio.Open()

            DbArchivioTran = DbArchivio.BeginTransaction

            dbRif.ConnectionString = Login.DBAziendaString
            dbRif.Open()

            If EliminaDDTFornitore(dbRif, DbTestata, DbTestataTran, DbArchivio, DbArchivioTran, ChiaveDDT) = False Then Throw New Exception("er_EliminaDDTFornitore")

            DbTestataTran.Commit()
            ' Clearing the reference stops the Catch from attempting to roll back an already
            ' committed company transaction if the archive commit then fails.
            DbTestataTran = Nothing
            DbTestata.Close()

            DbArchivioTran.Commit()
            DbArchivio.Close()

            dbRif.Close()

            EliminaDDTFornitore = True
        Catch ex As Exception
            If DbTestataTran IsNot Nothing Then DbTestataTran.Rollback()
            If DbArchivioTran IsNot Nothing Then DbArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            EliminaDDTFornitore = False
        Finally
            If DbTestata.State <> ConnectionState.Closed Then DbTestata.Close()
            If DbArchivio.State <> ConnectionState.Closed Then DbArchivio.Close()
            If dbRif.State <> ConnectionState.Closed Then dbRif.Close()
        End Try
    End Function
    ''' <summary>
    ''' For callers that already hold the company transaction. It opens and commits its own archive
    ''' transaction but leaves DBdata's transaction to the caller, so archive changes are committed
    ''' before the caller settles the company ones.
    ''' </summary>
    Public Function EliminaDDTFornitore(ByRef dbDataRead As System.Data.Odbc.OdbcConnection, ByRef DBdata As System.Data.Odbc.OdbcConnection,
                                        ByRef DBdataTran As System.Data.Odbc.OdbcTransaction,
                                        ByVal ChiaveDDT As Integer) As Boolean
        Dim DbArchivio As New OdbcConnection
        Dim DbArchivioTran As OdbcTransaction = Nothing
        Try
            DbArchivio.ConnectionString = Login.DBArchivioString
            DbArchivio.Open()

            DbArchivioTran = DbArchivio.BeginTransaction

            If EliminaDDTFornitore(dbDataRead, DBdata, DBdataTran, DbArchivio, DbArchivioTran, ChiaveDDT) = False Then Throw New Exception("er_EliminaDDTFornitore")

            DbArchivioTran.Commit()
            DbArchivio.Close()

            EliminaDDTFornitore = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Only the archive transaction is rolled back here; on False the caller must roll back
            ' its own company transaction.
            If DbArchivioTran IsNot Nothing Then DbArchivioTran.Rollback()
            EliminaDDTFornitore = False
        Finally
            If DbArchivio.State <> ConnectionState.Closed Then DbArchivio.Close()
        End Try
    End Function

End Class
