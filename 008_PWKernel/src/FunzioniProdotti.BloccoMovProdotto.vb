' Reads and writes the per-product movement-block row in an_prod_blkmov, writes rows to
' tm_prod_blkmov that also carry a file row number and an outcome, and empties tm_prod_blkmov.
' Each write comes as a pair. One public overload opens its own connection from
' Login.DBAziendaString, starts a transaction, delegates, then commits or rolls back. The other
' takes an open connection and an optional transaction, so several calls can share one unit of
' work. The write workers log failures through Utility.LogRecord and return False, while the
' three-argument read logs and rethrows. Reads pass from the one-argument overload through the
' connection overload to the transaction overload, which fills its result with
' RiempiStrutturaBloccoMovProdotto.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniProdotti

#Region "Blocchi movimentazione prodotto"

    ''' <summary>
    ''' Copies the row the enumerator is positioned on into a BloccoMovProdotto, so the caller must
    ''' already have called MoveNext. Columns are read by name, so a missing column or a value that
    ''' will not convert throws; the error is logged and passed on to the caller.
    ''' </summary>
    Private Function RiempiStrutturaBloccoMovProdotto(ByVal RigheDati As IEnumerator(Of DataRow)) As BloccoMovProdotto

        Try
            Dim RigaBlk As BloccoMovProdotto
            RigaBlk.Inuse = RigheDati.Current("INUSE")
            RigaBlk.Userinuse = RigheDati.Current("USERINUSE")
            RigaBlk.Prginuse = RigheDati.Current("PRGINUSE")
            RigaBlk.PWData = RigheDati.Current("PWDATA")
            RigaBlk.PWUtente = RigheDati.Current("PWUTENTE")
            RigaBlk.PWProgramma = RigheDati.Current("PWPROGRAMMA")
            RigaBlk.Stato = RigheDati.Current("STATO")
            RigaBlk.Ditta = RigheDati.Current("DITTA")
            RigaBlk.CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
            RigaBlk.BlkOffVen = RigheDati.Current("BLKOFFVEN")
            RigaBlk.BlkOrdVen = RigheDati.Current("BLKORDVEN")
            RigaBlk.BlkDDTVen = RigheDati.Current("BLKDDTVEN")
            RigaBlk.BlkAllVen = RigheDati.Current("BLKALLVEN")
            RigaBlk.BlkFatVen = RigheDati.Current("BLKFATVEN")
            RigaBlk.BlkFatPro = RigheDati.Current("BLKFATPRO")
            RigaBlk.BlkNotCre = RigheDati.Current("BLKNOTCRE")
            RigaBlk.BlkOrdTer = RigheDati.Current("BLKORDTER")
            RigaBlk.BlkOrdAcq = RigheDati.Current("BLKORDACQ")
            RigaBlk.BlkDDTTra = RigheDati.Current("BLKDDTTRA")
            RigaBlk.BlkOrdPrz = RigheDati.Current("BLKORDPRZ")
            RigaBlk.NotaBlk = RigheDati.Current("NOTABLK")
            ' Assigning to the function name sets the return value; nothing after this line runs
            ' inside the Try.
            RiempiStrutturaBloccoMovProdotto = RigaBlk
        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Opens and owns its connection for one read, with no transaction. Because the two-argument
    ''' overload already catches and returns Nothing, this Catch only sees failures from setting the
    ''' connection string, opening or closing.
    ''' </summary>
    Public Function RecuperaBloccoMovProdotto(ByVal CodiceProdotto As String) As BloccoMovProdotto
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' The inner call swallows its own errors, so a failed query arrives here as Nothing
            ' rather than as an exception.
            Dim RigaBlkMagProdotto As BloccoMovProdotto = RecuperaBloccoMovProdotto(DBdata, CodiceProdotto)

            ' Closing before the return value is set keeps the normal path from relying on
            ' Finally; the State check there makes the second Close harmless.
            DBdata.Close()
            RecuperaBloccoMovProdotto = RigaBlkMagProdotto

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            RecuperaBloccoMovProdotto = Nothing
        Finally
            ' Runs on both paths, so a connection that opened but then failed is still released.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reads outside any transaction by passing Nothing on. Errors are logged twice, once by the
    ''' inner overload and once here, and then become a Nothing result instead of an exception.
    ''' </summary>
    Public Function RecuperaBloccoMovProdotto(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String) As BloccoMovProdotto

        Try

            RecuperaBloccoMovProdotto = RecuperaBloccoMovProdotto(DBdata, Nothing, CodiceProdotto)
        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            RecuperaBloccoMovProdotto = Nothing
        End Try

    End Function

    ''' <summary>
    ''' A failure is logged and passed on to the caller. If no row matches, it returns a new,
    ''' empty BloccoMovProdotto, so callers can tell "no block stored" apart from an error.
    ''' </summary>
    Public Function RecuperaBloccoMovProdotto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceProdotto As String) As BloccoMovProdotto
        Try
            ' Rows are matched on CODICEPRODOTTO alone, and DITTA is not part of the WHERE clause.
            Dim Selezione As String = "SELECT * FROM an_prod_blkmov WHERE CODICEPRODOTTO='" _
                & Utility.ValidateString(CodiceProdotto, 4) & "'"

            ' DBdataTran may be Nothing when the call comes through the two-argument overload. A
            ' Nothing enumerator is turned into an exception whose message carries the full query
            ' text.
            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Selezione, Nothing)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Selezione)

            ' Starting from a new instance is what gives the empty result when the loop body never
            ' runs.
            Dim RigaBlkProd As New BloccoMovProdotto
            ' Each matching row overwrites the previous result, so the last row read wins. For
            ' example, if two rows share the code, the second one is returned.
            Do While RigheDati.MoveNext()
                RigaBlkProd = RiempiStrutturaBloccoMovProdotto(RigheDati)
            Loop

            RecuperaBloccoMovProdotto = RigaBlkProd

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Wraps the worker in its own connection and transaction, so the insert is committed only when
    ''' the worker reports success.
    ''' </summary>
    Public Function InserisciBloccoMovProdotto( _
                                            ByVal CodiceProdotto As String, _
                                            ByVal BlkOffVen As TipoBloccoMov, _
                                            ByVal BlkOrdVen As TipoBloccoMov, _
                                            ByVal BlkDDTVen As TipoBloccoMov, _
                                            ByVal BlkAllVen As TipoBloccoMov, _
                                            ByVal BlkFatVen As TipoBloccoMov, _
                                            ByVal BlkFatPro As TipoBloccoMov, _
                                            ByVal BlkNotCre As TipoBloccoMov, _
                                            ByVal BlkOrdTer As TipoBloccoMov, _
                                            ByVal BlkOrdAcq As TipoBloccoMov, _
                                            ByVal BlkDDTTra As TipoBloccoMov, _
                                            ByVal BlkOrdPrz As TipoBloccoMov, _
                                            ByVal NotaBlk As String) As Boolean
        Dim DBdata As New OdbcConnection
        ' Kept as Nothing until BeginTransaction succeeds, so the Catch can tell whether there is
        ' anything to roll back.
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' A False from the worker is turned into an exception, so logging, rollback and the
            ' False result all go through one Catch. The message carries the product code.
            If Not (InserisciBloccoMovProdotto(DBdata, DBdataTran, CodiceProdotto, BlkOffVen, BlkOrdVen, BlkDDTVen, _
                                                BlkAllVen, BlkFatVen, BlkFatPro, BlkNotCre, BlkOrdTer, BlkOrdAcq, _
                                                BlkDDTTra, BlkOrdPrz, NotaBlk)) Then _
                Throw New Exception("ER_InserisciBloccoMovProdotto_" & CodiceProdotto)

            ' The commit must come before Close, because the transaction is bound to this
            ' connection.
            DBdataTran.Commit()
            DBdata.Close()

            InserisciBloccoMovProdotto = True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' If Rollback itself throws, that exception leaves the method instead of False, and
            ' Finally still closes the connection.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            InserisciBloccoMovProdotto = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Runs inside DBdataTran when one is given, otherwise as a standalone command. It returns
    ''' False for any failure, including a row count other than one.
    ''' </summary>
    Public Function InserisciBloccoMovProdotto( _
                                            ByRef DBdata As OdbcConnection, _
                                            ByRef DBdataTran As OdbcTransaction, _
                                            ByVal CodiceProdotto As String, _
                                            ByVal BlkOffVen As TipoBloccoMov, _
                                            ByVal BlkOrdVen As TipoBloccoMov, _
                                            ByVal BlkDDTVen As TipoBloccoMov, _
                                            ByVal BlkAllVen As TipoBloccoMov, _
                                            ByVal BlkFatVen As TipoBloccoMov, _
                                            ByVal BlkFatPro As TipoBloccoMov, _
                                            ByVal BlkNotCre As TipoBloccoMov, _
                                            ByVal BlkOrdTer As TipoBloccoMov, _
                                            ByVal BlkOrdAcq As TipoBloccoMov, _
                                            ByVal BlkDDTTra As TipoBloccoMov, _
                                            ByVal BlkOrdPrz As TipoBloccoMov, _
                                            ByVal NotaBlk As String) As Boolean

        Try

            ' The column order puts BLKALLVEN before BLKDDTVEN, unlike the parameter list, and the
            ' values below follow the column order. Any change to one list must be mirrored in the
            ' other.
            Dim StrSql As String = "INSERT INTO an_prod_blkmov" _
                & " (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICEPRODOTTO" _
                & ",BLKOFFVEN,BLKORDVEN,BLKALLVEN,BLKDDTVEN,BLKFATVEN,BLKFATPRO,BLKNOTCRE,BLKORDTER,BLKORDACQ,BLKDDTTRA,BLKORDPRZ,NOTABLK)"

            ' INUSE, USERINUSE, PRGINUSE and STATO get fixed literals, and PWDATA takes the
            ' database server's clock. The three markers stand for PWUTENTE, PWPROGRAMMA and
            ' DITTA, in that order.
            StrSql = StrSql & " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',"

            ' Fourth positional marker, bound to CODICEPRODOTTO.
            StrSql = StrSql & "?,"
            ' The VB & operator turns an enum operand into its underlying number, so the SQL gets
            ' a bare numeric literal. For example, a member whose value is 1 appends "1,".
            StrSql = StrSql & BlkOffVen & ","
            StrSql = StrSql & BlkOrdVen & ","
            StrSql = StrSql & BlkAllVen & ","
            StrSql = StrSql & BlkDDTVen & ","
            StrSql = StrSql & BlkFatVen & ","
            StrSql = StrSql & BlkFatPro & ","
            StrSql = StrSql & BlkNotCre & ","
            StrSql = StrSql & BlkOrdTer & ","
            StrSql = StrSql & BlkOrdAcq & ","
            StrSql = StrSql & BlkDDTTra & ","
            StrSql = StrSql & BlkOrdPrz & ","
            ' The note goes through Utility.ValidateString before being quoted; this literal also
            ' closes the VALUES list.
            StrSql = StrSql & "'" & Utility.ValidateString(NotaBlk, 10) & "')"

            Dim DBCom As OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                DBCom = New OdbcCommand(StrSql, DBdata)
            Else
                DBCom = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If

            ' ODBC binds "?" markers by position, not by name, so these four AddWithValue calls
            ' must stay in the same order as the markers. Concatenating with "" turns a Nothing
            ' value into an empty string.
            DBCom.Parameters.AddWithValue("PWUTENTE", "" & Login.Utente)
            DBCom.Parameters.AddWithValue("PWPROGRAMMA", "" & Login.ApplicazioneDelTab)
            DBCom.Parameters.AddWithValue("DITTA", "" & Login.Azienda)
            DBCom.Parameters.AddWithValue("CODICEPRODOTTO", "" & CodiceProdotto)

            ' Exactly one inserted row counts as success. Any other count raises a bare exception,
            ' which the Catch logs and reports as False.
            If DBCom.ExecuteNonQuery() <> 1 Then Throw New Exception()

            '
            ' Ok rec inserito
            '
            InserisciBloccoMovProdotto = True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            InserisciBloccoMovProdotto = False
        End Try

    End Function

    ''' <summary>
    ''' Same open, transaction, delegate and commit pattern as the insert wrapper, applied to the
    ''' update worker.
    ''' </summary>
    Public Function ModificaBloccoMovProdotto( _
                                            ByVal CodiceProdotto As String, _
                                            ByVal BlkOffVen As TipoBloccoMov, _
                                            ByVal BlkOrdVen As TipoBloccoMov, _
                                            ByVal BlkDDTVen As TipoBloccoMov, _
                                            ByVal BlkAllVen As TipoBloccoMov, _
                                            ByVal BlkFatVen As TipoBloccoMov, _
                                            ByVal BlkFatPro As TipoBloccoMov, _
                                            ByVal BlkNotCre As TipoBloccoMov, _
                                            ByVal BlkOrdTer As TipoBloccoMov, _
                                            ByVal BlkOrdAcq As TipoBloccoMov, _
                                            ByVal BlkDDTTra As TipoBloccoMov, _
                                            ByVal BlkOrdPrz As TipoBloccoMov, _
                                            ByVal NotaBlk As String) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' A False from the worker is converted into an exception so the Catch rolls back. Here
            ' the rollback runs before logging, unlike the insert wrappers.
            If Not (ModificaBloccoMovProdotto(DBdata, DBdataTran, CodiceProdotto, BlkOffVen, BlkOrdVen, BlkDDTVen, _
                                                BlkAllVen, BlkFatVen, BlkFatPro, BlkNotCre, BlkOrdTer, BlkOrdAcq, BlkDDTTra, _
                                                BlkOrdPrz, NotaBlk)) Then _
                Throw New Exception("Er_ModificaBloccoMovProdotto_" & CodiceProdotto)

            DBdataTran.Commit()
            DBdata.Close()

            ModificaBloccoMovProdotto = True

        Catch ex As Exception

            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ModificaBloccoMovProdotto = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Rewrites PWDATA, PWUTENTE, PWPROGRAMMA, every block column and the note for the row with the
    ''' given code. INUSE, USERINUSE, PRGINUSE, DITTA, STATO and CODICEPRODOTTO are left as stored.
    ''' </summary>
    Public Function ModificaBloccoMovProdotto( _
                                            ByRef DBdata As OdbcConnection, _
                                            ByRef DBdataTran As OdbcTransaction, _
                                            ByVal CodiceProdotto As String, _
                                            ByVal BlkOffVen As TipoBloccoMov, _
                                            ByVal BlkOrdVen As TipoBloccoMov, _
                                            ByVal BlkDDTVen As TipoBloccoMov, _
                                            ByVal BlkAllVen As TipoBloccoMov, _
                                            ByVal BlkFatVen As TipoBloccoMov, _
                                            ByVal BlkFatPro As TipoBloccoMov, _
                                            ByVal BlkNotCre As TipoBloccoMov, _
                                            ByVal BlkOrdTer As TipoBloccoMov, _
                                            ByVal BlkOrdAcq As TipoBloccoMov, _
                                            ByVal BlkDDTTra As TipoBloccoMov, _
                                            ByVal BlkOrdPrz As TipoBloccoMov, _
                                            ByVal NotaBlk As String) As Boolean

        Try

            Dim StrSql As String = "UPDATE an_prod_blkmov SET"

            ' CURRENT_TIMESTAMP is evaluated by the server, so the stored time does not depend on
            ' the client's clock.
            StrSql = StrSql & " PWDATA=CURRENT_TIMESTAMP,"
            StrSql = StrSql & " PWUTENTE=?,"
            StrSql = StrSql & " PWPROGRAMMA=?,"

            ' Same enum-to-number concatenation as the insert, and the same
            ' BLKALLVEN-before-BLKDDTVEN order.
            StrSql = StrSql & " BLKOFFVEN=" & BlkOffVen & ","
            StrSql = StrSql & " BLKORDVEN=" & BlkOrdVen & ","
            StrSql = StrSql & " BLKALLVEN=" & BlkAllVen & ","
            StrSql = StrSql & " BLKDDTVEN=" & BlkDDTVen & ","
            StrSql = StrSql & " BLKFATVEN=" & BlkFatVen & ","
            StrSql = StrSql & " BLKFATPRO=" & BlkFatPro & ","
            StrSql = StrSql & " BLKNOTCRE=" & BlkNotCre & ","
            StrSql = StrSql & " BLKORDTER=" & BlkOrdTer & ","
            StrSql = StrSql & " BLKORDACQ=" & BlkOrdAcq & ","
            StrSql = StrSql & " BLKDDTTRA=" & BlkDDTTra & ","
            StrSql = StrSql & " BLKORDPRZ=" & BlkOrdPrz & ","
            StrSql = StrSql & " NOTABLK='" & Utility.ValidateString(NotaBlk, 10) & "'"

            ' Third positional marker. It binds to the third AddWithValue below, after the two
            ' audit values.
            StrSql = StrSql & " WHERE CODICEPRODOTTO=?"

            Dim DBCom As OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                DBCom = New OdbcCommand(StrSql, DBdata)
            Else
                DBCom = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If

            ' The order must match the markers: PWUTENTE, then PWPROGRAMMA, then the product code
            ' for the WHERE clause.
            DBCom.Parameters.AddWithValue("PWUTENTE", "" & Login.Utente)
            DBCom.Parameters.AddWithValue("PWPROGRAMMA", "" & Login.ApplicazioneDelTab)
            DBCom.Parameters.AddWithValue("CODICEPRODOTTO", "" & CodiceProdotto)

            ' Zero matched rows gives False, so this never creates a missing row and the insert
            ' path has to be used instead. With a Nothing transaction, a count above one has
            ' already changed those rows even though False is returned.
            If DBCom.ExecuteNonQuery() <> 1 Then Throw New Exception()

            ModificaBloccoMovProdotto = True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ModificaBloccoMovProdotto = False
        End Try

    End Function

    ''' <summary>
    ''' Same wrapper pattern for the tm_prod_blkmov insert. Its exception message reuses the
    ''' "ER_InserisciBloccoMovProdotto_" text of the an_prod_blkmov wrapper, so log entries from the
    ''' two look alike.
    ''' </summary>
    Public Function InserisciTMBloccoMovProdotto( _
                                        ByVal CodiceProdotto As String, _
                                        ByVal BlkOffVen As TipoBloccoMov, _
                                        ByVal BlkOrdVen As TipoBloccoMov, _
                                        ByVal BlkDDTVen As TipoBloccoMov, _
                                        ByVal BlkAllVen As TipoBloccoMov, _
                                        ByVal BlkFatVen As TipoBloccoMov, _
                                        ByVal BlkFatPro As TipoBloccoMov, _
                                        ByVal BlkNotCre As TipoBloccoMov, _
                                        ByVal BlkOrdTer As TipoBloccoMov, _
                                        ByVal BlkOrdAcq As TipoBloccoMov, _
                                        ByVal BlkDDTTra As TipoBloccoMov, _
                                        ByVal BlkOrdPrz As TipoBloccoMov, _
                                        ByVal NotaBlk As String, ByVal RigaFile As Integer, ByVal Esito As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not (InserisciTMBloccoMovProdotto(DBdata, DBdataTran, CodiceProdotto, BlkOffVen, BlkOrdVen, BlkDDTVen, _
                                                BlkAllVen, BlkFatVen, BlkFatPro, BlkNotCre, BlkOrdTer, BlkOrdAcq, _
                                                BlkDDTTra, BlkOrdPrz, NotaBlk, RigaFile, Esito)) Then _
                Throw New Exception("ER_InserisciBloccoMovProdotto_" & CodiceProdotto)

            DBdataTran.Commit()
            DBdata.Close()

            InserisciTMBloccoMovProdotto = True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            InserisciTMBloccoMovProdotto = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Takes the same values as the an_prod_blkmov insert plus RigaFile and Esito, and writes them
    ''' to tm_prod_blkmov inside DBdataTran when one is given.
    ''' </summary>
    Public Function InserisciTMBloccoMovProdotto( _
                                            ByRef DBdata As OdbcConnection, _
                                            ByRef DBdataTran As OdbcTransaction, _
                                            ByVal CodiceProdotto As String, _
                                            ByVal BlkOffVen As TipoBloccoMov, _
                                            ByVal BlkOrdVen As TipoBloccoMov, _
                                            ByVal BlkDDTVen As TipoBloccoMov, _
                                            ByVal BlkAllVen As TipoBloccoMov, _
                                            ByVal BlkFatVen As TipoBloccoMov, _
                                            ByVal BlkFatPro As TipoBloccoMov, _
                                            ByVal BlkNotCre As TipoBloccoMov, _
                                            ByVal BlkOrdTer As TipoBloccoMov, _
                                            ByVal BlkOrdAcq As TipoBloccoMov, _
                                            ByVal BlkDDTTra As TipoBloccoMov, _
                                            ByVal BlkOrdPrz As TipoBloccoMov, _
                                            ByVal NotaBlk As String, ByVal RigaFile As Integer, ByVal Esito As String) As Boolean

        Try
            ' Without Login.validLicense, nothing is written; the exception is logged and the
            ' method returns False.
            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            ' Same column layout as an_prod_blkmov, with RIGAFILE and ESITO added at the end.
            Dim StrSql As String = "INSERT INTO tm_prod_blkmov" _
                & " (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICEPRODOTTO" _
                & ",BLKOFFVEN,BLKORDVEN,BLKALLVEN,BLKDDTVEN,BLKFATVEN,BLKFATPRO,BLKNOTCRE,BLKORDTER,BLKORDACQ,BLKDDTTRA,BLKORDPRZ,NOTABLK,RIGAFILE,ESITO)"

            ' The markers again stand for PWUTENTE, PWPROGRAMMA, DITTA and then CODICEPRODOTTO,
            ' bound positionally below.
            StrSql = StrSql & " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',"

            StrSql = StrSql & "?,"
            StrSql = StrSql & BlkOffVen & ","
            StrSql = StrSql & BlkOrdVen & ","
            StrSql = StrSql & BlkAllVen & ","
            StrSql = StrSql & BlkDDTVen & ","
            StrSql = StrSql & BlkFatVen & ","
            StrSql = StrSql & BlkFatPro & ","
            StrSql = StrSql & BlkNotCre & ","
            StrSql = StrSql & BlkOrdTer & ","
            StrSql = StrSql & BlkOrdAcq & ","
            StrSql = StrSql & BlkDDTTra & ","
            StrSql = StrSql & BlkOrdPrz & ","
            ' RigaFile is appended unquoted as a number, while Esito goes through
            ' Utility.ValidateString and is quoted. For example, RigaFile = 12 adds ",12," between
            ' the quoted note and the quoted Esito.
            StrSql = StrSql & "'" & Utility.ValidateString(NotaBlk, 10) & "'," & RigaFile & ",'" & Utility.ValidateString(Esito, 4) & "')"

            Dim DBCom As OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                DBCom = New OdbcCommand(StrSql, DBdata)
            Else
                DBCom = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If

            ' The binding order must match the four markers, as in the an_prod_blkmov insert.
            DBCom.Parameters.AddWithValue("PWUTENTE", "" & Login.Utente)
            DBCom.Parameters.AddWithValue("PWPROGRAMMA", "" & Login.ApplicazioneDelTab)
            DBCom.Parameters.AddWithValue("DITTA", "" & Login.Azienda)
            DBCom.Parameters.AddWithValue("CODICEPRODOTTO", "" & CodiceProdotto)

            ' Exactly one inserted row counts as success; anything else is logged and reported as
            ' False.
            If DBCom.ExecuteNonQuery() <> 1 Then Throw New Exception()

            '
            ' Ok rec inserito
            '
            InserisciTMBloccoMovProdotto = True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            InserisciTMBloccoMovProdotto = False
        End Try

    End Function

    ''' <summary>
    ''' Empties tm_prod_blkmov in its own connection and transaction, so a failed delete is rolled
    ''' back.
    ''' </summary>
    Public Function EliminaRigheTempBlkProd() As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' A False from the worker becomes an exception so the shared Catch can roll back and
            ' log.
            If Not EliminaRigheTempBlkProd(DBdata, DBdataTran) Then Throw New Exception("er_EliminaRigheTempBlkProd")

            DBdataTran.Commit()
            DBdata.Close()

            EliminaRigheTempBlkProd = True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            EliminaRigheTempBlkProd = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's connection and transaction and applies the same license check as the
    ''' tm_prod_blkmov insert.
    ''' </summary>
    Public Function EliminaRigheTempBlkProd(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As Boolean

        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            ' Only a negative result from Utility.DeleteRecord counts as failure, so a result of 0
            ' still returns True.
            If Utility.DeleteRecord(DBData, DBDataTran, "tm_prod_blkmov", Nothing, True) < 0 Then Throw New Exception("er_EliminaRigheTempBlkProd")
            EliminaRigheTempBlkProd = True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            EliminaRigheTempBlkProd = False
        End Try
    End Function

#End Region

End Class
