' Reads lot header rows from the dt_lotti_head table over ODBC, turns them into TestataLotto
' values, and converts lot types between the enum and their one-letter codes. Each lookup comes in
' up to three overloads. The first opens and closes its own connection from Login.DBAziendaString,
' the second takes an open connection, and the third also takes a transaction. The first two
' delegate to the third, which builds the SQL, fills a DataTable and passes each row's enumerator
' to RiempiStrutturaTestataLotto to map columns to fields. Errors are not rethrown: the catch
' blocks log through Utility.LogRecord with the login user and return Nothing or a fallback value.
Imports System.Data.Odbc

Partial Public Class FunzioniControlloQualita
    ''' <summary>
    ''' Login supplies the connection string, the company code (Azienda) used in the DITTA filter,
    ''' and the user name passed to every log call.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' Utility is built from the same login, so all logging in this class goes through it.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

#Region "Funzioni pubbliche"
    ''' <summary>
    ''' Uses the same letter codes that RiempiStrutturaTestataLotto reads from the TIPOLOTTO column,
    ''' so a code written here can be read back as the same enum value.
    ''' </summary>
    Public Function ConvertiTipoLotto_DaEnumeratore_ACodice(ByVal Enumeratore As TipoLotto) As String
        Try
            Dim Codice As String = ""
            Select Case Enumeratore
                Case TipoLotto.Produzione
                    Codice = "P"
                Case TipoLotto.Acquisto
                    Codice = "A"
                Case TipoLotto.ContoLavoro
                    Codice = "T"
                Case TipoLotto.NessunOrdine
                    Codice = "N"
                Case TipoLotto.Fittizio
                    Codice = "X"
                Case TipoLotto.RicevutoDaCliente
                    Codice = "C"
            End Select
            ' An enum value outside the six listed cases falls through and returns the empty
            ' string rather than failing.
            Return Codice
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Matching is exact and case-sensitive, so "p" or " P" is not recognised.
    ''' </summary>
    Public Function ConvertiTipoLotto_DaCodice_AEnumeratore(ByVal Codice As String) As TipoLotto
        Try
            Select Case Codice
                Case "P"
                    Return TipoLotto.Produzione
                Case "A"
                    Return TipoLotto.Acquisto
                Case "T"
                    Return TipoLotto.ContoLavoro
                Case "N"
                    Return TipoLotto.NessunOrdine
                Case "X"
                    Return TipoLotto.Fittizio
                Case "C"
                    Return TipoLotto.RicevutoDaCliente
                Case Else
                    ' The throw only serves to reach the catch below, which logs the unknown code
                    ' together with the message.
                    Throw New Exception("er_CodiceTipoLottoNonRiconosciuto " & Codice)
            End Select
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On an unknown code the result is Produzione, the same as for "P", so a caller cannot
            ' tell the two apart from the return value alone.
            Return TipoLotto.Produzione
        End Try
    End Function

#End Region

