' Reads and changes accruals and deferrals kept as headings in dt_ratris_head and rows in
' dt_ratris_rows, over ODBC. Most operations come as overloads. The outer one opens its own
' connection from Login.DBAziendaString and, for writes, a transaction that it commits or rolls
' back. The innermost one does the work on a connection and transaction supplied by the caller, so
' several steps can share one transaction. Inner overloads log failures and return False, Nothing
' or a non-positive key instead of throwing, and every row read is turned into a RigaRateoRisconto
' by RiempiStrutturaRigaRateoRisconto.
Imports System.Data.Odbc
Partial Public Class FunzioniContabilita


    ''' <summary>
    ''' Lega Kreg di Contabilita Generale Analitica a Kreg rateo Risconto utile per inverso rateo risconto da Analitica
    ''' </summary>
    ''' <param name="KTestataRatRis">chiavedi dt_ratris_head</param>
    ''' <param name="KReg">Kreg di co_reg_gen relativo alla analitica generale predisposta/salvata con vocefondi "x" (in Portoghese "movimento aperto") 
    ''' che contiene analitiche filtrabili o ripartibili con ricerc_fin o provenienti da registrazioni segnalate come possibile rateo/risconto </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AttribuisciKRegRipartAnalitica(ByVal KTestataRatRis As Integer, ByVal KReg As Integer) As Boolean
        ' Standalone wrapper: opens a connection and a transaction of its own, delegates to the
        ' overload taking both, and commits only when that overload reports success; any failure
        ' is logged, rolled back and returned as False.
        Dim myCon As New OdbcConnection
        Dim myT As OdbcTransaction = Nothing
        Try
            myCon.ConnectionString = Me.Login.DBAziendaString
            myCon.Open()
            myT = myCon.BeginTransaction
            If Not AttribuisciKRegRipartAnalitica(myCon, myT, KTestataRatRis, KReg) Then
                ' The inner overload returns False rather than throwing, so raising here is what
                ' sends control into the Catch and its rollback.
                Throw New Exception("er_AttribuisciKRegRipartAnalitica_" & KTestataRatRis)
            End If
            myT.Commit()
            myCon.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            ' myT is still Nothing when opening the connection or starting the transaction failed,
            ' and then there is nothing to roll back.
            If Not myT Is Nothing Then
                myT.Rollback()
            End If
            Return False
        Finally
            ' Covers the failure paths; on success the connection was already closed before
            ' Return.
            If Not myCon.State = ConnectionState.Closed Then
                myCon.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Lega Kreg di Contabilita Generale Analitica a Kreg rateo Risconto utile per inverso rateo risconto da Analitica
    ''' </summary>
    ''' <param name="DBdata"> database dei dati letto in chiamante </param>
    ''' <param name="DBdataTran"> Transazione dei dati in cors in chiamante </param>
    ''' <param name="KTestataRatRis">chiavedi dt_ratris_head</param>
    ''' <param name="KReg">Kreg di co_reg_gen relativo alla analitica generale predisposta/salvata con vocefondi "x" (in Portoghese "movimento aperto") 
    ''' che contiene analitiche filtrabili o ripartibili con ricerc_fin o provenienti da registrazioni segnalate come possibile rateo/risconto </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AttribuisciKRegRipartAnalitica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KTestataRatRis As Integer, ByVal KReg As Integer) As Boolean
        ' Writes KReg into KREGEXTRACONTRIPANAL of one heading and keeps the ANALITICA flag in
        ' step with it, stamping user, time and program. It runs inside the caller's transaction
        ' and never commits.
        Try


            Dim strQuery As String = "UPDATE dt_ratris_head"
            strQuery = strQuery & " SET PWUTENTE=?,"
            strQuery = strQuery & " PWDATA=CURRENT_TIMESTAMP,"
            strQuery = strQuery & " PWPROGRAMMA=?,"
            ' KReg and the heading key are concatenated into the text as integers; only user and
            ' program go through parameters.
            strQuery = strQuery & " KREGEXTRACONTRIPANAL=" & KReg & ","

            ' A positive KReg marks the heading as having analytics, while 0 unlinks it: KReg=0
            ' writes KREGEXTRACONTRIPANAL=0 and ANALITICA=0.
            If KReg > 0 Then
                strQuery = strQuery & " ANALITICA=1"
            Else
                strQuery = strQuery & " ANALITICA=0"
            End If
            strQuery = strQuery & " WHERE CHIAVE=" & KTestataRatRis

            Dim myCmd As New OdbcCommand(strQuery, DBdata, DBdataTran)
            ' ODBC parameters are positional and bind to the ? marks in the order they are added,
            ' so PWUTENTE must stay before PWPROGRAMMA; concatenating with "" turns a Nothing
            ' value into an empty string.
            myCmd.Parameters.AddWithValue("@PWUTENTE", "" & Login.Utente)
            myCmd.Parameters.AddWithValue("@PWPROGRAMMA", "" & Login.ApplicazioneDelTab)
            ' No row updated means no heading has this key, which is reported as failure.
            If myCmd.ExecuteNonQuery <= 0 Then
                Throw New Exception("er_AttribuisciKRegRipartAnalitica_" & KTestataRatRis)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    Public Function EliminaRateoRisconto(ByVal Chiave As Integer) As Boolean
        ' Standalone delete: opens a connection and a transaction, runs the keyed overload, and
        ' commits only if the heading, its rows and any linked registration were all removed.
        Dim myCon As New OdbcConnection
        Dim myT As OdbcTransaction = Nothing
        Try
            myCon.ConnectionString = Me.Login.DBAziendaString
            myCon.Open()
            myT = myCon.BeginTransaction
            If Not EliminaRateoRisconto(myCon, myT, Chiave) Then
                Throw New Exception("er_EliminaRateoRisconto_" & Chiave)
            End If
            myT.Commit()
            myCon.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not myT Is Nothing Then
                myT.Rollback()
            End If
            Return False
        Finally
            If Not myCon.State = ConnectionState.Closed Then
                myCon.Close()
            End If
        End Try
    End Function

    Public Function EliminaRateoRisconto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            ' Loads the heading first because the deletion needs its KRegExtraContRipAnal as well
            ' as its key; a heading whose Chiave is not positive is taken as not found.
            Dim ObJTestataRatRis As TestataRateoRisconto = RecuperaTestataRateoRisconto(DBdata, DBdataTran, Chiave)
            If ObJTestataRatRis.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataRateoRisconto_" & Chiave)
            End If

            If Not EliminaRateoRisconto(DBdata, DBdataTran, ObJTestataRatRis) Then
                Throw New Exception("er_EliminaRateoRisconto_" & Chiave)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function EliminaRateoRisconto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ObJTestataRatRis As TestataRateoRisconto) As Boolean
        ' Deletes a heading with everything hanging on it, in the caller's transaction: its rows
        ' first, then the registration linked through KRegExtraContRipAnal, and the heading row
        ' last. A failing step stops the rest and returns False, leaving the rollback to the
        ' caller.
        Try

            'cancellazione delle righe collegate
            Dim arrRows As ArrayList = RecuperaRigheRateoRiscontoDaKRateoRisconto(DBdata, DBdataTran, ObJTestataRatRis.Chiave, AvanzamentoContabilizzazione.Nessuno)
            ' An empty list deletes no rows and carries on to the posting and the heading.
            If arrRows Is Nothing Then
                ' Nothing signals a failed read, so the deletion stops instead of going on to
                ' remove the heading while its rows were never examined.
                Throw New Exception("er_RecuperaRigheRateoRiscontoDaKRateoRisconto_" & ObJTestataRatRis.Chiave)
            End If
            If Not arrRows Is Nothing AndAlso arrRows.Count > 0 Then
                For Each myRiga As RigaRateoRisconto In arrRows
                    ' Each row goes through EliminaRigaRateoRiscontro, and the first one that
                    ' fails aborts the whole deletion.
                    If Not EliminaRigaRateoRiscontro(DBdata, DBdataTran, myRiga) Then
                        Throw New Exception("er_EliminaRigaRateoRiscontro_" & myRiga.Chiave)
                    End If
                Next
            End If

            'eliminazione della registrazione evuentualmente collegata
            If ObJTestataRatRis.KRegExtraContRipAnal > 0 Then
                ' A KRegExtraContRipAnal of 0 or less means no linked registration, which is what
                ' AttribuisciKRegRipartAnalitica writes when called with KReg=0.
                If Not EliminaRegistrazione(DBdata, DBdataTran, ObJTestataRatRis.KRegExtraContRipAnal, True, False, False, False, False, True, False, False, False) Then
                    Throw New Exception("er_EliminaRegistrazione_K_" & ObJTestataRatRis.KRegExtraContRipAnal)
                End If
            End If

            Dim arrWhereFields As New Collections.Specialized.StringCollection
            ' The WHERE condition is handed to DeleteRecord as ready-made text built from the
            ' heading key.
            arrWhereFields.Add("CHIAVE=" & ObJTestataRatRis.Chiave)
            ' Only a negative result counts as failure, so a DeleteRecord result of 0 is still
            ' treated as success.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ratris_head", arrWhereFields, True) < 0 Then
                Throw New Exception("er_DeleteRecord")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Aggiorna l'avanzamento della contabilizzazione reclcolandola dalle singole righe 
    ''' </summary>
    ''' <param name="Chiave">chiave di dt_ratris_head</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AggiornaAvanzamentoContabilizzazioneRateo(ByVal Chiave As Integer) As Boolean
        Dim myCon As New OdbcConnection
        ' Standalone wrapper that recounts one heading's progress in its own transaction,
        ' committing only on success.
        Dim myT As OdbcTransaction = Nothing
        Try
            myCon.ConnectionString = Me.Login.DBAziendaString
            myCon.Open()
            myT = myCon.BeginTransaction
            If Not AggiornaAvanzamentoContabilizzazioneRateo(myCon, myT, Chiave) Then
                Throw New Exception("er_AggiornaAvanzamentoContabilizzazioneRateo_" & Chiave)
            End If
            myT.Commit()
            myCon.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not myT Is Nothing Then
                myT.Rollback()
            End If
            Return False
        Finally
            If Not myCon.State = ConnectionState.Closed Then
                myCon.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Aggiorna l'avanzamento della contabilizzazione reclcolandola dalle singole righe 
    ''' </summary>
    ''' <param name="DBdata">DBdata letto in chiamante</param>
    '''  <param name="DBdataTran">Transazione in corso del DBdata letto in chiamante</param>
    ''' <param name="Chiave">chiave di dt_ratris_head</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AggiornaAvanzamentoContabilizzazioneRateo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        ' Recomputes the heading's AVANZCONTABILIZ from its rows: each row is counted by its
        ' AvanzConta, and the three counts pick the value written below.
        Try
            Dim iNonIniziata As Integer = 0
            Dim iRilevExtra As Integer = 0
            Dim iCompl As Integer = 0
            'recuepro righe per ricontarle 
            Dim arrRows As ArrayList = RecuperaRigheRateoRiscontoDaKRateoRisconto(DBdata, DBdataTran, Chiave, AvanzamentoContabilizzazione.Nessuno)
            If arrRows Is Nothing Then
                Throw New Exception("er_RecuperaRigheRateoRiscontoDaKRateoRisconto_" & Chiave)
            End If
            If Not arrRows Is Nothing AndAlso arrRows.Count > 0 Then
                For Each myRiga As RigaRateoRisconto In arrRows
                    ' AvanzConta values other than the three listed are not counted and do not
                    ' affect the result.
                    Select Case myRiga.AvanzConta
                        Case FunzioniContabilita.AvanzamentoContabilizzazione.NonIniziata
                            iNonIniziata += 1
                        Case FunzioniContabilita.AvanzamentoContabilizzazione.RilevazioneExtra
                            iRilevExtra += 1
                        Case FunzioniContabilita.AvanzamentoContabilizzazione.Completata
                            iCompl += 1
                    End Select

                Next
            End If
            Dim strQuery As String = "UPDATE dt_ratris_head"
            strQuery = strQuery & " SET PWUTENTE=?,"
            strQuery = strQuery & " PWDATA=CURRENT_TIMESTAMP,"
            strQuery = strQuery & " PWPROGRAMMA=?,"
            ' Some completed rows with none extra and none not started give 2; completed rows
            ' mixed with others give 1; no completed rows but some extra give 3; anything else, an
            ' empty heading included, gives 0. For example, rows Completata, Completata,
            ' NonIniziata give iCompl=2 and iNonIniziata=1, so 1.
            If iCompl > 0 Then
                If iRilevExtra = 0 AndAlso iNonIniziata = 0 Then
                    strQuery = strQuery & " AVANZCONTABILIZ=" & 2
                Else
                    strQuery = strQuery & " AVANZCONTABILIZ=" & 1
                End If
            Else
                If iRilevExtra > 0 Then
                    strQuery = strQuery & " AVANZCONTABILIZ=" & 3
                Else
                    strQuery = strQuery & " AVANZCONTABILIZ=" & 0
                End If
            End If
            strQuery = strQuery & " WHERE CHIAVE=" & Chiave
            Dim myCmd As New OdbcCommand(strQuery, DBdata, DBdataTran)
            myCmd.Parameters.AddWithValue("@PWUTENTE", "" & Login.Utente)
            myCmd.Parameters.AddWithValue("@PWPROGRAMMA", "" & Login.ApplicazioneDelTab)
            ' Zero rows updated means no heading has this key, which is reported as failure.
            If myCmd.ExecuteNonQuery <= 0 Then
                Throw New Exception("er_AggiornaAvanzamentoContabilizzazioneRateo_" & Chiave)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function RiempiStrutturaRigaRateoRisconto(ByVal RigheDati As IEnumerator) As RigaRateoRisconto
        ' Builds a RigaRateoRisconto from the row the enumerator currently points at, so the
        ' caller must already have called MoveNext. Current is read late-bound by column name and
        ' each value is converted to the property's type; any read or conversion failure is logged
        ' and yields Nothing.
        Try
            Return New RigaRateoRisconto With {.Chiave = RigheDati.Current("CHIAVE"),
                                               .NumScaglione = RigheDati.Current("NUMSCAGLIONE"),
                                               .KRateoRisconto = RigheDati.Current("KRATRIS"),
                                               .DataIniComp = RigheDati.Current("DATAINICOMP"),
                                               .DataFinComp = RigheDati.Current("DATAFINECOMP"),
                                               .Importo = RigheDati.Current("IMPORTO"),
                                               .ImportoVa = RigheDati.Current("IMPORTOVA"),
                                               .AvanzConta = RigheDati.Current("AVANZCONTABILIZ"),
                                               .KregCont = RigheDati.Current("KREGCONT"),
                                               .KregExtraRilev = RigheDati.Current("KREGEXTRARILEV")
                                                }
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaRigaRateoRisconto(ByVal Chiave As Integer) As RigaRateoRisconto
        Dim myCon As New OdbcConnection
        ' Standalone read on a connection of its own; no transaction is opened because it only
        ' reads.
        Try
            myCon.ConnectionString = Me.Login.DBAziendaString
            myCon.Open()
            ' Passing Nothing makes the inner overload build its command without a transaction.
            Dim myDbDataTran As OdbcTransaction = Nothing

            RecuperaRigaRateoRisconto = RecuperaRigaRateoRisconto(myCon, myDbDataTran, Chiave)
            myCon.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not myCon.State = ConnectionState.Closed Then
                myCon.Close()
            End If
        End Try
    End Function
    Public Function RecuperaRigaRateoRisconto(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As RigaRateoRisconto
        ' Reads on the caller's open connection without a transaction, and leaves that connection
        ' open.
        Try
            Dim myDbDataTran As OdbcTransaction = Nothing

            RecuperaRigaRateoRisconto = RecuperaRigaRateoRisconto(DBdata, myDbDataTran, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaRigaRateoRisconto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As RigaRateoRisconto
        Try
            ' Returned as it is when no row matches, so a missing key gives this unfilled object
            ' rather than Nothing; Nothing is reserved for errors.
            Dim ObjRigaRatRis As New RigaRateoRisconto
            Dim strQuery As String

            strQuery = "SELECT * FROM dt_ratris_rows WHERE CHIAVE=" & Chiave
            Dim myCmd As New OdbcCommand(strQuery, DBdata)
            ' The transaction is attached only when one is supplied, so the same code serves
            ' standalone reads and reads inside a caller's transaction.
            If Not DBdataTran Is Nothing Then
                myCmd = New OdbcCommand(strQuery, DBdata, DBdataTran)
            End If

            Dim MyDataAdapter As New OdbcDataAdapter(myCmd)
            Dim MyData As New DataTable
            MyDataAdapter.Fill(MyData)
            Dim RigheDati As IEnumerator = MyData.Rows.GetEnumerator

            ' Each row read overwrites the previous object, so the last row read is the one
            ' returned.
            While RigheDati.MoveNext
                ObjRigaRatRis = RiempiStrutturaRigaRateoRisconto(RigheDati)
            End While
            Return ObjRigaRatRis
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaRigaRateoRiscontoDaKRilevRegExtra(ByVal Chiave As Integer) As RigaRateoRisconto
        Dim myCon As New OdbcConnection
        ' Standalone lookup by KREGEXTRARILEV on a connection of its own, without a transaction.
        Try
            myCon.ConnectionString = Me.Login.DBAziendaString
            myCon.Open()
            Dim myDbDataTran As OdbcTransaction = Nothing

            RecuperaRigaRateoRiscontoDaKRilevRegExtra = RecuperaRigaRateoRiscontoDaKRilevRegExtra(myCon, myDbDataTran, Chiave)
            myCon.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not myCon.State = ConnectionState.Closed Then
                myCon.Close()
            End If
        End Try
    End Function
    Public Function RecuperaRigaRateoRiscontoDaKRilevRegExtra(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As RigaRateoRisconto
        ' Uses the caller's open connection without a transaction and leaves it open.
        Try
            Dim myDbDataTran As OdbcTransaction = Nothing

            RecuperaRigaRateoRiscontoDaKRilevRegExtra = RecuperaRigaRateoRiscontoDaKRilevRegExtra(DBdata, myDbDataTran, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaRigaRateoRiscontoDaKRilevRegExtra(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As RigaRateoRisconto
        Try
            ' Returned unfilled when no row has this KREGEXTRARILEV; Nothing means an error.
            Dim ObjRigaRatRis As New RigaRateoRisconto
            Dim strQuery As String

            ' With no ORDER BY, if several rows share this KREGEXTRARILEV, the one returned is the
            ' last in whatever order the database sends them.
            strQuery = "SELECT * FROM dt_ratris_rows WHERE KREGEXTRARILEV=" & Chiave
            Dim myCmd As New OdbcCommand(strQuery, DBdata)
            If Not DBdataTran Is Nothing Then
                myCmd = New OdbcCommand(strQuery, DBdata, DBdataTran)
            End If

            Dim MyDataAdapter As New OdbcDataAdapter(myCmd)
            Dim MyData As New DataTable
            MyDataAdapter.Fill(MyData)
            Dim RigheDati As IEnumerator = MyData.Rows.GetEnumerator

            While RigheDati.MoveNext
                ObjRigaRatRis = RiempiStrutturaRigaRateoRisconto(RigheDati)
            End While
            Return ObjRigaRatRis
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaRigheRateoRiscontoDaKRateoRisconto(ByVal KRateoRisconto As Integer, Optional ByVal AvanzamentoContabiliz As AvanzamentoContabilizzazione = AvanzamentoContabilizzazione.Nessuno) As ArrayList
        Dim myCon As New OdbcConnection
        ' Standalone list read on a connection of its own; the optional stage filter is passed
        ' through unchanged.
        Try
            myCon.ConnectionString = Me.Login.DBAziendaString
            myCon.Open()
            Dim myDbDataTran As OdbcTransaction = Nothing

            RecuperaRigheRateoRiscontoDaKRateoRisconto = RecuperaRigheRateoRiscontoDaKRateoRisconto(myCon, myDbDataTran, KRateoRisconto, AvanzamentoContabiliz)
            myCon.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not myCon.State = ConnectionState.Closed Then
                myCon.Close()
            End If
        End Try
    End Function
    Public Function RecuperaRigheRateoRiscontoDaKRateoRisconto(ByRef DBdata As OdbcConnection, ByVal KRateoRisconto As Integer, Optional ByVal AvanzamentoContabiliz As AvanzamentoContabilizzazione = AvanzamentoContabilizzazione.Nessuno) As ArrayList
        ' Lists the rows on the caller's connection without a transaction.
        Try
            Dim myDbDataTran As OdbcTransaction = Nothing

            RecuperaRigheRateoRiscontoDaKRateoRisconto = RecuperaRigheRateoRiscontoDaKRateoRisconto(DBdata, myDbDataTran, KRateoRisconto, AvanzamentoContabiliz)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaRigheRateoRiscontoDaKRateoRisconto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KRateoRisconto As Integer, Optional ByVal AvanzamentoContabiliz As AvanzamentoContabilizzazione = AvanzamentoContabilizzazione.Nessuno) As ArrayList
        Try
            ' Returns the heading's rows in CHIAVE order: an empty list means none matched and
            ' Nothing means an error, a difference the callers above rely on.
            Dim ArrObjRigaRatRis As New ArrayList
            Dim strQuery As String

            ' Only rows with no STATO and belonging to the current company or to no company are
            ' read; the single ? is DITTA, bound below.
            strQuery = "SELECT * FROM dt_ratris_rows WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?)  "

            strQuery = strQuery & " AND KRATRIS = " & KRateoRisconto
            ' Nessuno leaves AVANZCONTABILIZ unfiltered; any other stage adds an equality on its
            ' integer value.
            If AvanzamentoContabiliz <> AvanzamentoContabilizzazione.Nessuno Then
                strQuery = strQuery & " AND AVANZCONTABILIZ=" & CInt(AvanzamentoContabiliz)
            End If


            strQuery = strQuery & " ORDER BY CHIAVE"

            Dim myCmd As New OdbcCommand(strQuery, DBdata)
            If Not DBdataTran Is Nothing Then
                myCmd = New OdbcCommand(strQuery, DBdata, DBdataTran)
            End If
            ' Binds the one ? placeholder to Login.Azienda; "" & turns a Nothing company into an
            ' empty string.
            myCmd.Parameters.AddWithValue("@DITTA", "" & Login.Azienda)

            Dim MyDataAdapter As New OdbcDataAdapter(myCmd)
            Dim MyData As New DataTable
            MyDataAdapter.Fill(MyData)
            Dim RigheDati As IEnumerator = MyData.Rows.GetEnumerator

            While RigheDati.MoveNext
                ArrObjRigaRatRis.Add(RiempiStrutturaRigaRateoRisconto(RigheDati))
            End While
            Return ArrObjRigaRatRis
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaRigheRateoDaKregCont(ByVal KRegCont As Integer) As ArrayList
        Dim myCon As New OdbcConnection
        ' The Return inside Try still runs Finally, which is where this wrapper closes its
        ' connection.
        Try
            myCon.ConnectionString = Me.Login.DBAziendaString
            myCon.Open()

            Dim myDbDataTran As OdbcTransaction = Nothing
            Return RecuperaRigheRateoDaKregCont(myCon, myDbDataTran, KRegCont)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not myCon.State = ConnectionState.Closed Then
                myCon.Close()
            End If
        End Try
    End Function

    Public Function RecuperaRigheRateoDaKregCont(ByRef DBdata As OdbcConnection, ByVal KRegCont As Integer) As ArrayList
        ' Reads on the caller's connection without a transaction.
        Try

            Dim myDbDataTran As OdbcTransaction = Nothing
            Return RecuperaRigheRateoDaKregCont(DBdata, myDbDataTran, KRegCont)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaRigheRateoDaKregCont(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KRegCont As Integer) As ArrayList
        ' Same filters on STATO and DITTA as the list read by heading, but selects by KREGCONT and
        ' has no ORDER BY, so the list order is whatever the database returns.
        Try
            Dim ArrObjRigaRatRis As New ArrayList
            Dim strQuery As String

            strQuery = "SELECT * FROM dt_ratris_rows WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?)  "
            strQuery = strQuery & " AND KREGCONT = " & KRegCont

            Dim myCmd As New OdbcCommand(strQuery, DBdata)
            If Not DBdataTran Is Nothing Then
                myCmd = New OdbcCommand(strQuery, DBdata, DBdataTran)
            End If
            myCmd.Parameters.AddWithValue("@DITTA", "" & Login.Azienda)

            Dim MyDataAdapter As New OdbcDataAdapter(myCmd)
            Dim MyData As New DataTable
            MyDataAdapter.Fill(MyData)
            Dim RigheDati As IEnumerator = MyData.Rows.GetEnumerator

            While RigheDati.MoveNext
                ArrObjRigaRatRis.Add(RiempiStrutturaRigaRateoRisconto(RigheDati))
            End While
            Return ArrObjRigaRatRis
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function InserisciRigaRateoRisconto(ByVal KRateoRisconto As Integer, ByVal DataIniComp As Integer, ByVal DataFineComp As Integer, ByVal Importo As Decimal, ByVal ImportoVa As Decimal) As Integer
        ' Inserts one row under heading KRateoRisconto through the overload taking a connection
        ' and transaction, then commits and returns the new key. A key of 0 or less is treated as
        ' failure, rolled back and returned as -1.
        Dim myCon As New OdbcConnection
        Dim myT As OdbcTransaction = Nothing
        Try
            myCon.ConnectionString = Me.Login.DBAziendaString
            myCon.Open()
            myT = myCon.BeginTransaction
            Dim iNuovaChiave As Integer = InserisciRigaRateoRisconto(myCon, myT, KRateoRisconto, DataIniComp, DataFineComp, Importo, ImportoVa)

            If iNuovaChiave <= 0 Then
                Throw New Exception("er_InserisciTestataRateoRisconto")
            End If
            myT.Commit()
            myCon.Close()
            Return iNuovaChiave
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If Not myT Is Nothing Then
                myT.Rollback()
            End If
            Return -1
        Finally
            If Not myCon.State = ConnectionState.Closed Then
                myCon.Close()
            End If
        End Try
    End Function


End Class
