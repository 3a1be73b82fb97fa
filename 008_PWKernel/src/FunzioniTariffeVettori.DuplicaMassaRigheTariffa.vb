' Runs bulk checks and copies over tariff headers, and loads tariff rows and bracket price lists
' from the company database. The bulk methods select the keys of headers in vl_tarifvett_head that
' match the current company, have a blank STATO and pass the optional filters. They then call
' ControllaDuplicaValidita or DuplicaValidita once per key and stop at the first failure. Most
' methods come as layered overloads: the outer one opens its own connection (and transaction where
' one is needed), the middle one passes a Nothing transaction, and the inner one does the work.
' The ByRef Count is carried between calls so that job-monitor progress keeps counting when
' ChiaveTask is positive.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan.MatchType
Imports TelnoVan.FileCSV
Imports TelnoVan

Partial Public Class FunzioniTariffeVettori

#Region "Duplica Validita"
    ''' <summary>
    ''' Checks every matching header without changing the transaction state, which stays with the
    ''' caller. Returns "" when all headers pass. Otherwise it returns the first non-empty result
    ''' from ControllaDuplicaValidita, or an exception message, after logging it; the remaining
    ''' headers are not checked.
    ''' </summary>
    Public Function ControllaDuplicaValiditaMassa(ByRef DBSys As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal descrizione As String, ByVal valuta As String, ByVal magazzino As String, ByVal codicefornitore As String, ByVal codiceprodotto As String, ByVal tiporiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, ByVal Validita As Integer, ByVal NuovaValiditaDa As Integer, ByVal NuovaValiditaA As Integer, ByVal TipoDest As TipoDestinazione, ByVal CodDest As String, ByVal TipoContr As TipoControllo, ByVal ChiaveTask As Integer, ByRef Count As Integer) As String
        Try
            ' The range is checked before any database access, so NuovaValiditaDa = 20 and
            ' NuovaValiditaA = 10 returns the message key at once.
            If NuovaValiditaDa > NuovaValiditaA Then Return "at_validitaspostavaliditainversa"

            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Me.Login)

            Dim sSql As String = "SELECT CHIAVE FROM vl_tarifvett_head "
            ' Headers with a NULL or empty DITTA match every company, as well as those whose DITTA
            ' equals Login.Azienda.
            sSql &= "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"

            ' Each text filter is added only when its value is non-null and not blank after
            ' trimming, so a value of only spaces means no filter on that column.
            If (descrizione Is Nothing) = False AndAlso descrizione.Trim <> "" Then
                sSql &= " AND DESCRIZIONE = '" & Utility.ValidateString(descrizione, 4) & "'"
            End If
            If (valuta Is Nothing) = False AndAlso valuta.Trim <> "" Then
                sSql &= " AND VALUTA = '" & Utility.ValidateString(valuta, 4) & "'"
            End If
            If (magazzino Is Nothing) = False AndAlso magazzino.Trim <> "" Then
                sSql &= " AND MAGAZZINO  ='" & Utility.ValidateString(magazzino, 4) & "'"
            End If
            If (codicefornitore Is Nothing) = False AndAlso codicefornitore.Trim <> "" Then
                sSql &= " AND CODICEFORNITORE ='" & Utility.ValidateString(codicefornitore, 4) & "'"
            End If
            If (codiceprodotto Is Nothing) = False AndAlso codiceprodotto.Trim <> "" Then
                sSql &= " AND CODICEPRODOTTO = '" & Utility.ValidateString(codiceprodotto, 4) & "'"
            End If
            ' TIPORIGA is filtered, by the enum's integer value, only for VENDITA or ACQUISTO; any
            ' other value selects headers of every row type.
            If tiporiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.VENDITA OrElse tiporiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ACQUISTO Then
                sSql &= " AND TIPORIGA =" & CInt(tiporiga)
            End If

            Dim cmd As OdbcCommand
            ' When a transaction is pending on the connection, ADO.NET requires each command to be
            ' given that transaction, so it is attached whenever one is passed in.
            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(sSql, DBdata)
            Else
                cmd = New OdbcCommand(sSql, DBdata, DBDataTran)
            End If
            Dim da As New OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            ' All keys are loaded before the loop, so dt.Rows.Count is available as the total in
            ' the progress text.
            da.Fill(dt)

            For Each dr As DataRow In dt.Rows
                If ChiaveTask > 0 Then
                    ' Count is raised before the state update. With Count starting at 0 and 8
                    ' headers, the third header reports "3-8". If the caller passes a Count
                    ' carried over from earlier work, the first number goes on from that value
                    ' while the second is only this query's total.
                    Count += 1
                    ' A failed job-monitor update ends the loop through the catch below, and its
                    ' message carries the task key.
                    If Not FunzioniPegasoWeb.aggJobMonitorState(DBSys, ChiaveTask, PWKernel.FunzioniPegasoWeb.jobsState.inCorso, Count & "-" & dt.Rows.Count, "") Then Throw New Exception("er_aggJobMonitorState_" & ChiaveTask)
                End If
                Dim i As Integer = 0
                Dim ret As String = ""
                ' Appending "" turns a DBNull key into an empty string, so TryParse fails and that
                ' header is skipped without error.
                If Integer.TryParse((dr("CHIAVE") & ""), i) Then
                    ret = ControllaDuplicaValidita(DBSys, DBdata, DBDataTran, i, Validita, NuovaValiditaDa, NuovaValiditaA, TipoDest, CodDest, TipoContr, ChiaveTask, Count)
                    ' A non-empty result is thrown so that the catch logs it and returns it
                    ' unchanged as this method's result.
                    If ret <> "" Then Throw New Exception(ret)
                End If
            Next

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Self-contained entry point. It opens the system connection (Login.DBString, passed on as
    ''' DBSys for job-monitor updates) and the company connection (Login.DBAziendaString), and runs
    ''' every header in a single transaction on the company connection. All headers are committed
    ''' together, or everything is rolled back when any one fails.
    ''' </summary>
    Public Function DuplicaValiditaMassa(ByVal descrizione As String, ByVal valuta As String, ByVal magazzino As String, ByVal codicefornitore As String, ByVal codiceprodotto As String, ByVal tiporiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, ByVal Validita As Integer, ByVal NuovaValiditaDa As Integer, ByVal NuovaValiditaA As Integer, ByVal VariazionePrezzo As Decimal, ByVal TipoVariazione As FunzioniListini.TipoVariazionePrezzo, ByVal Arrotondamento As Arrotondamento, ByVal PosizioneDecimaleArrotondamento As Integer, ByVal TipoDest As TipoDestinazione, ByVal CodDest As String, ByVal TipoContr As TipoControllo, ByVal ChiaveTask As Integer, ByRef Count As Integer) As Boolean
        Dim DBConn As New OdbcConnection, DBData As New OdbcConnection, Trans As OdbcTransaction = Nothing
        Try
            DBConn.ConnectionString = Login.DBString
            DBConn.Open()
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Trans = DBData.BeginTransaction
            ' The inner overload returns False instead of throwing, so False is turned into an
            ' exception here to reach the rollback.
            If Not DuplicaValiditaMassa(DBConn, DBData, Trans, descrizione, valuta, magazzino, codicefornitore, codiceprodotto, tiporiga, Validita, NuovaValiditaDa, NuovaValiditaA, VariazionePrezzo, TipoVariazione, Arrotondamento, PosizioneDecimaleArrotondamento, TipoDest, CodDest, TipoContr, ChiaveTask, Count) Then Throw New Exception("er_DuplicaValiditaMassa")
            Trans.Commit()
            DBData.Close()
            DBConn.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Trans is still Nothing if opening a connection or BeginTransaction failed, in which
            ' case there is nothing to roll back.
            If Not Trans Is Nothing Then Trans.Rollback()
            Return False
        Finally
            ' The Finally block closes both connections on the error path as well; the checks
            ' allow for the explicit closes already done on success.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBConn.State <> ConnectionState.Closed Then DBConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses connections the caller has already opened and leaves them open. It only owns the
    ''' transaction, which is committed when all headers succeed and rolled back otherwise. DBData
    ''' must be open, and BeginTransaction fails if the caller already has a transaction pending on
    ''' it.
    ''' </summary>
    Public Function DuplicaValiditaMassa(ByRef DBSys As OdbcConnection, ByRef DBData As OdbcConnection, ByVal descrizione As String, ByVal valuta As String, ByVal magazzino As String, ByVal codicefornitore As String, ByVal codiceprodotto As String, ByVal tiporiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, ByVal Validita As Integer, ByVal NuovaValiditaDa As Integer, ByVal NuovaValiditaA As Integer, ByVal VariazionePrezzo As Decimal, ByVal TipoVariazione As FunzioniListini.TipoVariazionePrezzo, ByVal Arrotondamento As Arrotondamento, ByVal PosizioneDecimaleArrotondamento As Integer, ByVal TipoDest As TipoDestinazione, ByVal CodDest As String, ByVal TipoContr As TipoControllo, ByVal ChiaveTask As Integer, ByRef Count As Integer) As Boolean
        Dim Trans As OdbcTransaction = Nothing
        Try
            Trans = DBData.BeginTransaction
            If Not DuplicaValiditaMassa(DBSys, DBData, Trans, descrizione, valuta, magazzino, codicefornitore, codiceprodotto, tiporiga, Validita, NuovaValiditaDa, NuovaValiditaA, VariazionePrezzo, TipoVariazione, Arrotondamento, PosizioneDecimaleArrotondamento, TipoDest, CodDest, TipoContr, ChiaveTask, Count) Then Throw New Exception("er_DuplicaValiditaMassa")
            Trans.Commit()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not Trans Is Nothing Then Trans.Rollback()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Worker overload that runs inside the caller's transaction, or with none when DBDataTran is
    ''' Nothing. It returns True when every header is copied. On the first failure it logs the error
    ''' and returns False without rolling back, leaving that to the caller, as the two overloads
    ''' above do. Unlike ControllaDuplicaValiditaMassa, it does not test whether NuovaValiditaDa is
    ''' greater than NuovaValiditaA.
    ''' </summary>
    Public Function DuplicaValiditaMassa(ByRef DBSys As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal descrizione As String, ByVal valuta As String, ByVal magazzino As String, ByVal codicefornitore As String, ByVal codiceprodotto As String, ByVal tiporiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, ByVal Validita As Integer, ByVal NuovaValiditaDa As Integer, ByVal NuovaValiditaA As Integer, ByVal VariazionePrezzo As Decimal, ByVal TipoVariazione As FunzioniListini.TipoVariazionePrezzo, ByVal Arrotondamento As Arrotondamento, ByVal PosizioneDecimaleArrotondamento As Integer, ByVal TipoDest As TipoDestinazione, ByVal CodDest As String, ByVal TipoContr As TipoControllo, ByVal ChiaveTask As Integer, ByRef Count As Integer) As Boolean
        Try
            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Me.Login)

            Dim sSql As String = "SELECT CHIAVE FROM vl_tarifvett_head "
            ' Same header selection as in ControllaDuplicaValiditaMassa, so for identical
            ' arguments the check and the copy visit the same set of headers.
            sSql &= "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"

            If (descrizione Is Nothing) = False AndAlso descrizione.Trim <> "" Then
                sSql &= " AND DESCRIZIONE = '" & Utility.ValidateString(descrizione, 4) & "'"
            End If
            If (valuta Is Nothing) = False AndAlso valuta.Trim <> "" Then
                sSql &= " AND VALUTA = '" & Utility.ValidateString(valuta, 4) & "'"
            End If
            If (magazzino Is Nothing) = False AndAlso magazzino.Trim <> "" Then
                sSql &= " AND MAGAZZINO  ='" & Utility.ValidateString(magazzino, 4) & "'"
            End If
            If (codicefornitore Is Nothing) = False AndAlso codicefornitore.Trim <> "" Then
                sSql &= " AND CODICEFORNITORE ='" & Utility.ValidateString(codicefornitore, 4) & "'"
            End If
            If (codiceprodotto Is Nothing) = False AndAlso codiceprodotto.Trim <> "" Then
                sSql &= " AND CODICEPRODOTTO = '" & Utility.ValidateString(codiceprodotto, 4) & "'"
            End If
            If tiporiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.VENDITA OrElse tiporiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ACQUISTO Then
                sSql &= " AND TIPORIGA =" & CInt(tiporiga)
            End If

            Dim cmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(sSql, DBData)
            Else
                cmd = New OdbcCommand(sSql, DBData, DBDataTran)
            End If
            Dim da As New OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            For Each dr As DataRow In dt.Rows
                If ChiaveTask > 0 Then
                    ' Progress is reported once per header, in the form "Count-Total", exactly as
                    ' in the check loop.
                    Count += 1
                    If Not FunzioniPegasoWeb.aggJobMonitorState(DBSys, ChiaveTask, PWKernel.FunzioniPegasoWeb.jobsState.inCorso, Count & "-" & dt.Rows.Count, "") Then Throw New Exception("er_aggJobMonitorState_" & ChiaveTask)
                End If
                Dim i As Integer = 0
                ' Keys that are NULL or not numeric are skipped rather than treated as errors.
                If Integer.TryParse((dr("CHIAVE") & ""), i) Then
                    ' The last two arguments are passed as 0 here, whereas the check variant
                    ' passes ChiaveTask and Count. A failure names the header key, for example
                    ' "er_spostavalidita_42" for header 42.
                    If Not DuplicaValidita(DBSys, DBData, DBDataTran, i, Validita, NuovaValiditaDa, NuovaValiditaA, VariazionePrezzo, TipoVariazione, Arrotondamento, PosizioneDecimaleArrotondamento, TipoDest, CodDest, TipoContr, 0, 0) Then Throw New Exception("er_spostavalidita_" & i)
                End If
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


#End Region

#Region "Gestione Record Riga Tariffarvettore"
    ''' <summary>
    ''' Maps the enumerator's current row into a RigaTariffaVettore, so the caller must already have
    ''' called MoveNext successfully. The PREFERITO column fills Preferenziale. If any column is
    ''' missing or cannot be assigned, the error is logged and Nothing is returned instead of a
    ''' partial object.
    ''' </summary>
    Private Function RiempiStrutturaRigaTariffaVettore(ByVal RigheDati As IEnumerator(Of DataRow)) As RigaTariffaVettore
        Try
            Return New RigaTariffaVettore With {.Chiave = RigheDati.Current("CHIAVE"), _
                                            .ChiaveTariffa = RigheDati.Current("CHIAVETARIFFA"), _
                                            .TipoDestinazione = RigheDati.Current("TIPODESTINAZIONE"), _
                                            .CodDestinazione = RigheDati.Current("CODDESTINAZIONE"), _
                                            .validitaDa = RigheDati.Current("VALIDITADA"), _
                                            .ValiditaA = RigheDati.Current("VALIDITAA"), _
                                            .TipoControllo = RigheDati.Current("TIPOCONTROLLO"), _
                                            .NumeroScaglione = RigheDati.Current("NUMEROSCAGLIONE"), _
                                            .Qtada = RigheDati.Current("QTADA"), _
                                            .Valore = RigheDati.Current("VALORE"), _
                                            .TipoValore = RigheDati.Current("TIPOVALORE"), _
                                            .Preferenziale = RigheDati.Current("PREFERITO")}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own company connection with no transaction, and the Finally block closes it even
    ''' when the lookup throws.
    ''' </summary>
    Public Function RecuperaRigaTariffaVettore(ByVal Chiave As Integer) As RigaTariffaVettore
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ris As RigaTariffaVettore = RecuperaRigaTariffaVettore(DBData, Nothing, Chiave)
            DBData.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for a connection the caller owns, with no transaction.
    ''' </summary>
    Public Function RecuperaRigaTariffaVettore(ByRef DBData As OdbcConnection, ByVal Chiave As Integer) As RigaTariffaVettore
        Try
            Return RecuperaRigaTariffaVettore(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up one row of dt_tarifvett_rows by CHIAVE, limited to the current company or to rows
    ''' with a blank DITTA.
    ''' </summary>
    Public Function RecuperaRigaTariffaVettore(ByRef DBData As OdbcConnection, ByRef DBDatatran As OdbcTransaction, ByVal Chiave As Integer) As RigaTariffaVettore
        Try
            Dim sSql As String = "SELECT * FROM dt_tarifvett_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CHIAVE=" & Chiave
            Dim cmd As OdbcCommand = Nothing
            If DBDatatran Is Nothing Then
                cmd = New OdbcCommand(sSql, DBData)
            Else
                cmd = New OdbcCommand(sSql, DBData, DBDatatran)
            End If

            Dim da As New OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            ' If no row matches, the new, empty RigaTariffaVettore is returned rather than
            ' Nothing. If several rows match, each overwrites the last, so the final row read
            ' wins. A mapping failure replaces the result with Nothing.
            Dim dtRow As IEnumerator(Of DataRow) = dt.Rows.GetEnumerator
            Dim myRiga As New RigaTariffaVettore
            While dtRow.MoveNext
                myRiga = RiempiStrutturaRigaTariffaVettore(dtRow)
            End While
            Return myRiga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens and closes its own company connection around the list query.
    ''' </summary>
    Public Function RecuperaListaRigheTariffaVettore(ByVal ChiaveTariffa As Integer) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ris As ArrayList = RecuperaListaRigheTariffaVettore(DBData, Nothing, ChiaveTariffa)
            DBData.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for a connection the caller owns, with no transaction.
    ''' </summary>
    Public Function RecuperaListaRigheTariffaVettore(ByRef DBData As OdbcConnection, ByVal ChiaveTariffa As Integer) As ArrayList
        Try
            Return RecuperaListaRigheTariffaVettore(DBData, Nothing, ChiaveTariffa)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns only the rows whose NUMEROSCAGLIONE is 1, giving one entry per row group rather than
    ''' every bracket. The result is an empty list when nothing matches. An entry can be Nothing
    ''' when its row fails to map, and Nothing is returned only when the query itself fails.
    ''' </summary>
    Public Function RecuperaListaRigheTariffaVettore(ByRef DBData As OdbcConnection, ByRef DBDatatran As OdbcTransaction, ByVal ChiaveTariffa As Integer) As ArrayList
        Try
            Dim sSql As String = "SELECT * FROM dt_tarifvett_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CHIAVETARIFFA=" & ChiaveTariffa & " AND NUMEROSCAGLIONE = 1"
            Dim cmd As OdbcCommand = Nothing
            If DBDatatran Is Nothing Then
                cmd = New OdbcCommand(sSql, DBData)
            Else
                cmd = New OdbcCommand(sSql, DBData, DBDatatran)
            End If

            Dim da As New OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            Dim dtRow As IEnumerator(Of DataRow) = dt.Rows.GetEnumerator
            Dim myRiga As New ArrayList
            While dtRow.MoveNext
                myRiga.Add(RiempiStrutturaRigaTariffaVettore(dtRow))
            End While
            Return myRiga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Recupero Prezzi"
    ''' <summary>
    ''' Opens its own company connection and looks up the brackets for a single row key.
    ''' </summary>
    Public Function RecuperaScaglioni(ByVal ChiaveRiga As Integer) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ris As ArrayList = RecuperaScaglioni(DBData, Nothing, ChiaveRiga)
            DBData.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for a connection the caller owns, with no transaction.
    ''' </summary>
    Public Function RecuperaScaglioni(ByRef DBData As OdbcConnection, ByVal ChiaveRiga As Integer) As ArrayList
        Try
            Return RecuperaScaglioni(DBData, Nothing, ChiaveRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce la lista prezzi riferita ai punti di scaglione di una tariffa
    ''' </summary>
    ''' <param name="ChiaveRiga">Chiave della riga della Tariffa da cui partire per controlli codici</param>
    Public Function RecuperaScaglioni(ByRef DBData As OdbcConnection, ByRef DBDatatran As OdbcTransaction, ByVal ChiaveRiga As Integer) As ArrayList
        ' Reads the row first, then asks for the brackets of its tariff using that row's own
        ' validity range, destination and control type. If the row lookup returns Nothing, reading
        ' its fields throws, and the catch returns Nothing.
        Try
            Dim myrigatariffa As RigaTariffaVettore = RecuperaRigaTariffaVettore(DBData, DBDatatran, ChiaveRiga)
            Return RecuperaScaglioni(DBData, DBDatatran, myrigatariffa.ChiaveTariffa, myrigatariffa.validitaDa, myrigatariffa.ValiditaA, myrigatariffa.TipoDestinazione, myrigatariffa.CodDestinazione, myrigatariffa.TipoControllo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same as the row-key lookup, except that the validity range comes from the caller, and it
    ''' opens its own connection.
    ''' </summary>
    Public Function RecuperaScaglioni(ByVal ChiaveRiga As Integer, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ris As ArrayList = RecuperaScaglioni(DBData, Nothing, ChiaveRiga, ValiditaDa, ValiditaA)
            DBData.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for a connection the caller owns, with no transaction, using a
    ''' caller-supplied validity range.
    ''' </summary>
    Public Function RecuperaScaglioni(ByRef DBData As OdbcConnection, ByVal ChiaveRiga As Integer, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer) As ArrayList
        Try
            Return RecuperaScaglioni(DBData, Nothing, ChiaveRiga, ValiditaDa, ValiditaA)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Takes the tariff key, destination and control type from the row, but replaces the row's
    ''' validity with ValiditaDa and ValiditaA. For example, a row valid from 1 to 100 can be
    ''' queried for 50 to 60.
    ''' </summary>
    Public Function RecuperaScaglioni(ByRef DBData As OdbcConnection, ByRef DBDatatran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer) As ArrayList
        Try
            Dim myrigatariffa As RigaTariffaVettore = RecuperaRigaTariffaVettore(DBData, DBDatatran, ChiaveRiga)
            Return RecuperaScaglioni(DBData, DBDatatran, myrigatariffa.ChiaveTariffa, ValiditaDa, ValiditaA, myrigatariffa.TipoDestinazione, myrigatariffa.CodDestinazione, myrigatariffa.TipoControllo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own company connection and delegates to the overload that takes the tariff key,
    ''' range, destination and control type directly, passing no transaction. The result is Nothing
    ''' on any error.
    ''' </summary>
    Public Function RecuperaScaglioni(ByVal ChiaveTariffa As Integer, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal TipoDest As TipoDestinazione, ByVal CodDest As String, ByVal TipoControllo As TipoControllo) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ris As ArrayList = RecuperaScaglioni(DBData, Nothing, ChiaveTariffa, ValiditaDa, ValiditaA, TipoDest, CodDest, TipoControllo)
            DBData.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

#End Region

End Class