#Region "Testata Lotto"
    ''' <summary>
    ''' Expects an enumerator that MoveNext has already placed on a row; Current is read late-bound
    ''' by column name. A TIPOLOTTO code that matches no case leaves TipoLotto at its default value.
    ''' </summary>
    Private Function RiempiStrutturaTestataLotto(ByVal RigheDati As IEnumerator) As TestataLotto
        Try
            Dim Testata As TestataLotto = Nothing
            With Testata
                .Chiave = RigheDati.Current("CHIAVE")
                Select Case RigheDati.Current("TIPOLOTTO")
                    Case "P"
                        .TipoLotto = TipoLotto.Produzione
                    Case "A"
                        .TipoLotto = TipoLotto.Acquisto
                    Case "T"
                        .TipoLotto = TipoLotto.ContoLavoro
                    Case "N"
                        .TipoLotto = TipoLotto.NessunOrdine
                    Case "X"
                        .TipoLotto = TipoLotto.Fittizio
                    Case "C"
                        .TipoLotto = TipoLotto.RicevutoDaCliente
                End Select
                .LottoInterno = RigheDati.Current("LOTTOINTERNO")
                .LottoEsterno = RigheDati.Current("LOTTOESTERNO")
                .CodiceElemento = RigheDati.Current("CODICEELEMENTO")
                .CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
                .MagazzinoOrigine = RigheDati.Current("MAGAZZINOORIGINE")
                .DataLotto = RigheDati.Current("DATALOTTO")
                .DataScadenza = RigheDati.Current("DATASCADENZA")
                .DataScadenzaRiqualificata = RigheDati.Current("DATASCADENZARIQUALIFICATA")
                .QuantitaOrigine = RigheDati.Current("QUANTITAORIGINE")
                .Descrizione = RigheDati.Current("DESCRIZIONE")
                Select Case RigheDati.Current("STATOANALISILOTTO")
                    Case "0"
                        .StatoAnalisiLotto = StatoAnalisiLotto.NonIniziato
                End Select
                ' Concatenating with "" turns a DBNull column into an empty string, and Trim
                ' removes padding, so "DF  " still matches "DF".
                Select Case (RigheDati.Current("TIPORIFERIMENTOORIGINE") & "").trim
                    Case "DF"
                        .TipoRiferimentoOrigine = TipoRiferimentoOrigineLotto.DDTFornitore
                    Case "MM"
                        .TipoRiferimentoOrigine = TipoRiferimentoOrigineLotto.MovimentoMagazzino
                    Case "PI"
                        .TipoRiferimentoOrigine = TipoRiferimentoOrigineLotto.ProduzioneInterna
                    Case "IN"
                        .TipoRiferimentoOrigine = TipoRiferimentoOrigineLotto.Inventario
                    Case "OT"
                        .TipoRiferimentoOrigine = TipoRiferimentoOrigineLotto.OrdineTerzista
                    Case "OA"
                        .TipoRiferimentoOrigine = TipoRiferimentoOrigineLotto.OrdineAcquisto
                    ' Blank, NULL or unrecognised origin codes all map to Nessuno.
                    Case Else
                        .TipoRiferimentoOrigine = TipoRiferimentoOrigineLotto.Nessuno
                End Select
                .ChiaveRigaRiferimentoOrigine = RigheDati.Current("CHIAVERIGARIFERIMENTOORIGINE")
                .ChiaveTestataRiferimentoOrigine = RigheDati.Current("CHIAVETESTATARIFERIMENTOORIGINE")
                .StatoUtilizzo = RigheDati.Current("STATOUTILIZZO")
            End With
            Return Testata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload that owns its connection: it opens it, delegates to the connection
    ''' overload and always closes it.
    ''' </summary>
    Public Function RecuperaTestataLotto(ByVal ChiaveTestataLotto As String) As TestataLotto
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' CInt turns the key into an integer; a non-numeric key throws here, is logged, and
            ' the method returns Nothing.
            Return RecuperaTestataLotto(DBdata, CInt(ChiaveTestataLotto))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Runs even when Open or the query failed; the state check avoids closing a connection
            ' that never opened.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs the query without a transaction by passing Nothing to the transaction overload.
    ''' </summary>
    Public Function RecuperaTestataLotto(ByRef DBdata As OdbcConnection, ByVal ChiaveTestataLotto As Integer) As TestataLotto
        Try
            Return RecuperaTestataLotto(DBdata, Nothing, ChiaveTestataLotto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaTestataLotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTestataLotto As Integer) As TestataLotto
        Try
            ' The integer key is concatenated into the SQL text, so key 42 gives "SELECT * FROM
            ' dt_lotti_head WHERE CHIAVE=42".
            Dim SQLSelect As String = "SELECT * FROM dt_lotti_head WHERE CHIAVE=" & ChiaveTestataLotto

            Dim DBCommand As OdbcCommand = Nothing
            ' When a transaction is pending on the connection, an OdbcCommand must carry it, so
            ' the command is built with the transaction whenever one is supplied.
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(SQLSelect, DBdata)
            Else
                DBCommand = New OdbcCommand(SQLSelect, DBdata, DBdataTran)
            End If
            Dim Dima As New OdbcDataAdapter(DBCommand)
            Dim Ritorno As New DataTable
            Dim R As IEnumerator
            Dima.Fill(Ritorno)
            R = Ritorno.Rows.GetEnumerator
            ' With no matching row the caller gets a new, unfilled TestataLotto rather than
            ' Nothing; Nothing signals an error instead.
            Dim Res As New TestataLotto
            ' Each row overwrites Res, so if several rows match, the last row filled is the one
            ' returned.
            While R.MoveNext
                Res = RiempiStrutturaTestataLotto(R)
            End While
            Return Res
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and passes a Nothing transaction, so the query runs outside any
    ''' transaction.
    ''' </summary>
    Public Function RecuperaTestataLottoDaLottoEsterno(ByVal CodiceProdotto As String, ByVal TipoLotto As Global.PWKernel.FunzioniControlloQualita.TipoLotto, ByVal LottoEsterno As String, ByVal CodiceElemento As String) As TestataLotto
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing

            Return RecuperaTestataLottoDaLottoEsterno(DBdata, DBdataTran, CodiceProdotto, TipoLotto, LottoEsterno, CodiceElemento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' CodiceElemento defaults to "", which the query then compares literally against
    ''' CODICEELEMENTO for non-fictitious lots.
    ''' </summary>
    Public Function RecuperaTestataLottoDaLottoEsterno(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String, ByVal TipoLotto As Global.PWKernel.FunzioniControlloQualita.TipoLotto, ByVal LottoEsterno As String, Optional ByVal CodiceElemento As String = "") As TestataLotto
        Try
            Return RecuperaTestataLottoDaLottoEsterno(DBdata, Nothing, CodiceProdotto, TipoLotto, LottoEsterno, CodiceElemento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaTestataLottoDaLottoEsterno(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal TipoLotto As Global.PWKernel.FunzioniControlloQualita.TipoLotto, Optional ByVal LottoEsterno As String = "", Optional ByVal CodiceElemento As String = "") As TestataLotto
        Try
            Dim Parametri As New List(Of String)
            ' Rows with a NULL or empty DITTA match for every company, alongside the rows of the
            ' login company; only rows whose STATO is NULL or empty are considered.
            Dim SQLSelect As String = "SELECT * FROM dt_lotti_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            ' ODBC binds "?" placeholders by position, so values must be added to Parametri in the
            ' same order their placeholders are appended to SQLSelect.
            Parametri.Add(Login.Azienda & "")

            SQLSelect &= " AND CODICEPRODOTTO=?"
            Parametri.Add(CodiceProdotto & "")
            ' For a fictitious lot only the product and TIPOLOTTO='X' are checked; LottoEsterno
            ' and CodiceElemento are ignored. Other lot types exclude 'X' rows and match both
            ' values.
            If TipoLotto = FunzioniControlloQualita.TipoLotto.Fittizio Then
                SQLSelect &= " AND TIPOLOTTO='X'"
            Else
                SQLSelect &= " AND TIPOLOTTO<>'X'"
                SQLSelect &= " AND LOTTOESTERNO=?"
                ' Appending "" turns a Nothing argument into an empty string, so the bound
                ' parameter is never null.
                Parametri.Add(LottoEsterno & "")
                SQLSelect &= " AND CODICEELEMENTO=?"
                Parametri.Add(CodiceElemento & "")
            End If

            Dim DBCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(SQLSelect, DBdata)
            Else
                DBCommand = New OdbcCommand(SQLSelect, DBdata, DBdataTran)
            End If
            ' Each value is bound under the name "?"; ODBC ignores the name and uses the order of
            ' addition.
            For Each Valore As String In Parametri
                DBCommand.Parameters.AddWithValue("?", Valore)
            Next
            Dim Dima As New OdbcDataAdapter(DBCommand)
            Dim Ritorno As New DataTable
            Dim R As IEnumerator
            Dima.Fill(Ritorno)
            R = Ritorno.Rows.GetEnumerator
            ' As in the other single-header lookups, no match yields an unfilled TestataLotto and
            ' several matches yield the last row.
            Dim Res As New TestataLotto
            While R.MoveNext
                Res = RiempiStrutturaTestataLotto(R)
            End While
            Return Res
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection; CodiceProdotto is optional and narrows the match only when given.
    ''' </summary>
    Public Function RecuperaTestataLottoDaLottoInterno(ByVal LottoInterno As String, Optional ByVal CodiceProdotto As String = "") As TestataLotto
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing

            Return RecuperaTestataLottoDaLottoInterno(DBdata, DBdataTran, LottoInterno, CodiceProdotto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs the lot lookup without a transaction by passing Nothing to the transaction overload.
    ''' </summary>
    Public Function RecuperaTestataLottoDaLottoInterno(ByRef DBdata As OdbcConnection, ByVal LottoInterno As String, Optional ByVal CodiceProdotto As String = "") As TestataLotto
        Try
            Return RecuperaTestataLottoDaLottoInterno(DBdata, Nothing, LottoInterno, CodiceProdotto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaTestataLottoDaLottoInterno(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal LottoInterno As String, Optional ByVal CodiceProdotto As String = "") As TestataLotto
        Try
            Dim Parametri As New List(Of String)
            Dim SQLSelect As String = "SELECT * FROM dt_lotti_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            Parametri.Add(Login.Azienda & "")

            SQLSelect &= " AND LOTTOINTERNO=?"
            Parametri.Add(LottoInterno & "")
            ' A blank or whitespace-only product code adds no filter, so the lookup matches on
            ' LOTTOINTERNO alone and any product can match.
            If (CodiceProdotto & "").Trim <> "" Then
                SQLSelect &= " AND CODICEPRODOTTO = ?"
                Parametri.Add(CodiceProdotto & "")
            End If

            Dim DBCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(SQLSelect, DBdata)
            Else
                DBCommand = New OdbcCommand(SQLSelect, DBdata, DBdataTran)
            End If
            For Each Valore As String In Parametri
                DBCommand.Parameters.AddWithValue("?", Valore)
            Next
            Dim Dima As New OdbcDataAdapter(DBCommand)
            Dim Ritorno As New DataTable
            Dim R As IEnumerator
            Dima.Fill(Ritorno)
            R = Ritorno.Rows.GetEnumerator
            ' No match gives an unfilled TestataLotto; when several products share the internal
            ' lot, the last row read wins.
            Dim Res As New TestataLotto
            While R.MoveNext
                Res = RiempiStrutturaTestataLotto(R)
            End While
            Return Res
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every header created from the given origine record, using a connection it opens
    ''' itself.
    ''' </summary>
    Public Function RecuperaTestateLottiDaOrigine(ByVal TipoRiferimentoOrigine As TipoRiferimentoOrigineLotto, ByVal ChiaveRigaRiferimentoOrigine As Integer, ByVal ChiaveTestataRiferimentoOrigine As Integer) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DBdataTran As OdbcTransaction = Nothing
            Dim Ritorno As ArrayList = RecuperaTestateLottiDaOrigine(DBdata, DBdataTran, TipoRiferimentoOrigine, ChiaveRigaRiferimentoOrigine, ChiaveTestataRiferimentoOrigine)
            ' Closes the connection before returning; the Finally block still covers the error
            ' path.
            DBdata.Close()
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Passes Nothing as the transaction, so the query runs on the caller's connection without one.
    ''' </summary>
    Public Function RecuperaTestateLottiDaOrigine(ByRef DBdata As OdbcConnection, ByVal TipoRiferimentoOrigine As TipoRiferimentoOrigineLotto, ByVal ChiaveRigaRiferimentoOrigine As Integer, ByVal ChiaveTestataRiferimentoOrigine As Integer) As ArrayList
        Try
            Dim Ritorno As ArrayList = RecuperaTestateLottiDaOrigine(DBdata, Nothing, TipoRiferimentoOrigine, ChiaveRigaRiferimentoOrigine, ChiaveTestataRiferimentoOrigine)
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaTestateLottiDaOrigine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TipoRiferimentoOrigine As TipoRiferimentoOrigineLotto, ByVal ChiaveRigaRiferimentoOrigine As Integer, ByVal ChiaveTestataRiferimentoOrigine As Integer) As ArrayList
        Try
            Dim Ritorno As New ArrayList
            ' Only DITTA is bound as a parameter; the origin type and both keys are written into
            ' the SQL text below.
            Dim SQLSelect As String = "SELECT * FROM dt_lotti_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"

            Select Case TipoRiferimentoOrigine
                Case TipoRiferimentoOrigineLotto.DDTFornitore
                    SQLSelect &= " AND TIPORIFERIMENTOORIGINE='DF'"
                Case TipoRiferimentoOrigineLotto.MovimentoMagazzino
                    SQLSelect &= " AND TIPORIFERIMENTOORIGINE='MM'"
                Case TipoRiferimentoOrigineLotto.ProduzioneInterna
                    SQLSelect &= " AND TIPORIFERIMENTOORIGINE='PI'"
                Case TipoRiferimentoOrigineLotto.Inventario
                    SQLSelect &= " AND TIPORIFERIMENTOORIGINE='IN'"
                Case TipoRiferimentoOrigineLotto.OrdineTerzista
                    SQLSelect &= " AND TIPORIFERIMENTOORIGINE='OT'"
                Case TipoRiferimentoOrigineLotto.OrdineAcquisto
                    SQLSelect &= " AND TIPORIFERIMENTOORIGINE='OA'"
                ' Nessuno matches only an empty TIPORIFERIMENTOORIGINE, not NULL, unlike
                ' RiempiStrutturaTestataLotto, which maps both to Nessuno.
                Case TipoRiferimentoOrigineLotto.Nessuno
                    SQLSelect &= " AND TIPORIFERIMENTOORIGINE=''"
            End Select
            ' Both keys are integers appended to the text; DDTFornitore with row 15 and header 3
            ' gives "... TIPORIFERIMENTOORIGINE='DF' AND CHIAVERIGARIFERIMENTOORIGINE=15 AND
            ' CHIAVETESTATARIFERIMENTOORIGINE=3".
            SQLSelect &= " AND CHIAVERIGARIFERIMENTOORIGINE=" & ChiaveRigaRiferimentoOrigine
            SQLSelect &= " AND CHIAVETESTATARIFERIMENTOORIGINE=" & ChiaveTestataRiferimentoOrigine

            Dim DBCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(SQLSelect, DBdata)
            Else
                DBCommand = New OdbcCommand(SQLSelect, DBdata, DBdataTran)
            End If
            ' The single parameter fills the one "?" in the DITTA condition.
            DBCommand.Parameters.AddWithValue("?", Login.Azienda & "")
            Dim Dima As New OdbcDataAdapter(DBCommand)
            Dim RitornoSQL As New DataTable
            Dim R As IEnumerator
            Dima.Fill(RitornoSQL)
            R = RitornoSQL.Rows.GetEnumerator
            Dim Res As New TestataLotto
            While R.MoveNext
                ' Adds one entry per row in query order. A row whose mapping fails adds Nothing,
                ' because RiempiStrutturaTestataLotto returns Nothing after logging.
                Ritorno.Add(RiempiStrutturaTestataLotto(R))
            End While
            ' No matching rows give an empty ArrayList; Nothing is returned only when an exception
            ' was caught.
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and runs the product lookup with a Nothing transaction. It closes
    ''' the connection explicitly on success, and the Finally block closes it after an error.
    ''' </summary>
    Public Function RecuperaTestateLottiDaCodiceProdotto(ByVal CodiceProdotto As String) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DBdataTran As OdbcTransaction = Nothing
            Dim Ritorno As ArrayList = RecuperaTestateLottiDaCodiceProdotto(DBdata, DBdataTran, CodiceProdotto)
            DBdata.Close()
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

#End Region

End Class
