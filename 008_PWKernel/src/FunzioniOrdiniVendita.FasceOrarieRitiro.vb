' Reads, creates, updates and deletes the weekly pickup time slots stored in dt_ordven_fascerit,
' and reads order approval states from dt_ordven_statapprov. Most operations come in pairs: a
' public overload that opens its own connection and transaction, commits on success and always
' closes the connection, and an overload that works inside a connection and transaction supplied
' by the caller. Failures are logged and turned into sentinel results (Nothing, -1 or False)
' instead of exceptions. AggiungiFasciRitiroAOrdine ties the pieces together, copying a slot from
' an earlier order or from the customer's registry data onto a newly created order.
Imports System.Data.Odbc
Imports TelnoVan

Partial Public Class FunzioniOrdiniVendita

#Region "Fascia Oraria Ritiro"

    ''' <summary>
    ''' Returns the pickup slot linked to an order key, or Nothing when no active row matches or
    ''' when the query fails.
    ''' </summary>
    Public Function PrelevaFasciaOrariaRitiroDaKOrdine(ByRef DBdata As OdbcConnection,
                                                       ByRef DBdataTran As OdbcTransaction,
                                                       ByVal ChiaveOrdine As Integer) As FasciaOrariaRitiro
        Try
            Dim Reso As New FasciaOrariaRitiro
            Reso = Nothing

            Dim Sql As String

            ' Only rows with no company or the current company, and with an empty STATO, are
            ' considered, so rows marked with any status are ignored.
            Sql = "SELECT * FROM dt_ordven_fascerit WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Utility.ValidateString(Login.Azienda & "") & "') AND (STATO IS NULL OR STATO='') "
            Sql &= " AND CHIAVEORDINE=" & ChiaveOrdine

            Dim cmd As OdbcCommand = Nothing
            ' A command on a connection with a pending local transaction must carry that
            ' transaction, and doing so also lets the read see rows the caller has inserted but
            ' not yet committed.
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(Sql, DBdata)
            Else
                cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Dim da As New OdbcDataAdapter(cmd)
            Dim DtReader As New DataTable
            da.Fill(DtReader)

            Dim Rigadati As IEnumerator
            Rigadati = DtReader.Rows.GetEnumerator()
            ' If several rows match the order, each overwrites Reso, so the last row returned
            ' wins; with zero rows Reso stays Nothing.
            While Rigadati.MoveNext
                Reso = RiempiStrutturaFasciaOrariaRitiro(Rigadati)
            End While
            Return Reso
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone insert: runs the insert in a private transaction and commits only when a positive
    ''' key comes back; -1 or 0 leaves the transaction uncommitted.
    ''' </summary>
    Public Function InserisciFasciaOrariaRitiro(ByVal ChiaveOrdine As Integer,
                                                ByVal Lunedi As String, ByVal Martedi As String, ByVal Mercoledi As String,
                                                ByVal Giovedi As String, ByVal Venerdi As String, ByVal Sabato As String,
                                                ByVal Domenica As String) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            Dim Chiave As Integer = InserisciFasciaOrariaRitiro(DBdata, DBdataTran, ChiaveOrdine,
                                                                Lunedi, Martedi, Mercoledi,
                                                                Giovedi, Venerdi, Sabato,
                                                                Domenica)
            If Chiave > 0 Then DBdataTran.Commit()

            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rollback only when BeginTransaction succeeded; if Open failed, DBdataTran is still
            ' Nothing.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return -1
        Finally
            ' Runs on every path, including the early returns above, so the connection is never
            ' left open.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Transaction-aware insert for callers that already hold a connection and transaction; it adds
    ''' only logging and the -1 fallback around the data routine.
    ''' </summary>
    Public Function InserisciFasciaOrariaRitiro(ByRef DBdata As OdbcConnection,
                                                ByRef DBdataTran As OdbcTransaction,
                                                ByVal ChiaveOrdine As Integer,
                                                ByVal Lunedi As String, ByVal Martedi As String, ByVal Mercoledi As String,
                                                ByVal Giovedi As String, ByVal Venerdi As String, ByVal Sabato As String,
                                                ByVal Domenica As String) As Integer
        Try
            Return InserisciFasciaOrariaRitiro_Dati(DBdata, DBdataTran, ChiaveOrdine,
                                                    Lunedi, Martedi, Mercoledi,
                                                    Giovedi, Venerdi, Sabato,
                                                    Domenica)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Inserts one slot row and returns its new CHIAVE, 0 if the key cannot be read back, or -1 on
    ''' any error, including an invalid licence.
    ''' </summary>
    Private Function InserisciFasciaOrariaRitiro_Dati(ByRef DBdata As OdbcConnection,
                                                      ByRef DBdataTran As OdbcTransaction,
                                                      ByVal ChiaveOrdine As Integer,
                                                      ByVal Lunedi As String, ByVal Martedi As String, ByVal Mercoledi As String,
                                                      ByVal Giovedi As String, ByVal Venerdi As String, ByVal Sabato As String,
                                                      ByVal Domenica As String) As Integer
        Try
            If Login.validLicense = False Then
                Throw New Exception("er_validLicence")
            End If

            Dim sql As String
            ' INUSE is set to 0 and PRGINUSE is left empty, while USERINUSE receives the session
            ' ID; the read-back query further down depends on that session stamp.
            sql = "INSERT INTO dt_ordven_fascerit(INUSE,PRGINUSE,USERINUSE,PWUTENTE,PWDATA,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEORDINE,LUNEDI,MARTEDI,MERCOLEDI,GIOVEDI,VENERDI,SABATO,DOMENICA)"
            sql &= " VALUES(0,'','" & Utility.ValidateString(Login.SessionID & "") & "',"
            sql &= "'" & Utility.ValidateString(Login.Utente & "") & "',"
            sql &= "CURRENT_TIMESTAMP,"
            sql &= "'" & Utility.ValidateString(Login.ApplicazioneDelTab & "") & "',"
            sql &= "'" & Utility.ValidateString(Login.Azienda & "") & "','',"
            ' The key is computed in SQL as the current maximum plus one; on an empty table MAX is
            ' NULL, so COALESCE yields 1, and with an existing maximum of 41 the new row gets 42.
            sql &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ordven_fascerit AS NEWK),"
            sql &= ChiaveOrdine & ","
            sql &= "'" & Utility.ValidateString(Lunedi) & "',"
            sql &= "'" & Utility.ValidateString(Martedi) & "',"
            sql &= "'" & Utility.ValidateString(Mercoledi) & "',"
            sql &= "'" & Utility.ValidateString(Giovedi) & "',"
            sql &= "'" & Utility.ValidateString(Venerdi) & "',"
            sql &= "'" & Utility.ValidateString(Sabato) & "',"
            sql &= "'" & Utility.ValidateString(Domenica) & "')"

            Dim COMM As New OdbcCommand(sql, DBdata, DBdataTran)
            Dim numrec As Integer = COMM.ExecuteNonQuery
            ' Zero affected rows is treated like an error, so the method returns -1.
            If numrec <= 0 Then Throw New Exception("er_InserisciFasciaOrariaRitiro_Dati")

            Dim Chiave As Integer = 0
            ' Reads back the highest key stamped with this session's ID; inside the same
            ' transaction this is the row just inserted, for example 42 in the case above.
            sql = "SELECT MAX(CHIAVE) FROM dt_ordven_fascerit WHERE USERINUSE='" & Utility.ValidateString(Login.SessionID & "") & "'"
            COMM = New OdbcCommand(sql, DBdata, DBdataTran)

            Dim strChiave As String
            ' Concatenating with "" turns a Nothing or DBNull scalar into an empty string, so a
            ' missing result leaves Chiave at 0 instead of throwing.
            strChiave = COMM.ExecuteScalar & ""
            If Not strChiave = "" Then Chiave = Integer.Parse(strChiave)

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Standalone update in its own transaction; commits only when the inner update reports
    ''' success.
    ''' </summary>
    Public Function ModificaFasciaOrariaRitiro(Chiave As Integer,
                                               ByVal Lunedi As String, ByVal Martedi As String, ByVal Mercoledi As String,
                                               ByVal Giovedi As String, ByVal Venerdi As String, ByVal Sabato As String,
                                               ByVal Domenica As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            Dim Esito As Boolean = ModificaFasciaOrariaRitiro(DBdata, DBdataTran, Chiave,
                                                              Lunedi, Martedi, Mercoledi,
                                                              Giovedi, Venerdi, Sabato,
                                                              Domenica)
            If Esito Then DBdataTran.Commit()

            Return Esito

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Overwrites all seven day values and the audit fields of the row with the given CHIAVE;
    ''' returns False if no row has that key, the licence is invalid, or the command fails.
    ''' </summary>
    Public Function ModificaFasciaOrariaRitiro(ByRef DBdata As OdbcConnection,
                                               ByRef DBDataTran As OdbcTransaction,
                                               Chiave As Integer,
                                               ByVal Lunedi As String, ByVal Martedi As String, ByVal Mercoledi As String,
                                               ByVal Giovedi As String, ByVal Venerdi As String, ByVal Sabato As String,
                                               ByVal Domenica As String) As Boolean
        Try
            If Login.validLicense = False Then
                Throw New Exception("er_validLicence")
            End If

            Dim Sql As String
            Sql = "UPDATE dt_ordven_fascerit"
            Sql &= " SET PWUTENTE='" & Utility.ValidateString(Login.Utente & "") & "',"
            Sql &= " PWDATA=CURRENT_TIMESTAMP,"
            Sql &= " PWPROGRAMMA='" & Utility.ValidateString(Login.ApplicazioneDelTab & "") & "',"
            ' Each day value is concatenated with "" before validation, so a Nothing argument is
            ' written as an empty string.
            Sql &= " LUNEDI='" & Utility.ValidateString(Lunedi & "") & "',"
            Sql &= " MARTEDI='" & Utility.ValidateString(Martedi & "") & "',"
            Sql &= " MERCOLEDI='" & Utility.ValidateString(Mercoledi & "") & "',"
            Sql &= " GIOVEDI='" & Utility.ValidateString(Giovedi & "") & "',"
            Sql &= " VENERDI='" & Utility.ValidateString(Venerdi & "") & "',"
            Sql &= " SABATO='" & Utility.ValidateString(Sabato & "") & "',"
            Sql &= " DOMENICA='" & Utility.ValidateString(Domenica & "") & "' "
            ' The row is selected by CHIAVE alone, without the company or STATO filters used by
            ' the reads.
            Sql &= " WHERE CHIAVE=" & Chiave

            Dim COMM As New OdbcCommand(Sql, DBdata, DBDataTran)
            Dim Result As Integer
            Result = COMM.ExecuteNonQuery
            ' An unknown key updates zero rows, and that is reported as failure, not as a silent
            ' no-op.
            If Result <= 0 Then Throw New Exception("er_ModificaFasciaOrariaRitiro")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one slot row by its own key in a private transaction; any failure rolls back and
    ''' returns False.
    ''' </summary>
    Public Function EliminaFasciaRitiro(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBTrann As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBTrann = DBdata.BeginTransaction()

            If Not EliminaFasciaRitiro(DBdata, DBTrann, Chiave) Then _
                Throw New Exception("er_EliminaFasciaRitiro_" & Chiave)

            DBTrann.Commit()
            ' Closing here is optional, because the Finally block checks State before closing
            ' again.
            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBTrann IsNot Nothing Then DBTrann.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes through Utility.DeleteRecord using a single key condition on CHIAVE.
    ''' </summary>
    Public Function EliminaFasciaRitiro(ByRef DBdata As OdbcConnection,
                                        ByRef DBTrann As OdbcTransaction,
                                        ByVal Chiave As Integer) As Boolean
        Try
            Dim strKey As New Specialized.StringCollection
            strKey.Add("CHIAVE=" & Chiave)

            Dim result As Integer = Utility.DeleteRecord(DBdata, DBTrann, "dt_ordven_fascerit", strKey, True)
            ' Only a negative count counts as failure, so deleting a key that does not exist (0
            ' rows) still returns True.
            If result < 0 Then
                Throw New Exception("er_EliminaFasciaRitiro_" & Chiave)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same transactional wrapper as EliminaFasciaRitiro, but the condition targets the order key.
    ''' </summary>
    Public Function EliminaFasciaRitiroDaKOrdine(ByVal ChiaveOrdine As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBTrann As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBTrann = DBdata.BeginTransaction()

            If Not EliminaFasciaRitiroDaKOrdine(DBdata, DBTrann, ChiaveOrdine) Then _
                Throw New Exception("er_EliminaFasciaRitiroDaKOrdine_" & ChiaveOrdine)

            DBTrann.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBTrann IsNot Nothing Then DBTrann.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' The key condition is on CHIAVEORDINE, so it targets the slot rows of a whole order, not a
    ''' single slot.
    ''' </summary>
    Public Function EliminaFasciaRitiroDaKOrdine(ByRef DBdata As OdbcConnection,
                                                 ByRef DBTrann As OdbcTransaction,
                                                 ByVal ChiaveOrdine As Integer) As Boolean
        Try
            Dim strKey As New Specialized.StringCollection
            strKey.Add("CHIAVEORDINE=" & ChiaveOrdine)

            Dim result As Integer = Utility.DeleteRecord(DBdata, DBTrann, "dt_ordven_fascerit", strKey, True)
            If result < 0 Then
                Throw New Exception("er_EliminaFasciaRitiroDaKOrdine_" & ChiaveOrdine)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Attaches a pickup slot to order ChiaveOrdine, copied from order ChiaveOrdineOri when that is
    ''' positive, otherwise taken from the customer's registry data.
    ''' </summary>
    Public Function AggiungiFasciRitiroAOrdine(ByVal ChiaveOrdine As Integer, ByVal ChiaveOrdineOri As Integer) As Boolean
        ' Two connections are used: DbdataRead has no transaction and is used only for the
        ' registry lookup, while all reads and writes on the order tables go through DBdata and
        ' its transaction.
        Dim DbdataRead As New OdbcConnection, DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DbdataRead.ConnectionString = Login.DBAziendaString
            DbdataRead.Open()

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If Not AggiungiFasciRitiroAOrdine(DbdataRead, DBdata, DBdataTran,
                                              ChiaveOrdine, ChiaveOrdineOri) Then _
                Throw New Exception("er_AggiungiFasciRitiroAOrdine_" & ChiaveOrdine)

            ' The commit happens only after the inner call returns True; both connections are
            ' closed here and again, if still open, in Finally.
            DBdataTran.Commit()
            DBdata.Close()
            DbdataRead.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DbdataRead.State <> ConnectionState.Closed Then DbdataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the order header inside the caller's transaction, so an order created earlier in that
    ''' same transaction is found.
    ''' </summary>
    Public Function AggiungiFasciRitiroAOrdine(ByRef DbdataRead As OdbcConnection,
                                               ByRef DBdata As OdbcConnection,
                                               ByRef DBdataTran As OdbcTransaction,
                                               ByVal ChiaveOrdine As Integer, ByVal ChiaveOrdineOri As Integer) As Boolean
        Try
            Dim ObjTestataOrdine As TestataOrdineVendita

            ObjTestataOrdine = RecuperaTestataOrdineVendita(DBdata, DBdataTran, ChiaveOrdine)
            ' A header key of 0 or less means the order was not found; the exception is caught
            ' below and the method returns False.
            If ObjTestataOrdine.Chiave <= 0 Then _
                Throw New Exception("er_RecuperaTestataOrdineVendita_" & ChiaveOrdine)


            Return AggiungiFasciRitiroAOrdine(DbdataRead, DBdata, DBdataTran,
                                              ObjTestataOrdine, ChiaveOrdineOri)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when a slot was inserted and also when there was nothing to copy; it returns
    ''' False only on errors.
    ''' </summary>
    Public Function AggiungiFasciRitiroAOrdine(ByRef DbdataRead As OdbcConnection,
                                               ByRef DBdata As OdbcConnection,
                                               ByRef DBdataTran As OdbcTransaction,
                                               ByVal ObjTestataOrdine As TestataOrdineVendita,
                                               ByVal ChiaveOrdineOri As Integer) As Boolean
        Try
            ' Only the registry branch below uses this helper.
            Dim Elementi As New FunzioniElementi(Login)

            If ChiaveOrdineOri > 0 Then
                ' recupera la fascia oraria del ordine originale ( se la chiave ordine e' > 0 ) e la associa al ordine corrente
                Dim ObjFasciaoraria As FasciaOrariaRitiro = PrelevaFasciaOrariaRitiroDaKOrdine(DBdata, DBdataTran,
                                                                                               ChiaveOrdineOri)
                ' When the original order has no slot, nothing is inserted and the method still
                ' reports success.
                If ObjFasciaoraria.Chiave > 0 Then
                    ' The copied row gets a new CHIAVE of its own; only CHIAVEORDINE changes to
                    ' the new order's key.
                    Dim Chiave As Integer = InserisciFasciaOrariaRitiro(DBdata, DBdataTran, ObjTestataOrdine.Chiave,
                                                                        ObjFasciaoraria.Lunedi, ObjFasciaoraria.Martedi,
                                                                        ObjFasciaoraria.Mercoledi, ObjFasciaoraria.Giovedi,
                                                                        ObjFasciaoraria.Venerdi, ObjFasciaoraria.Sabato,
                                                                        ObjFasciaoraria.Domenica)
                    If Chiave <= 0 Then _
                        Throw New Exception("er_inserisciFasciaRitiro_Kordine_" & ObjTestataOrdine.Chiave)
                End If
            Else
                ' A value of 0 is passed when no alternative address is set.
                Dim LoccalProgressivo As Integer = 0

                If Not (ObjTestataOrdine.IndirizzoAlternativo & "").Trim = "" Then
                    ' The alternative address field must hold an integer, surrounding spaces
                    ' allowed, for example " 3 " gives 3; any other text makes Integer.Parse
                    ' throw, and the method returns False.
                    LoccalProgressivo = Integer.Parse((ObjTestataOrdine.IndirizzoAlternativo & "").Trim)
                End If

                ' Recupera l’orario del clfo originale ( l’indice del indirizzo alternativo e’ presente nella destinazione e viene recuperato più avanti,
                ' se l’indice del indirizzo alternativo non e’ specificato significa che deve essere recuperata la sede principale )
                Dim FasciaOraria As FunzioniElementi.FasciaOraria = Elementi.RecuperaPrimaFasciOrariaRitiro(
                    DbdataRead, ObjTestataOrdine.ClienteFatturazione,
                    ObjTestataOrdine.IntestatarioOriginale, LoccalProgressivo)

                ' A blank CodClieFatt means the registry lookup found no slot, so no row is
                ' inserted.
                If Not (FasciaOraria.CodClieFatt & "").Trim = "" Then
                    Dim Chiave As Integer = InserisciFasciaOrariaRitiro(DBdata, DBdataTran, ObjTestataOrdine.Chiave,
                                                                        FasciaOraria.Lunedi, FasciaOraria.Martedi,
                                                                        FasciaOraria.Mercoledi, FasciaOraria.Giovedi,
                                                                        FasciaOraria.Venerdi, FasciaOraria.Sabato,
                                                                        FasciaOraria.Domenica)
                    ' An insert result of 0 (key not read back) is treated as failure in the same
                    ' way as -1.
                    If Chiave <= 0 Then _
                        Throw New Exception("er_inserisciFasciaRitiro_Kordine_" & ObjTestataOrdine.Chiave)
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


#End Region

#Region "Stati Approvazione Ordine"

    ''' <summary>
    ''' Maps the current row into a StatiApprovazioneOrdine; Nothing is returned if any conversion
    ''' fails.
    ''' </summary>
    Private Function RiempiStrutturaStatiApprovazioneOrdine(ByVal RigheDati As IEnumerator) As StatiApprovazioneOrdine
        Try
            Dim Reso As StatiApprovazioneOrdine = Nothing

            Reso.Chiave = CInt(RigheDati.Current("CHIAVE"))
            Reso.ChiaveOrdine = CInt(RigheDati.Current("CHIAVEORDINE"))
            ' CStr throws on DBNull, so a NULL user column makes the whole mapping fail and return
            ' Nothing, while the date columns below are checked and, when NULL, keep their
            ' default.
            Reso.UserImmissione = CStr(RigheDati.Current("USRIMMISSIONE"))
            If Not RigheDati.Current("DTIMMISSIONE") Is DBNull.Value Then Reso.DataImmissione = CDate(RigheDati.Current("DTIMMISSIONE"))
            Reso.UserRichApprovazione = CStr(RigheDati.Current("USRRICHAPPROV"))
            If Not RigheDati.Current("DTRICHAPPROV") Is DBNull.Value Then Reso.DataRichApprovazione = CDate(RigheDati.Current("DTRICHAPPROV"))
            Reso.UserApprovazione = CStr(RigheDati.Current("USRAPPROVV"))
            If Not RigheDati.Current("DTAPPROVV") Is DBNull.Value Then Reso.DataApprovazione = CDate(RigheDati.Current("DTAPPROVV"))
            Reso.UserConferma = CStr(RigheDati.Current("USRCONFERMA"))
            If Not RigheDati.Current("DTCONFERMA") Is DBNull.Value Then Reso.DataConferma = CDate(RigheDati.Current("DTCONFERMA"))

            Return Reso
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone read on a fresh connection with no transaction; the connection is closed in
    ''' Finally.
    ''' </summary>
    Public Function PrelevaStatiApprovazioneOrdine(ByVal Chiave As Integer) As StatiApprovazioneOrdine
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DBdataTran As OdbcTransaction = Nothing
            Return PrelevaStatiApprovazioneOrdine(DBdata, DBdataTran, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for callers with an open connection but no transaction.
    ''' </summary>
    Public Function PrelevaStatiApprovazioneOrdine(ByRef DBdata As OdbcConnection,
                                                   ByVal Chiave As Integer) As StatiApprovazioneOrdine
        Try
            Return PrelevaStatiApprovazioneOrdine(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up the approval state by its own CHIAVE, using the same company and empty-STATO
    ''' filters as the slot read.
    ''' </summary>
    Public Function PrelevaStatiApprovazioneOrdine(ByRef DBdata As OdbcConnection,
                                                   ByRef DBdataTran As OdbcTransaction,
                                                   ByVal Chiave As Integer) As StatiApprovazioneOrdine
        Try
            Dim Reso As StatiApprovazioneOrdine = Nothing

            Dim Sql As String

            Sql = "SELECT * FROM dt_ordven_statapprov WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Utility.ValidateString(Login.Azienda & "") & "') AND (STATO IS NULL OR STATO='') "
            Sql &= " AND CHIAVE=" & Chiave

            Dim Rigadati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Sql, Nothing)
            ' A Nothing enumerator is turned into an exception so it is logged together with the
            ' SQL text.
            If Rigadati Is Nothing Then Throw New Exception("er_GetIEnumerator " & Sql)

            ' As with the slot read, the last matching row wins, and zero rows leave the result as
            ' Nothing.
            While Rigadati.MoveNext
                Reso = RiempiStrutturaStatiApprovazioneOrdine(Rigadati)
            End While
            Return Reso
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the approval state of an order by its order key, on its own connection, which is
    ''' closed in Finally.
    ''' </summary>
    Public Function PrelevaStatiApprovazioneOrdineDaKOrdine(ByVal ChiaveOrdine As Integer) As StatiApprovazioneOrdine
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DBdataTran As OdbcTransaction = Nothing
            Return PrelevaStatiApprovazioneOrdineDaKOrdine(DBdata, DBdataTran, ChiaveOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload that runs the order-key lookup on the caller's connection with no
    ''' transaction.
    ''' </summary>
    Public Function PrelevaStatiApprovazioneOrdineDaKOrdine(ByRef DBdata As OdbcConnection,
                                                            ByVal ChiaveOrdine As Integer) As StatiApprovazioneOrdine
        Try
            Return PrelevaStatiApprovazioneOrdineDaKOrdine(DBdata, Nothing, ChiaveOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
