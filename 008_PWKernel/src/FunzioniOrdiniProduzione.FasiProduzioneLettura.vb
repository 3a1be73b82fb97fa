' Deletes and checks rows of the dt_impianti_blks lock table, and loads production phases from
' dt_ordprz_fasi into FasediProduzione objects. Most operations come as a chain of overloads. The
' one without a connection opens its own from Login.DBAziendaString and closes it in Finally. The
' connection-only one passes a Nothing transaction, and the connection-plus-transaction one runs
' the SQL, attaching the transaction to the command only when one is given. Rows read from
' dt_ordprz_fasi become objects through RiempiStrutturaFasediProduzione. Errors are logged with
' Utility.LogRecord against Login.Utente and turned into False or Nothing rather than rethrown, so
' callers must check the return value.
Imports System.IO
Imports Ionic.Zip
Imports TelnoVan.TelnoVan
Imports System.Collections.Generic
Imports System.Web.HttpUtility

Partial Public Class FunzioniOrdiniProduzione

    ''' <summary>
    '''     Sblocca, in una sola transazione, la tabella dei blocchi degli impianti 
    ''' </summary>
    ''' <param name="SbloccaInteroLogin">Se true, sblocco tutti i lock che contengono il login corrente </param>
    Public Function SbloccaRecordImpiantoProduzione(ByVal SbloccaInteroLogin As Boolean,
                       Optional ByVal SessionID As String = "SessionID") As Boolean
        ' The connection is created outside Try so that Finally can test its State and close it on
        ' every exit path.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            'Apro la connessione
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' The transaction wraps the whole delete, and the inner overload runs its command
            ' inside it, so nothing is removed for good until Commit.
            DBdataTran = DBdata.BeginTransaction
            Dim b As Boolean = SbloccaRecordImpiantoProduzione(DBdata, DBdataTran, SbloccaInteroLogin, SessionID)
            ' The inner overload reports failure by returning False instead of throwing. Raising
            ' an exception here sends that case to the Catch, which rolls back and logs.
            If Not (b) Then
                Throw New Exception("er_SbloccaRecordImpiantoProduzione")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return b

        Catch ex As Exception
            ' DBdataTran stays Nothing if Open or BeginTransaction failed, so a rollback is only
            ' tried once a transaction exists.
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' On the success path the connection is already closed; this covers the exits through
            ' the Catch.
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    '''     Sblocca un lock del dt_impianti_blks
    ''' </summary>
    ''' <param name="SbloccaInteroLogin">Se true, sblocca tutti i lock che contengono il login - ignora il parametro SessionID </param>
    Public Function SbloccaRecordImpiantoProduzione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal SbloccaInteroLogin As Boolean,
                       Optional ByVal SessionID As String = "SessionID") As Boolean

        Try
            ' The WHERE clause is completed by exactly one of the branches below, and each one
            ' adds a single positional ? placeholder.
            Dim strSQL As String = "DELETE FROM dt_impianti_blks WHERE"
            Dim strUtente As String
            ' Whole-login mode does a prefix match and ignores SessionID: with IDLogin "AB" the
            ' parameter becomes "AB%", deleting every lock whose USERINUSE starts with AB, for any
            ' session.
            If SbloccaInteroLogin Then
                strSQL = strSQL & " USERINUSE LIKE ?"
                strUtente = Login.IDLogin & "%"
            Else
                ' The literal default "SessionID" means no session was passed, so the current
                ' Login.SessionID is used; any other value deletes only the locks held by exactly
                ' that string.
                If SessionID = "SessionID" Then
                    strSQL = strSQL & " USERINUSE=?"
                    ' Concatenating with "" turns a Nothing session id into an empty string, so
                    ' the parameter value is never Nothing.
                    strUtente = Login.SessionID & ""
                Else
                    strSQL = strSQL & " USERINUSE=?"
                    strUtente = SessionID & ""
                End If
            End If

            Dim cmd As Odbc.OdbcCommand = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            ' ODBC binds parameters by position, not by name, so this one value fills the single ?
            ' whichever branch built the SQL.
            cmd.Parameters.AddWithValue("USERINUSE", strUtente)
            Dim lngNumeroRigheModificate As Integer = cmd.ExecuteNonQuery()

            ' Deleting zero rows still counts as success; only an exception gives False.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    '''     Richiede al database il lock su un impianto in ProduzionePerOrdineProduzione
    '''     Se la funzione fallisce, normalmente Lock=True e LockedBy contiene la stringa
    '''     col nome utente e orario del lock
    ''' </summary>
    ''' <param name="Impianto">Impianto da lockare</param>
    Public Function RecuperaLockImpiantoProduzione(ByVal Impianto As String) As TelnoVan.TelnoVan.RecordLock
        ' The connection is opened here and closed in Finally if an error left it open.
        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim LockRecord As TelnoVan.TelnoVan.RecordLock
            Dim DBdataTran As Odbc.OdbcTransaction = Nothing
            ' The transaction passed is always Nothing here, so the lock check runs on the bare
            ' connection with no transaction.
            LockRecord = RecuperaLockImpiantoProduzione(DBdata, DBdataTran, Impianto)
            DBdata.Close()
            Return LockRecord

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing ' In caso di errore rispondo lock ottenuto in modo da permettere all'utente d'andare comunque avanti
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Connection-only entry point; it supplies a Nothing transaction to the full overload and logs
    ''' any error.
    ''' </summary>
    Public Function RecuperaLockImpiantoProduzione(ByRef DBdata As Odbc.OdbcConnection,
                                        ByVal Impianto As String) As TelnoVan.TelnoVan.RecordLock
        Try
            Dim DBdataTran As Odbc.OdbcTransaction = Nothing
            Return (RecuperaLockImpiantoProduzione(DBdata, DBdataTran, Impianto))

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing ' In caso di errore rispondo lock ottenuto in modo da permettere all'utente d'andare comunque avanti
        End Try
    End Function

    Public Function RecuperaLockImpiantoProduzione(ByRef DBdata As Odbc.OdbcConnection,
                                       ByRef DBdataTran As Odbc.OdbcTransaction,
                                       ByVal Impianto As String) As TelnoVan.TelnoVan.RecordLock
        Try
            Dim ColWhere As New System.Collections.Specialized.StringCollection

            'Verifica se il record è bloccato
            ColWhere.Add("IMPIANTO='" & Utility.ValidateString(Impianto, MatchType.SQL) & "'")

            ' The collected condition and the lock-table name go to Utility.IsDBRecordLock, and
            ' its RecordLock result is returned unchanged.
            Dim LockRecord As TelnoVan.TelnoVan.RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, ColWhere, "dt_impianti_blks", True)

            Return LockRecord
        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing ' In caso di errore rispondo lock ottenuto in modo da permettere all'utente d'andare comunque avanti
        End Try
    End Function

    ''' <summary>
    ''' Copies the row the enumerator currently points at, so the caller must already have called
    ''' MoveNext and got True; the enumerator is not advanced here. Any failed column read or
    ''' conversion makes the result Nothing rather than a partly filled object.
    ''' </summary>
    Private Function RiempiStrutturaFasediProduzione(ByVal RigheDati As IEnumerator(Of DataRow)) As FasediProduzione
        Try
            Dim RecordFaseProduzione As New FasediProduzione
            With RigheDati.Current
                RecordFaseProduzione.Chiave = .Item("CHIAVE")
                RecordFaseProduzione.ChiaveOrdine = .Item("CHIAVEORDINE")
                RecordFaseProduzione.CodiceFase = .Item("CODICEFASE")
                RecordFaseProduzione.CodiceProdotto = .Item("CODICEPRODOTTO")
                RecordFaseProduzione.UnitaMisura = .Item("UM")
                RecordFaseProduzione.Quantita = .Item("QUANTITA")
                RecordFaseProduzione.QuantitaProgrammata = .Item("QUANTITAPROGRAMMATA")
                RecordFaseProduzione.QuantitaProdotta = .Item("QUANTITAPRODOTTA")
                RecordFaseProduzione.QuantitaControllata = .Item("QUANTITACONTROLLATA")
                RecordFaseProduzione.QuantitaScarti = .Item("QUANTITASCARTI")
                RecordFaseProduzione.QuantitaRecuperata = .Item("QUANTITARECUPERATA")
                RecordFaseProduzione.QuantitaNonRecuperata = .Item("QUANTITANONRECUPERATA")
                RecordFaseProduzione.QuantitaVersata = .Item("QUANTITAVERSATA")
                RecordFaseProduzione.Sequenza = .Item("SEQUENZA")

                ' Dati della distinta base
                RecordFaseProduzione.CodiceCommessa = .Item("CODICECOMMESSA")
                RecordFaseProduzione.ChiaveComponente = .Item("CHIAVECOMPONENTE")
                RecordFaseProduzione.VoceDiCosto = .Item("VOCEDICOSTO")
                RecordFaseProduzione.CentroDiLavoroPrevisto = .Item("CENTRODILAVOROPREVISTO")
                RecordFaseProduzione.DescrizioneOperazione = .Item("DESCRIZIONEOPERAZIONE")
                RecordFaseProduzione.Attrezzatura = .Item("ATTREZZATURA")
                RecordFaseProduzione.Istruzioni = .Item("ISTRUZIONI")
                RecordFaseProduzione.NumeroOperai = .Item("NUMEROOPERAI")
                RecordFaseProduzione.NumeroMacchine = .Item("NUMEROMACCHINE")

                RecordFaseProduzione.Avanzamento = .Item("AVANZAMENTO")
                ' Defaults to False. A NULL or blank column stays False because & "" turns DBNull
                ' into an empty string. Any other text goes to Boolean.Parse, which accepts only
                ' True or False in any letter case: "true" gives True, while "1" throws and the
                ' method returns Nothing.
                RecordFaseProduzione.OperazioneEsterna = False
                If (.Item("OPERAZIONEESTERNA") & "").trim <> "" Then
                    RecordFaseProduzione.OperazioneEsterna = Boolean.Parse(.Item("OPERAZIONEESTERNA"))
                End If
                RecordFaseProduzione.TotaleOre = .Item("TOTALEORE")
                RecordFaseProduzione.TotOrePausaOr = .Item("TOTOREPAUSAOR")
                RecordFaseProduzione.TotOrePausaSt = .Item("TOTOREPAUSAST")

                ' Dati assenti dalla distinta base
                RecordFaseProduzione.LineaProduzione = .Item("LINEAPRODUZIONE")
                RecordFaseProduzione.Reparto = .Item("REPARTO")
                RecordFaseProduzione.DataInizioPrevista = .Item("DATAINIZIOPREVISTA")
                RecordFaseProduzione.DataFinePrevista = .Item("DATAFINEPREVISTA")
                ' Dati GESTIONE PRODUZIONE
                Select Case (.Item("STATOFASE") & "").ToString.Trim.ToUpper
                    ' The status code is trimmed and upper-cased first, so " r " maps to
                    ' Rilasciato. Unknown or empty codes fall to Case Else and become Confermato,
                    ' the same result as "C".
                    Case "C"
                        RecordFaseProduzione.StatoFase = StatoOrdineProduzione.Confermato
                    Case "R"
                        RecordFaseProduzione.StatoFase = StatoOrdineProduzione.Rilasciato
                    Case "I"
                        RecordFaseProduzione.StatoFase = StatoOrdineProduzione.Incorso
                    Case "P"
                        RecordFaseProduzione.StatoFase = StatoOrdineProduzione.Pausa
                    Case "V"
                        RecordFaseProduzione.StatoFase = StatoOrdineProduzione.InProduzione
                    Case "W"
                        RecordFaseProduzione.StatoFase = StatoOrdineProduzione.InFasePrincipale
                    Case "F"
                        RecordFaseProduzione.StatoFase = StatoOrdineProduzione.FinitoConfermato
                    Case Else
                        RecordFaseProduzione.StatoFase = StatoOrdineProduzione.Confermato
                End Select
                RecordFaseProduzione.MagazzinoPrelievo = .Item("MAGAZZINOPRELIEVO")
                RecordFaseProduzione.MagazzinoVersamento = .Item("MAGAZZINOVERSAMENTO")
                ' Same rule as OperazioneEsterna: blank or NULL gives False, otherwise
                ' Boolean.Parse must succeed or the whole record comes back as Nothing.
                RecordFaseProduzione.SoggettaRilevazione = False
                If (.Item("SOGGETTARILEVAZIONE") & "").trim <> "" Then
                    RecordFaseProduzione.SoggettaRilevazione = Boolean.Parse(.Item("SOGGETTARILEVAZIONE"))
                End If
                ' Dati GESTIONE COMMESSE
                RecordFaseProduzione.TempoAttrezzaggioPrev = .Item("TEMPOATTREZZAGGIOPREV")
                RecordFaseProduzione.TempoMacchinaPrev = .Item("TEMPOMACCHINAPREV")
                RecordFaseProduzione.TempoManodoperaPrev = .Item("TEMPOMANODOPERAPREV")
                RecordFaseProduzione.TempoSovrapposizionePrev = .Item("TEMPOSOVRAPPOSIZIONEPREV")
                RecordFaseProduzione.DataInizioProgr = .Item("DATAINIZIOPROGR")
                RecordFaseProduzione.DataFineProgr = .Item("DATAFINEPROGR")
            End With
            Return RecordFaseProduzione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Opens its own connection and delegates to the connection-only overload, which in turn passes
    ''' a Nothing transaction.
    ''' </summary>
    Public Function RecuperaFasediProduzione(ByVal Chiave As Integer) As FasediProduzione
        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Ris As FasediProduzione = RecuperaFasediProduzione(DBdata, Chiave)
            DBdata.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return (Nothing)
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Connection-only entry point; it passes Nothing as the transaction so the command is built on
    ''' the bare connection.
    ''' </summary>
    Public Function RecuperaFasediProduzione(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As FasediProduzione
        Try
            Return RecuperaFasediProduzione(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return (Nothing)
        End Try
    End Function

    Public Function RecuperaFasediProduzione(ByRef DBdata As Odbc.OdbcConnection,
                                             ByRef DBdataTran As Odbc.OdbcTransaction,
                                             ByVal Chiave As Integer) As FasediProduzione
        Dim RigheDati As IEnumerator(Of DataRow)
        ' Starts as an empty FasediProduzione, so a key with no matching row returns this empty
        ' object, not Nothing.
        Dim RecordFaseProduzione As New FasediProduzione
        Try
            Dim strSQL As String

            ' The key is matched only for the current company Login.Azienda. The order-and-phase
            ' lookup below also accepts rows whose DITTA is NULL or empty.
            strSQL = "SELECT * FROM dt_ordprz_fasi WHERE DITTA='" & Login.Azienda & "' AND CHIAVE=" & Chiave
            Dim DbCmd As Odbc.OdbcCommand = Nothing
            If Not (DBdataTran Is Nothing) Then DbCmd = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran) Else DbCmd = New Odbc.OdbcCommand(strSQL, DBdata)
            Dim DbDataAdapter As New Odbc.OdbcDataAdapter(DbCmd)
            Dim dt As New DataTable
            DbDataAdapter.Fill(dt)
            RigheDati = dt.Rows.GetEnumerator
            ' Each row overwrites the previous result, so if several rows matched, the last one
            ' read wins; a row that fails to map leaves Nothing as the result.
            While RigheDati.MoveNext
                RecordFaseProduzione = RiempiStrutturaFasediProduzione(RigheDati)
            End While
            Return RecordFaseProduzione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try
    End Function
    ''' <summary>
    '''     Carica le fasi di produzione richieste
    ''' </summary>
    Public Function RecuperaFasediProduzioneDaOrdineECodiceFase(ByVal ChiaveOrdine As Integer, ByVal CodiceFase As String) As FasediProduzione
        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Ris As FasediProduzione
            Dim DBdataTran As Odbc.OdbcTransaction = Nothing
            Ris = RecuperaFasediProduzioneDaOrdineECodiceFase(DBdata, DBdataTran, ChiaveOrdine, CodiceFase)
            DBdata.Close()
            Return Ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    '''     Carica le fasi di produzione richieste
    ''' </summary>
    Public Function RecuperaFasediProduzioneDaOrdineECodiceFase(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveOrdine As Integer, ByVal CodiceFase As String) As FasediProduzione
        ' Connection-only entry point; it passes Nothing as the transaction and returns the full
        ' overload's result.
        Try
            Return RecuperaFasediProduzioneDaOrdineECodiceFase(DBdata, Nothing, ChiaveOrdine, CodiceFase)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    '''     Carica le fasi di produzione richieste
    ''' </summary>
    Public Function RecuperaFasediProduzioneDaOrdineECodiceFase(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal CodiceFase As String) As FasediProduzione
        Dim RigheDati As IEnumerator(Of DataRow)
        ' Created before the query, so an order and phase with no matching row returns an empty
        ' object rather than Nothing.
        Dim RecordFaseProduzione As New FasediProduzione

        Try
            Dim strSQL As String

            ' Rows with a NULL or empty DITTA are accepted alongside the current company's, so
            ' records without a company still match.
            strSQL = "SELECT * FROM dt_ordprz_fasi WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            strSQL = strSQL & " AND CHIAVEORDINE=" & ChiaveOrdine
            ' CodiceFase goes through Utility.ValidateString with MatchType.SQL before being
            ' placed between quotes.
            strSQL = strSQL & " AND CODICEFASE='" & Utility.ValidateString(CodiceFase, MatchType.SQL) & "'"
            Dim DbCmd As Odbc.OdbcCommand = Nothing
            If Not (DBdataTran Is Nothing) Then DbCmd = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran) Else DbCmd = New Odbc.OdbcCommand(strSQL, DBdata)
            Dim DbDataAdapter As New Odbc.OdbcDataAdapter(DbCmd)
            Dim dt As New DataTable
            DbDataAdapter.Fill(dt)
            RigheDati = dt.Rows.GetEnumerator
            ' As in the key lookup, the last matching row wins, and a mapping failure leaves
            ' Nothing as the result.
            While RigheDati.MoveNext
                RecordFaseProduzione = RiempiStrutturaFasediProduzione(RigheDati)
            End While

            Return RecordFaseProduzione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and passes an explicit Nothing transaction to the full overload.
    ''' </summary>
    Public Function RecuperaFasidiProduzioneDaChiaveOrdine(ByVal ChiaveOrdine As Integer) As List(Of FasediProduzione)
        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Ris As List(Of FasediProduzione)
            Dim DBdataTran As Odbc.OdbcTransaction = Nothing
            Ris = RecuperaFasidiProduzioneDaChiaveOrdine(DBdata, DBdataTran, ChiaveOrdine)
            DBdata.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Connection-only entry point; it forwards Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaFasidiProduzioneDaChiaveOrdine(ByRef DBdata As Odbc.OdbcConnection,
                                                           ByVal ChiaveOrdine As Integer) As List(Of FasediProduzione)
        Try
            Return RecuperaFasidiProduzioneDaChiaveOrdine(DBdata, Nothing, ChiaveOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaFasidiProduzioneDaChiaveOrdine(ByRef DBdata As Odbc.OdbcConnection,
                                                           ByRef DBdataTran As Odbc.OdbcTransaction,
                                                           ByVal ChiaveOrdine As Integer) As List(Of FasediProduzione)
        Dim RigheDati As IEnumerator(Of DataRow)
        ' The list is created before the query, so an order with no phases yields an empty list,
        ' while any error yields Nothing.
        Dim ListaRecordFaseProduzione As New List(Of FasediProduzione)
        Try
            Dim strSQL As String

            ' Only rows of the current company are read here, with no allowance for an empty
            ' DITTA. Rows with an empty CODICEFASE are left out, and ORDER BY SEQUENZA returns the
            ' phases in sequence order.
            strSQL = "SELECT * FROM dt_ordprz_fasi WHERE DITTA='" & Login.Azienda & "'"
            strSQL = strSQL & " AND CHIAVEORDINE=" & ChiaveOrdine
            strSQL = strSQL & " AND CODICEFASE<>''"
            strSQL = strSQL & " ORDER BY SEQUENZA"
            ' Utility.GetIEnumerator signals failure with Nothing. That case becomes an exception
            ' carrying the SQL, so the query text is logged and the method returns Nothing.
            RigheDati = Utility.GetIEnumerator(DBdata, DBdataTran, strSQL, Nothing)
            If (RigheDati Is Nothing) Then Throw New Exception("er_GetIEnumerator " & strSQL)
            While RigheDati.MoveNext
                ' A row that RiempiStrutturaFasediProduzione cannot map is added as Nothing, so
                ' callers can meet Nothing items inside the list.
                ListaRecordFaseProduzione.Add(RiempiStrutturaFasediProduzione(RigheDati))
            End While
            Return ListaRecordFaseProduzione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' ArrayList variant: it opens its own connection and delegates with a Nothing transaction,
    ''' closing the connection in Finally if an error left it open.
    ''' </summary>
    Public Function RecuperaFasidiProduzioneDaOrdineECodiceFase(ByVal ChiaveOrdine As Integer,
                                                                ByVal CodiceFase As String) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Ris As ArrayList
            Dim DBdataTran As Odbc.OdbcTransaction = Nothing
            Ris = RecuperaFasidiProduzioneDaOrdineECodiceFase(DBdata, DBdataTran, ChiaveOrdine, CodiceFase)
            DBdata.Close()
            Return Ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    '''     Carica le fasi di produzione richieste
    ''' </summary>
    Public Function RecuperaFasidiProduzioneDaOrdineECodiceFase(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveOrdine As Integer, ByVal CodiceFase As String) As ArrayList
        ' Same pattern as the other connection-only overloads: it supplies a Nothing transaction
        ' explicitly and returns whatever the transaction overload produces, or Nothing after
        ' logging an error.
        Try
            Dim DBdataTran As Odbc.OdbcTransaction = Nothing
            Return RecuperaFasidiProduzioneDaOrdineECodiceFase(DBdata, DBdataTran, ChiaveOrdine, CodiceFase)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
End Class
