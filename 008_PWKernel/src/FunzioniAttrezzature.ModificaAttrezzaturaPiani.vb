' Updates equipment records in an_prod_attr and reads control and maintenance plans from
' an_prod_attr_pcm over ODBC. Most operations come as a pair. The outer overload opens a
' connection from Login.DBAziendaString, starts a transaction and calls the overload that takes a
' connection and transaction. It commits when that returns True and rolls back when it returns
' False or throws. The inner overloads log any exception and return False or Nothing instead of
' rethrowing, so their caller must check the result before committing. Read methods use a
' connection without a transaction, and they map plan rows through one shared private helper.
Imports System.Collections.Specialized
Imports System.Data.Odbc
Imports PWKernel.FunzioniAttrezzature
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAttrezzature

#Region "FrmAttrezzatura"

    ''' <summary>
    ''' Changes an existing equipment record inside the caller's transaction. The current record is
    ''' read first so that its old state can be compared with the new one. Returns False on any
    ''' failure, which may happen after the UPDATE has already run, so the caller must roll back
    ''' rather than commit.
    ''' </summary>
    Public Function ModificaAttrezzatura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal Descrizione As String, ByVal StatoAttrrezzatura As StatoAttrezzatura, ByVal UtilizzoBloccato As Boolean, ByVal Materiale As String, ByVal NumeroAttrezzo As String) As Boolean
        Dim attrezzaturaAttuale As Attrezzatura
        Dim sql As String
        Dim cmd As OdbcCommand
        Dim listaDaEffettuare As ArrayList
        Try
            attrezzaturaAttuale = RecuperaAttrezzatura(DBdata, DBdataTran, CodiceProdotto)
            ' An empty product code on the fetched record is treated as "equipment not found", and
            ' the method stops before any write.
            If Trim(attrezzaturaAttuale.CodiceProdotto) = "" Then Throw New Exception("er_RecuperaAttrezzatura")

            sql = "UPDATE an_prod_attr"
            sql &= " SET PWDATA=CURRENT_TIMESTAMP,"
            sql = sql & " PWUTENTE=?,"
            sql = sql & " PWPROGRAMMA=?,"
            ' The description, state and blocked flag are concatenated into the SQL text, while
            ' the other values use ? markers. ODBC binds parameters by position, not by name, so
            ' the AddWithValue calls below must stay in the same order as the ? markers: user,
            ' program, material, number, product code.
            sql = sql & " DESCRIZIONE='" & Utility.ValidateString(Descrizione, CType(4, MatchType)) & "',"
            ' The enum is stored as its integer value, written as decimal text.
            sql = sql & " STATOATTREZZATURA=" & CStr(CInt(StatoAttrrezzatura)) & ","
            ' Boolean.ToString gives "True" or "False", so the column receives the lowercase text
            ' 'true' or 'false'.
            sql = sql & " UTILIZZOBLOCCATO='" & UtilizzoBloccato.ToString.ToLower & "',"
            sql = sql & " TIPOATTREZZO=?,"
            sql = sql & " NUMEROATTREZZO=?"
            sql = sql & " WHERE CODICEPRODOTTO=?"
            cmd = New OdbcCommand(sql, DBdata, DBdataTran)
            ' If() turns a Nothing value into an empty string, so no parameter is ever bound to
            ' Nothing.
            cmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            cmd.Parameters.AddWithValue("@TIPOATTREZZO", If(Materiale, ""))
            cmd.Parameters.AddWithValue("@NUMEROATTREZZO", If(NumeroAttrezzo, ""))
            cmd.Parameters.AddWithValue("@CODICEPRODOTTO", If(CodiceProdotto, ""))
            ' Exactly one row must change. Zero rows (unknown code) or several rows (duplicate
            ' codes) both count as failure.
            If Not cmd.ExecuteNonQuery() = 1 Then Throw New Exception("er_ModificaAttrezzatura")

            ' Pending control records are rebuilt only when the state actually changes. Saving
            ' with the same state leaves the existing pending records untouched.
            If Not attrezzaturaAttuale.StatoAttrezzatura = StatoAttrrezzatura Then
                ' Every pending record returned for the product is deleted before the new one is
                ' added, so the state change replaces them rather than adding to them.
                listaDaEffettuare = RecuperaListaContrManutenDaEffettuare(DBdata, DBdataTran, attrezzaturaAttuale.CodiceProdotto)
                For Each controllo As ContrManutenDaEffettuare In listaDaEffettuare
                    If Not EliminaContrManutenDaEffettuare(DBdata, DBdataTran, controllo.Chiave) Then Throw New Exception("er_EliminaContrManutenDaEffettuare")
                Next

                ' Each of the eight "Necessita..." states inserts one pending record of the
                ' matching control or maintenance type, dated today as an eight-digit yyyyMMdd
                ' integer. Any other state matches no Case, so moving to it only clears the
                ' pending records. An insert result of 0 or less counts as failure.
                Select Case StatoAttrrezzatura
                    Case StatoAttrezzatura.NecessitaControlloInternoOrdinario
                        ' The same arguments repeat in every branch; only the
                        ' TipoContrManutenAttrezzatura value differs. The new state and blocked
                        ' flag are passed along with the product code.
                        If Not InserisciContrManutenDaEffettuare(DBdata, DBdataTran, 0, attrezzaturaAttuale.CodiceProdotto, TipoContrManutenAttrezzatura.ControlloInternoOrdinario, "", CInt(DateTime.Now.ToString("yyyyMMdd")), Login.ElementoCollegato, StatoAttrrezzatura, UtilizzoBloccato, False, 0) > 0 Then Throw New Exception("er_InserisciContrManutenDaEffettuare")
                    Case StatoAttrezzatura.NecessitaControlloInternoStraordinario
                        If Not InserisciContrManutenDaEffettuare(DBdata, DBdataTran, 0, attrezzaturaAttuale.CodiceProdotto, TipoContrManutenAttrezzatura.ControlloInternoStraordinario, "", CInt(DateTime.Now.ToString("yyyyMMdd")), Login.ElementoCollegato, StatoAttrrezzatura, UtilizzoBloccato, False, 0) > 0 Then Throw New Exception("er_InserisciContrManutenDaEffettuare")
                    Case StatoAttrezzatura.NecessitaControlloEsternoOrdinario
                        If Not InserisciContrManutenDaEffettuare(DBdata, DBdataTran, 0, attrezzaturaAttuale.CodiceProdotto, TipoContrManutenAttrezzatura.ControlloEsternoOrdinario, "", CInt(DateTime.Now.ToString("yyyyMMdd")), Login.ElementoCollegato, StatoAttrrezzatura, UtilizzoBloccato, False, 0) > 0 Then Throw New Exception("er_InserisciContrManutenDaEffettuare")
                    Case StatoAttrezzatura.NecessitaControlloEsternoStraordinario
                        If Not InserisciContrManutenDaEffettuare(DBdata, DBdataTran, 0, attrezzaturaAttuale.CodiceProdotto, TipoContrManutenAttrezzatura.ControlloEsternoStraordinario, "", CInt(DateTime.Now.ToString("yyyyMMdd")), Login.ElementoCollegato, StatoAttrrezzatura, UtilizzoBloccato, False, 0) > 0 Then Throw New Exception("er_InserisciContrManutenDaEffettuare")
                    Case StatoAttrezzatura.NecessitaManutenzioneInternaOrdinario
                        If Not InserisciContrManutenDaEffettuare(DBdata, DBdataTran, 0, attrezzaturaAttuale.CodiceProdotto, TipoContrManutenAttrezzatura.ManutenzioneInternaOrdinaria, "", CInt(DateTime.Now.ToString("yyyyMMdd")), Login.ElementoCollegato, StatoAttrrezzatura, UtilizzoBloccato, False, 0) > 0 Then Throw New Exception("er_InserisciContrManutenDaEffettuare")
                    Case StatoAttrezzatura.NecessitaManutenzioneInternaStraordinario
                        If Not InserisciContrManutenDaEffettuare(DBdata, DBdataTran, 0, attrezzaturaAttuale.CodiceProdotto, TipoContrManutenAttrezzatura.ManutenzioneInternaStraordinaria, "", CInt(DateTime.Now.ToString("yyyyMMdd")), Login.ElementoCollegato, StatoAttrrezzatura, UtilizzoBloccato, False, 0) > 0 Then Throw New Exception("er_InserisciContrManutenDaEffettuare")
                    Case StatoAttrezzatura.NecessitaManutenzioneEsternaOrdinario
                        If Not InserisciContrManutenDaEffettuare(DBdata, DBdataTran, 0, attrezzaturaAttuale.CodiceProdotto, TipoContrManutenAttrezzatura.ManutenzioneEsternaOrdinaria, "", CInt(DateTime.Now.ToString("yyyyMMdd")), Login.ElementoCollegato, StatoAttrrezzatura, UtilizzoBloccato, False, 0) > 0 Then Throw New Exception("er_InserisciContrManutenDaEffettuare")
                    Case StatoAttrezzatura.NecessitaManutenzioneEsternaStraordinario
                        If Not InserisciContrManutenDaEffettuare(DBdata, DBdataTran, 0, attrezzaturaAttuale.CodiceProdotto, TipoContrManutenAttrezzatura.ManutenzioneEsternaStraordinaria, "", CInt(DateTime.Now.ToString("yyyyMMdd")), Login.ElementoCollegato, StatoAttrrezzatura, UtilizzoBloccato, False, 0) > 0 Then Throw New Exception("er_InserisciContrManutenDaEffettuare")
                End Select
            End If

            Return True
        Catch ex As Exception
            ' The exception is logged with the current user and swallowed. The caller sees only
            ' the False result.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone version: owns its connection and transaction, so a single call either commits the
    ''' update or rolls it back.
    ''' </summary>
    Public Function AggiornaStatoAttrezzatura(ByVal CodiceProdotto As String, ByVal StatoAttrrezzatura As StatoAttrezzatura, ByVal UtilizzoBloccato As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            ' A False result from the inner overload is turned into an exception, so the Catch
            ' block runs and rolls the transaction back.
            If Not AggiornaStatoAttrezzatura(DBdata, DBdataTran, CodiceProdotto, StatoAttrrezzatura, UtilizzoBloccato) Then Throw New Exception("er_AggiornaStatoAttrezzatura")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' On success the connection was already closed. This closes it only when an exception
            ' left it open.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes only the state, the blocked flag and the audit columns. Unlike ModificaAttrezzatura,
    ''' it does not touch pending control records, and it requires exactly one matching row.
    ''' </summary>
    Public Function AggiornaStatoAttrezzatura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal StatoAttrrezzatura As StatoAttrezzatura, ByVal UtilizzoBloccato As Boolean) As Boolean
        Try
            Dim sql As String = "UPDATE an_prod_attr"
            sql &= " SET PWDATA=CURRENT_TIMESTAMP,"
            sql = sql & " PWUTENTE=?,"
            sql = sql & " PWPROGRAMMA=?,"
            sql = sql & " STATOATTREZZATURA=" & CStr(CInt(StatoAttrrezzatura)) & ","
            sql = sql & " UTILIZZOBLOCCATO='" & UtilizzoBloccato.ToString.ToLower & "'"
            sql = sql & " WHERE CODICEPRODOTTO=?"
            Dim cmd As New OdbcCommand(sql, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            cmd.Parameters.AddWithValue("@CODICEPRODOTTO", If(CodiceProdotto, ""))
            If Not cmd.ExecuteNonQuery() = 1 Then Throw New Exception("er_AggiornaStatoAttrezzatura")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone delete. The associations, the equipment row and its plans are removed in one
    ''' transaction, so a failure at any step leaves all of them in place.
    ''' </summary>
    Public Function EliminaAttrezzatura(ByVal CodiceProdotto As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not EliminaAttrezzatura(DBdata, DBdataTran, CodiceProdotto) Then Throw New Exception("er_EliminaAttrezzatura")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes in a fixed order: first each association of the equipment, then the equipment row,
    ''' then its plan rows. Any failure returns False so that the caller can roll back the steps
    ''' already done.
    ''' </summary>
    Public Function EliminaAttrezzatura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String) As Boolean
        Dim listaAssociazioni As List(Of AssociazioneAttrezzatura)
        Dim cmd As OdbcCommand
        Try
            ' TipoCodiceAssociazione.NonImpostato is passed when fetching every association of the
            ' equipment.
            listaAssociazioni = RecuperaListaAssociazioniDaAttrezzatura(DBdata, DBdataTran, CodiceProdotto, TipoCodiceAssociazione.NonImpostato)
            ' A Nothing or empty list skips the loop, so equipment without associations is still
            ' deleted.
            If listaAssociazioni IsNot Nothing AndAlso listaAssociazioni IsNot DBNull.Value AndAlso listaAssociazioni.Count > 0 Then
                For Each associazione As AssociazioneAttrezzatura In listaAssociazioni
                    ' The association key is appended to the error text, so the log shows which
                    ' association blocked the delete.
                    If Not EliminaAssociazioneAttrezzaturaProdotto(DBdata, DBdataTran, associazione.Chiave) Then Throw New Exception("er_EliminaAssociazioneAttrezzaturaProdotto_" & CStr(associazione.Chiave))
                Next
            End If

            cmd = New OdbcCommand("DELETE FROM an_prod_attr WHERE CODICEPRODOTTO=?", DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@CODICEPRODOTTO", If(CodiceProdotto, ""))
            ' The equipment row must exist exactly once. Zero rows means the code is unknown, and
            ' the method fails before touching the plans.
            If Not cmd.ExecuteNonQuery() = 1 Then Throw New Exception("er_DeleteRecord")
            cmd = New OdbcCommand("DELETE FROM an_prod_attr_pcm WHERE CODICEPRODOTTO=?", DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@CODICEPRODOTTO", If(CodiceProdotto, ""))
            ' Equipment may have no plans, so deleting zero plan rows is accepted. Only a negative
            ' count is treated as an error.
            If cmd.ExecuteNonQuery() < 0 Then Throw New Exception("er_DeleteRecord")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone wrapper: records the latest control in its own transaction and rolls back if the
    ''' inner overload returns False.
    ''' </summary>
    Public Function SettaUltimoContrManutenAttrezzatura(ByVal ChiaveUltContr As Integer, ByVal DataUltContr As Integer, ByVal DipendenteUltContr As String, ByVal VariabileUltimoCiclo As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not SettaUltimoContrManutenAttrezzatura(DBdata, DBdataTran, ChiaveUltContr, DataUltContr, DipendenteUltContr, VariabileUltimoCiclo) Then Throw New Exception("er_SettaUltimoContrManutenAttrezzatura")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Stores the most recent control on the equipment it belongs to. The control record is loaded
    ''' by key, and its product code locates the equipment. For example, key 15 for a control on
    ''' product X sets CHIAVEULTCONTRMANUTEN=15 on X's row.
    ''' </summary>
    Public Function SettaUltimoContrManutenAttrezzatura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveUltContr As Integer, ByVal DataUltContr As Integer, ByVal DipendenteUltContr As String, ByVal VariabileUltimoCiclo As Integer) As Boolean
        Try
            Dim controllo As ContrManutenAttrezzatura = RecuperaContrManutenAttrezzatura(DBdata, DBdataTran, ChiaveUltContr)
            ' A key of 0 or less on the loaded record means no control was found for
            ' ChiaveUltContr.
            If Not controllo.Chiave > 0 Then Throw New Exception("er_RecuperaContrManutenAttrezzatura")

            Dim attrezzaturaAttuale As Attrezzatura = RecuperaAttrezzatura(DBdata, DBdataTran, controllo.CodiceProdotto)
            If Trim(attrezzaturaAttuale.CodiceProdotto) = "" Then Throw New Exception("er_RecuperaAttrezzatura")

            Dim sql As String = "UPDATE an_prod_attr"
            sql &= " SET PWDATA=CURRENT_TIMESTAMP,"
            sql = sql & " PWUTENTE=?,"
            sql = sql & " PWPROGRAMMA=?,"
            ' The key and control type come from the stored control record. The date, employee and
            ' cycle value come from the arguments, so the caller decides what date is recorded.
            sql = sql & " CHIAVEULTCONTRMANUTEN=" & CStr(controllo.Chiave) & ","
            sql = sql & " TIPOULTCONTRMANUTEN=" & CStr(CInt(controllo.TipoControllo)) & ","
            ' DataUltContr is written as a plain integer, the same yyyyMMdd-style number used when
            ' pending records are created.
            sql = sql & " DATAULTCONTRMANUTEN=" & CStr(DataUltContr) & ","
            sql = sql & " DIPENDENTEULTCONTRMANUTEN=?,"
            sql = sql & " CICLOPRODULTCONTROLLO=" & CStr(VariabileUltimoCiclo)
            sql = sql & " WHERE CODICEPRODOTTO=?"
            Dim cmd As New OdbcCommand(sql, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            cmd.Parameters.AddWithValue("@DIPENDENTEULTCONTRMANUTEN", If(DipendenteUltContr, ""))
            ' The WHERE clause uses the product code of the loaded equipment record, which was
            ' checked above to be non-empty.
            cmd.Parameters.AddWithValue("@CODICEPRODOTTO", If(attrezzaturaAttuale.CodiceProdotto, ""))
            ' Exactly one equipment row must be updated, or the method returns False.
            If Not cmd.ExecuteNonQuery() = 1 Then Throw New Exception("er_ModificaContrManutenAttrezzatura")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps the row the enumerator currently points at, so the caller must have just received True
    ''' from MoveNext. Columns are read late-bound by name. Integer columns are cast to the plan's
    ''' enum types. A missing column or a DBNull value makes a conversion throw, and then Nothing is
    ''' returned after logging.
    ''' </summary>
    Private Function RiempiStrutturaPianoContrManutenAttrezzatura(ByVal RigheDati As IEnumerator) As PianoContrManutenAttrezzatura
        Try
            Return New PianoContrManutenAttrezzatura With {
                .Chiave = CInt(RigheDati.Current("CHIAVE")),
                .CodiceProdotto = CStr(RigheDati.Current("CODICEPRODOTTO")),
                .TipoControllo = CType(CInt(RigheDati.Current("TIPOCONTRMANUTEN")), TipoContrManutenAttrezzatura),
                .Descrizione = CStr(RigheDati.Current("DESCRIZIONE")),
                .TipoCicloControllo = CType(CInt(RigheDati.Current("TIPOCICLO")), TipoCicloContrManutenAttrezzatura),
                .VariabileCicloControllo = CInt(RigheDati.Current("VARIABILECICLO")),
                .DescrizioneCicloControllo = CStr(RigheDati.Current("DESCRIZIONECICLO")),
                .Avviso1 = CInt(RigheDati.Current("AVVISO1")),
                .Avviso2 = CInt(RigheDati.Current("AVVISO2")),
                .ImpostaStatoAttrezzo = CType(CInt(RigheDati.Current("IMPOSTASTATOATTREZZATURA")), StatoAttrezzatura),
                .ImpostaBloccoUtil = CType(CInt(RigheDati.Current("IMPOSTABLOCCOUTIL")), ImpostaBloccoUtilizzoAttrezzatura),
                .VariabileUltimoCiclo = CInt(RigheDati.Current("VARIABILEULTIMOCICLO"))
            }
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Read-only lookup. It opens a connection with no transaction, and Finally always closes it,
    ''' whether the lookup succeeds or fails.
    ''' </summary>
    Public Function RecuperaPianoContrManutenAttrezzatura(ByVal ChiaveControllo As Integer) As PianoContrManutenAttrezzatura
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing
            Return RecuperaPianoContrManutenAttrezzatura(DBdata, DBdataTran, ChiaveControllo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses a connection the caller has already opened, without a transaction. The caller keeps
    ''' ownership and must close it.
    ''' </summary>
    Public Function RecuperaPianoContrManutenAttrezzatura(ByRef DBdata As OdbcConnection, ByVal ChiaveControllo As Integer) As PianoContrManutenAttrezzatura
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Return RecuperaPianoContrManutenAttrezzatura(DBdata, DBdataTran, ChiaveControllo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up a single plan by its key. The integer key is concatenated into the SQL, and no
    ''' parameters are bound.
    ''' </summary>
    Public Function RecuperaPianoContrManutenAttrezzatura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveControllo As Integer) As PianoContrManutenAttrezzatura
        Try
            Dim piano As PianoContrManutenAttrezzatura = Nothing
            Dim sql As String = "SELECT * FROM an_prod_attr_pcm WHERE CHIAVE=" & CStr(ChiaveControllo)
            Dim cmd As OdbcCommand = Nothing
            ' With no transaction, the command is created on the connection alone. Otherwise it
            ' joins the caller's transaction, so it can see uncommitted changes made there.
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(sql, DBdata)
            Else
                cmd = New OdbcCommand(sql, DBdata, DBdataTran)
            End If
            Dim adapter As New OdbcDataAdapter(cmd)
            Dim tabella As New DataTable
            adapter.Fill(tabella)
            Dim righe As IEnumerator = tabella.Rows.GetEnumerator
            ' Each row overwrites piano, so if several rows shared the key, only the last would be
            ' returned. With no rows, the result stays Nothing.
            While righe.MoveNext
                piano = RiempiStrutturaPianoContrManutenAttrezzatura(righe)
            End While
            Return piano
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection without a transaction to list the plans of one product, and always closes
    ''' it in Finally.
    ''' </summary>
    Public Function RecuperaListaPianiContrManutenAttrezzatura(ByVal CodiceProdotto As String) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing
            Return RecuperaListaPianiContrManutenAttrezzatura(DBdata, DBdataTran, CodiceProdotto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lists the plans on the caller's open connection, without a transaction; the caller closes
    ''' it.
    ''' </summary>
    Public Function RecuperaListaPianiContrManutenAttrezzatura(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String) As ArrayList
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Return RecuperaListaPianiContrManutenAttrezzatura(DBdata, DBdataTran, CodiceProdotto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every plan of the product for the logged-in company. An empty ArrayList means no
    ''' plans, while Nothing means the query failed.
    ''' </summary>
    Public Function RecuperaListaPianiContrManutenAttrezzatura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String) As ArrayList
        Try
            Dim lista As New ArrayList
            Dim sql As String = "SELECT * FROM an_prod_attr_pcm WHERE DITTA=? AND CODICEPRODOTTO=?"
            Dim cmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(sql, DBdata)
            Else
                cmd = New OdbcCommand(sql, DBdata, DBdataTran)
            End If
            ' The parameters are positional, so DITTA must be added before CODICEPRODOTTO to match
            ' the order of the ? markers.
            cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            cmd.Parameters.AddWithValue("@CODICEPRODOTTO", If(CodiceProdotto, ""))
            Dim adapter As New OdbcDataAdapter(cmd)
            Dim tabella As New DataTable
            adapter.Fill(tabella)
            Dim righe As IEnumerator = tabella.Rows.GetEnumerator
            While righe.MoveNext
                ' If the mapper fails on a row, it returns Nothing, and that Nothing is still
                ' added, so callers can find Nothing entries in the list.
                lista.Add(RiempiStrutturaPianoContrManutenAttrezzatura(righe))
            End While
            Return lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone insert of a plan. The transactional overload does the work, and a False result
    ''' from it is turned into an exception so the Catch block rolls back.
    ''' </summary>
    Public Function InserisciPianoContrManutenAttrezzatura(ByVal CodiceProdotto As String, ByVal TipoContrManuten As TipoContrManutenAttrezzatura, ByVal Descrizione As String, ByVal TipoCiclo As TipoCicloContrManutenAttrezzatura, ByVal VariabileCiclo As Integer, ByVal DescrizioneCiclo As String, ByVal Avviso1 As Integer, ByVal Avviso2 As Integer, ByVal ImpostaStatoAttrezzatura As StatoAttrezzatura, ByVal ImpostaBloccoUtil As ImpostaBloccoUtilizzoAttrezzatura) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not InserisciPianoContrManutenAttrezzatura(DBdata, DBdataTran, CodiceProdotto, TipoContrManuten, Descrizione, TipoCiclo, VariabileCiclo, DescrizioneCiclo, Avviso1, Avviso2, ImpostaStatoAttrezzatura, ImpostaBloccoUtil) Then Throw New Exception("er_InserisciPianoContrManutenAttrezzatura")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

#End Region


#Region "Variabili generali"

#End Region

End Class
