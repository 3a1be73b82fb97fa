' Manages lot header records in dt_lotti_head for quality control: it lists a product's active
' headers, creates a header with an internally numbered lot, edits a header together with its
' stock rows, and checks whether a header can be deleted. Most operations come as overload sets.
' The shortest overload opens a connection from Login.DBAziendaString, and for writes also a
' transaction. The middle one passes Nothing as the transaction, and the fullest does the work,
' building each command with or without the caller's transaction. Creation draws the internal lot
' number from a counter configured per lot type through FunzioniPegasoWeb and skips numbers
' already present. Failures are logged with Utility.LogRecord and reported as Nothing, -1 or False
' instead of being thrown.
Imports System.Data.Odbc

Partial Public Class FunzioniControlloQualita

    ''' <summary>
    ''' Convenience overload for callers without a transaction; any failure yields Nothing, so
    ''' callers must check for Nothing before iterating.
    ''' </summary>
    Public Function RecuperaTestateLottiDaCodiceProdotto(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String) As ArrayList
        Try
            Return RecuperaTestateLottiDaCodiceProdotto(DBdata, Nothing, CodiceProdotto)
        Catch ex As Exception
            ' The inner overload already logs its own failures and returns Nothing; this handler
            ' only catches exceptions raised by the call itself.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns one TestataLotto per matching row, in the order the database returns them; an empty
    ''' ArrayList means no header matches, while Nothing means the query failed.
    ''' </summary>
    Public Function RecuperaTestateLottiDaCodiceProdotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String) As ArrayList
        Try
            Dim ListRetu As New ArrayList
            ' Only rows visible to the current company are returned (DITTA null, empty or equal to
            ' Login.Azienda), and only those with an empty or null STATO.
            Dim SQLString As String = "SELECT * FROM dt_lotti_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            ' The product code is bound through the ? placeholder; ODBC binds parameters by
            ' position, so the name given to AddWithValue plays no part in matching.
            SQLString = SQLString & " AND CODICEPRODOTTO=?"

            Dim DBData_Comm As OdbcCommand = Nothing
            ' The command joins the caller's transaction when one is given, so rows that
            ' transaction has written but not yet committed are visible.
            If DBdataTran Is Nothing Then
                DBData_Comm = New OdbcCommand(SQLString, DBdata)
            Else
                DBData_Comm = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            ' Concatenating with an empty string turns a Nothing code into "", which matches only
            ' rows with an empty CODICEPRODOTTO.
            DBData_Comm.Parameters.AddWithValue("CODICEPRODOTTO", CodiceProdotto & "")
            Dim DbDataAdapter As New OdbcDataAdapter(DBData_Comm)
            Dim DbDataTable As New DataTable
            DbDataAdapter.Fill(DbDataTable)
            Dim ValoreRow As IEnumerator = DbDataTable.Rows.GetEnumerator
            Dim TestataLotto As TestataLotto = Nothing
            While ValoreRow.MoveNext
                ' RiempiStrutturaTestataLotto receives the enumerator itself, positioned on the
                ' current row, and builds the structure from it.
                ListRetu.Add(RiempiStrutturaTestataLotto(ValoreRow))
            End While

            Return ListRetu
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection for a single read without a transaction; Finally closes it on every
    ''' path, including after the early Return.
    ''' </summary>
    Public Function RecuperaContatoreTipoLotto(ByVal TipoLotto As TipoLotto) As String
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Return RecuperaContatoreTipoLotto(DBData, TipoLotto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaContatoreTipoLotto(ByRef DBdata As OdbcConnection, ByVal TipoLotto As TipoLotto) As String
        Try
            ' Passing Nothing makes the command run outside any transaction.
            Return RecuperaContatoreTipoLotto(DBdata, Nothing, TipoLotto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Looks up the counter configuration code stored for a lot type in an_lotti_tipo;
    ''' InserisciTestataLotto feeds the result to recuperaConfCodici when it generates an internal
    ''' lot number.
    ''' </summary>
    Public Function RecuperaContatoreTipoLotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal TipoLotto As TipoLotto) As String
        Try
            ' Integer.Parse receives the enum converted to text, which is its underlying number,
            ' so CODICE is compared with the numeric value of TipoLotto.
            Dim strSQLRequest As String = "SELECT CONTATORE FROM an_lotti_tipo WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND " _
                                            & " (STATO IS NULL OR STATO='') AND CODICE=" & Integer.Parse(TipoLotto)
            Dim Comm As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comm = New OdbcCommand(strSQLRequest, DBdata)
            Else
                Comm = New OdbcCommand(strSQLRequest, DBdata, DBdataTran)
            End If

            ' A missing row or a NULL becomes an empty string after concatenation and trimming;
            ' InserisciTestataLotto treats an empty code as an error.
            Dim Ret As String = ((Comm.ExecuteScalar & "")).ToString.Trim
            Return Ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Runs the whole insertion inside one transaction on a connection it owns. The transaction is
    ''' committed only when the inner overload returns a key above zero; otherwise it is rolled back
    ''' and -1 is returned.
    ''' </summary>
    Public Function InserisciTestataLotto(ByVal TipoLotto As TipoLotto, ByVal LottoEsterno As String, ByVal CodiceElemento As String, ByVal CodiceProdotto As String, ByVal MagazzinoOrigine As String, _
                                          ByVal DataLotto As Integer, ByVal DataScadenza As Integer, ByVal QuantitaOrigine As Decimal, _
                                          ByVal TipoRiferimentoOrigine As TipoRiferimentoOrigineLotto, Optional ByVal ChiaveRigaRiferimentoOrigine As Integer = 0, Optional ByVal ChiaveTestataRiferimentoOrigine As Integer = 0, Optional ByVal LottoInternoSuggerito As String = "") As Integer
        Dim DBData As New OdbcConnection
        Dim DBDTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDTran = DBData.BeginTransaction
            Dim Retu As Integer = InserisciTestataLotto(DBData, DBDTran, TipoLotto, LottoEsterno, CodiceElemento, CodiceProdotto, MagazzinoOrigine, _
                                                        DataLotto, DataScadenza, _
                                                        QuantitaOrigine, TipoRiferimentoOrigine, ChiaveRigaRiferimentoOrigine, ChiaveTestataRiferimentoOrigine, LottoInternoSuggerito)
            ' The inner overload reports failure as -1 and returns 0 when the new key can't be
            ' read back, so both cases raise here and trigger the rollback.
            If Retu <= 0 Then Throw New Exception("er_InserisciTestataLotto")
            DBDTran.Commit()
            DBData.Close()
            Return Retu
        Catch ex As Exception
            ' The rollback is skipped when the exception came before BeginTransaction, for example
            ' when Open failed.
            If (Not DBDTran Is Nothing) Then DBDTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Creates one lot header and returns its CHIAVE, or -1 on failure. It relies on the caller's
    ''' open transaction for both the counter updates and the insert, so nothing is committed here.
    ''' </summary>
    Public Function InserisciTestataLotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TipoLotto As TipoLotto, ByVal LottoEsterno As String, ByVal CodiceElemento As String, ByVal CodiceProdotto As String, ByVal MagazzinoOrigine As String, _
                                          ByVal DataLotto As Integer, ByVal DataScadenza As Integer, _
                                          ByVal QuantitaOrigine As Decimal, _
                                          ByVal TipoRiferimentoOrigine As TipoRiferimentoOrigineLotto, Optional ByVal ChiaveRigaRiferimentoOrigine As Integer = 0, Optional ByVal ChiaveTestataRiferimentoOrigine As Integer = 0, Optional ByVal LottoInternoSuggerito As String = "") As Integer
        Try
            Dim strSQLString As String = ""
            Dim DbCommand As OdbcCommand = Nothing

            'Recupera contatore lotto interno
            Dim LottoInterno As String = ""
            ' An empty LottoInternoSuggerito means the number is generated from the counter; any
            ' other value is used as it stands, without the uniqueness check.
            If LottoInternoSuggerito = "" Then
                Dim FunzioniPWeb As New FunzioniPegasoWeb(Login)
                Dim CodiceConfigurazioneNumDoc As String = RecuperaContatoreTipoLotto(DBdata, DBdataTran, TipoLotto)
                ' An empty configuration code aborts the insert, and the exception message carries
                ' the lot type.
                If (CodiceConfigurazioneNumDoc & "").Trim = "" Then Throw New Exception("er_RecuperaContatoreTipoLotto_" & TipoLotto)
                ' The counter configuration is read from the "LOTTI" family using the code stored
                ' for this lot type; Nothing means no usable configuration was found.
                Dim ListConfNumDoc As ArrayList = FunzioniPWeb.recuperaConfCodici(DBdata, DBdataTran, "LOTTI", CodiceConfigurazioneNumDoc, Nothing)
                If ListConfNumDoc Is Nothing Then Throw New Exception("er_recuperaConfCodici_" & CodiceConfigurazioneNumDoc)
                Dim LottoInternoControllato As Boolean = False
                ' Loops until a generated number is not already present in dt_lotti_head. Each
                ' taken number is still written back to the counter so that the next
                ' calcolaNumDoc_Contatore call can yield a different one. The loop ends only on a
                ' free number or an exception.
                While LottoInternoControllato = False
                    LottoInterno = FunzioniPWeb.calcolaNumDoc_Contatore(DBdata, DBdataTran, ListConfNumDoc, 0, True)
                    If (LottoInterno & "").Trim = "" Then Throw New Exception("er_calcolaNumDoc_Contatore_" & TipoLotto)
                    'Qui + controllo anche che il lotto interno non sia già presente sulla tabella dt_lotti_head
                    LottoInternoControllato = ControllaUnivocitaTestataLottoInterno(DBdata, DBdataTran, LottoInterno)
                    If LottoInternoControllato = False Then
                        If Not SettaContatoreLottoInterno(DBdata, DBdataTran, LottoInterno, -1, ListConfNumDoc) Then Throw New Exception("er_SettaContatoreLottoInterno_" & LottoInterno)
                    End If
                End While
                ' After the loop, the accepted number is also written to the counter so it is
                ' recorded as used.
                If Not SettaContatoreLottoInterno(DBdata, DBdataTran, LottoInterno, -1, ListConfNumDoc) Then Throw New Exception("er_SettaContatoreLottoInterno_" & LottoInterno)
            Else
                LottoInterno = LottoInternoSuggerito
            End If
            If LottoInterno.Trim = "" Then Throw New Exception("er_LottoInterno")
            Dim FunzioniProdotto As New FunzioniProdotti(Login)
            ' The product's quality-control parameters decide STATOUTILIZZO further down; a Chiave
            ' of zero or less means no parameters were found.
            Dim ParametriControlloQualitàProdotto As FunzioniProdotti.ParametriControlloQualita = FunzioniProdotto.RecuperaParametriControlloQualitaDaCodiceProdotto(DBdata, DBdataTran, CodiceProdotto)

            'TESTATA LOTTO
            strSQLString = "INSERT INTO dt_lotti_head (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            strSQLString = strSQLString & "CHIAVE,TIPOLOTTO,LOTTOINTERNO,LOTTOESTERNO,CODICEELEMENTO,CODICEPRODOTTO,MAGAZZINOORIGINE,DATALOTTO,DATASCADENZA,DATASCADENZARIQUALIFICATA,QUANTITAORIGINE,"
            strSQLString = strSQLString & "DESCRIZIONE,STATOANALISILOTTO,TIPORIFERIMENTOORIGINE,CHIAVERIGARIFERIMENTOORIGINE,CHIAVETESTATARIFERIMENTOORIGINE,STATOUTILIZZO)"
            ' USERINUSE receives Login.SessionID, and the key lookup after the insert depends on
            ' this to find the new row.
            strSQLString = strSQLString & " VALUES(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
            ' The new CHIAVE is computed inside the INSERT as the highest existing key plus one,
            ' or 1 when the table is empty.
            strSQLString = strSQLString & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_lotti_head AS NEWK),"
            ' Each lot type is stored as a one-letter code in TIPOLOTTO.
            Select Case TipoLotto
                Case TipoLotto.Acquisto
                    strSQLString = strSQLString & "'A',"
                Case TipoLotto.ContoLavoro
                    strSQLString = strSQLString & "'T',"
                Case TipoLotto.Produzione
                    strSQLString = strSQLString & "'P',"
                Case TipoLotto.NessunOrdine
                    strSQLString = strSQLString & "'N',"
                Case TipoLotto.Fittizio
                    strSQLString = strSQLString & "'X',"
                Case TipoLotto.RicevutoDaCliente
                    strSQLString = strSQLString & "'C',"
            End Select
            ' Text values pass through Utility.ValidateString before being wrapped in single
            ' quotes.
            strSQLString = strSQLString & "'" & Utility.ValidateString(LottoInterno & "", TelnoVan.TelnoVan.MatchType.SQLString) & "',"
            ' For a Fittizio lot the internal number is also stored as the external lot, and
            ' LottoEsterno is not used.
            If TipoLotto = FunzioniControlloQualita.TipoLotto.Fittizio Then
                strSQLString = strSQLString & "'" & Utility.ValidateString(LottoInterno & "", TelnoVan.TelnoVan.MatchType.SQLString) & "',"
            Else
                strSQLString = strSQLString & "'" & Utility.ValidateString(LottoEsterno & "", TelnoVan.TelnoVan.MatchType.SQLString) & "',"
            End If
            strSQLString = strSQLString & "'" & Utility.ValidateString(CodiceElemento & "", TelnoVan.TelnoVan.MatchType.SQLString) & "',"
            strSQLString = strSQLString & "'" & Utility.ValidateString(CodiceProdotto, TelnoVan.TelnoVan.MatchType.SQLString) & "',"
            strSQLString = strSQLString & "'" & Utility.ValidateString(MagazzinoOrigine, TelnoVan.TelnoVan.MatchType.SQLString) & "',"
            ' Dates are integers in yyyyMMdd form and are written unquoted.
            strSQLString = strSQLString & DataLotto & ","
            strSQLString = strSQLString & DataScadenza & ","
            strSQLString = strSQLString & DataScadenza & "," 'Anche la scadenza riqualificata all'inizio è uguale alla datascadenza
            ' Decimal.ToString follows the current culture, so the comma is replaced to produce a
            ' SQL numeric literal; for example, 12,5 becomes 12.5.
            strSQLString = strSQLString & QuantitaOrigine.ToString.Replace(",", ".") & ","
            Dim DescrizioneLotto As String = ""
            If TipoLotto = FunzioniControlloQualita.TipoLotto.Fittizio Then
                DescrizioneLotto = "lotto fittizio n. " & LottoInterno
            Else
                DescrizioneLotto = "lotto interno: " & LottoInterno & " Lotto esterno: " & LottoEsterno
            End If
            ' The lot and expiry dates are added to the description, converted from yyyyMMdd to
            ' dd/MM/yyyy, only when Utility.IsDate accepts them.
            If Utility.IsDate(DataLotto & "") Then DescrizioneLotto = DescrizioneLotto & " data: " & Date.ParseExact(DataLotto, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            If Utility.IsDate(DataScadenza & "") Then DescrizioneLotto = DescrizioneLotto & " scadenza: " & Date.ParseExact(DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            strSQLString = strSQLString & "'" & Utility.ValidateString(DescrizioneLotto & "", TelnoVan.TelnoVan.MatchType.SQLString) & "',"
            ' STATOANALISILOTTO always starts at '0' when a header is created.
            strSQLString = strSQLString & "'0',"
            ' The origin type becomes a two-letter code; Nessuno stores an empty string.
            Select Case TipoRiferimentoOrigine
                Case TipoRiferimentoOrigineLotto.DDTFornitore
                    strSQLString = strSQLString & "'DF',"
                Case TipoRiferimentoOrigineLotto.MovimentoMagazzino
                    strSQLString = strSQLString & "'MM',"
                Case TipoRiferimentoOrigineLotto.ProduzioneInterna
                    strSQLString = strSQLString & "'PI',"
                Case TipoRiferimentoOrigineLotto.Inventario
                    strSQLString = strSQLString & "'IN',"
                Case TipoRiferimentoOrigineLotto.OrdineTerzista
                    strSQLString = strSQLString & "'OT',"
                Case TipoRiferimentoOrigineLotto.OrdineAcquisto
                    strSQLString = strSQLString & "'OA',"
                Case TipoRiferimentoOrigineLotto.Nessuno
                    strSQLString = strSQLString & "'',"
            End Select
            ' Both origin keys default to 0 when the caller has no reference row or header.
            strSQLString = strSQLString & ChiaveRigaRiferimentoOrigine & ","
            strSQLString = strSQLString & ChiaveTestataRiferimentoOrigine & ","
            ' STATOUTILIZZO starts at 3 only for a non-Fittizio lot from internal production whose
            ' product has quality parameters with a Normale, Ridotto or Rinforzato storage
            ' inspection plan; every other lot starts at 0.
            If ParametriControlloQualitàProdotto.Chiave > 0 AndAlso TipoRiferimentoOrigine = FunzioniControlloQualita.TipoRiferimentoOrigineLotto.ProduzioneInterna AndAlso (ParametriControlloQualitàProdotto.ControlloQualita_StoccaggioProduzione = FunzioniControlloQualita.PianoIspezione.Normale _
                OrElse ParametriControlloQualitàProdotto.ControlloQualita_StoccaggioProduzione = FunzioniControlloQualita.PianoIspezione.Ridotto _
                OrElse ParametriControlloQualitàProdotto.ControlloQualita_StoccaggioProduzione = FunzioniControlloQualita.PianoIspezione.Rinforzato) _
                AndAlso Not TipoLotto = FunzioniControlloQualita.TipoLotto.Fittizio Then
                strSQLString = strSQLString & "3)"
            Else
                strSQLString = strSQLString & "0)"
            End If
            DbCommand = New OdbcCommand(strSQLString, DBdata, DBdataTran)
            Dim DbRownum As Integer = DbCommand.ExecuteNonQuery
            ' Exactly one row must be inserted; any other count sends control to the -1 return.
            If DbRownum <> 1 Then Throw New Exception("er_dt_lotti_testata")

            'Recupera la chiave della nuova testata appena inserita
            Dim ChiaveTestataLotto As Integer = 0
            ' Reads back the highest key among rows whose USERINUSE is this session. Because it
            ' runs in the same transaction as the insert, the new row is included.
            strSQLString = "SELECT MAX(CHIAVE) FROM dt_lotti_head WHERE USERINUSE='" & Login.SessionID & "'"
            DbCommand = New OdbcCommand(strSQLString, DBdata, DBdataTran)
            Dim ChiaveTestataLottoObj As String = DbCommand.ExecuteScalar & ""
            ' An empty result leaves the key at 0, which the outer overload turns into a rollback.
            If ChiaveTestataLottoObj <> "" Then
                ChiaveTestataLotto = Integer.Parse(ChiaveTestataLottoObj)
            End If

            Return ChiaveTestataLotto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Writes a lot number back into the lot counter through
    ''' FunzioniPegasoWeb.SettaContatoreNumeroDoc; a False from that call is logged and returned as
    ''' False.
    ''' </summary>
    Public Function SettaContatoreLottoInterno(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal LottoInterno As String, ByVal AnnoContatore As Integer, ByVal listConfNumDoc As ArrayList) As Boolean
        Try
            Dim FunzioniPWeb As New FunzioniPegasoWeb(Login)
            If Not FunzioniPWeb.SettaContatoreNumeroDoc(DBdata, DBdataTran, LottoInterno, AnnoContatore, listConfNumDoc) Then Throw New Exception("er_SettaContatoreNumeroDoc")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the inner overload in its own transaction, committing when it returns True and rolling
    ''' back when it returns False; the optional SessionID is passed through unchanged.
    ''' </summary>
    Public Function SbloccaContatoreLotto(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDTran = DBData.BeginTransaction
            Dim Ret As Boolean = SbloccaContatoreLotto(DBData, DBDTran, SbloccaInteroLogin, SessionID)
            If Ret Then
                DBDTran.Commit()
            Else
                DBDTran.Rollback()
            End If
            DBData.Close()
            Return Ret
        Catch ex As Exception
            ' As in the insert, there is no transaction to roll back when opening the connection
            ' failed.
            If (Not DBDTran Is Nothing) Then DBDTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Forwards the flag and SessionID to FunzioniPegasoWeb.SbloccaContatore with an empty last
    ''' argument, turning a False result into a logged False.
    ''' </summary>
    Public Function SbloccaContatoreLotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try

            Dim FunzPWeb As New FunzioniPegasoWeb(Login)
            Dim Bret As Boolean = FunzPWeb.SbloccaContatore(DBdata, DBdataTran, SbloccaInteroLogin, SessionID, "")
            If Not Bret Then Throw New Exception("er_SbloccaContatore")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Wraps the update of a header and its stock rows in one transaction, so a failure on any
    ''' stock row also undoes the header update.
    ''' </summary>
    Public Function ModificaTestataLotto(ByVal ChiaveTestaLotto As Integer, ByVal LottoEsterno As String, ByVal DataLotto As Integer, ByVal DataScadenza As Integer, ByVal DataScadenzaRiqualificata As Integer, ByVal StatoUtilizzo As StatoUtilizzo) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDTran = DBData.BeginTransaction
            Dim Retu As Boolean = ModificaTestataLotto(DBData, DBDTran, ChiaveTestaLotto, LottoEsterno, DataLotto, DataScadenza, DataScadenzaRiqualificata, StatoUtilizzo)
            If Not Retu Then Throw New Exception("er_ModificaTestataLotto")
            DBDTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If (Not DBDTran Is Nothing) Then DBDTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Updates the external lot, dates, rebuilt description and STATOUTILIZZO on the header, then
    ''' the external lot and description on each stock row of the lot. The internal lot number is
    ''' never changed.
    ''' </summary>
    Public Function ModificaTestataLotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTestaLotto As Integer, ByVal LottoEsterno As String, ByVal DataLotto As Integer, ByVal DataScadenza As Integer, ByVal DataScadenzaRiqualificata As Integer, ByVal StatoUtilizzo As StatoUtilizzo) As Boolean
        Try

            'Prende la testata del lotto
            Dim LottoTestata As TestataLotto = RecuperaTestataLotto(DBdata, DBdataTran, ChiaveTestaLotto)
            If Not LottoTestata.Chiave > 0 Then Throw New Exception("er_RecuperaTestataLotto")

            Dim strSQL As String = "UPDATE dt_lotti_head"
            strSQL = strSQL & " SET PWDATA=CURRENT_TIMESTAMP,"
            strSQL = strSQL & " PWUTENTE='" & Login.Utente & "',"
            strSQL = strSQL & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            strSQL = strSQL & " LOTTOESTERNO='" & Utility.ValidateString(LottoEsterno & "", TelnoVan.TelnoVan.MatchType.SQLString) & "',"
            strSQL = strSQL & " DATALOTTO=" & DataLotto & ","
            strSQL = strSQL & " DATASCADENZA=" & DataScadenza & ","
            ' The requalified expiry is set from its own argument here, whereas on creation it
            ' copies DataScadenza.
            strSQL = strSQL & " DATASCADENZARIQUALIFICATA=" & DataScadenzaRiqualificata & ","
            Dim DescrizioneLotto As String = ""
            ' The description is rebuilt from scratch with the internal/external wording, whatever
            ' the lot type.
            DescrizioneLotto = "lotto interno: " & LottoTestata.LottoInterno & " Lotto esterno: " & LottoEsterno
            If Utility.IsDate(DataLotto & "") Then DescrizioneLotto = DescrizioneLotto & " data: " & Date.ParseExact(DataLotto, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            If Utility.IsDate(DataScadenza & "") Then DescrizioneLotto = DescrizioneLotto & " scadenza: " & Date.ParseExact(DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")

            strSQL = strSQL & " DESCRIZIONE='" & Utility.ValidateString(DescrizioneLotto & "", TelnoVan.TelnoVan.MatchType.SQLString) & "',"
            ' The enum is concatenated as its underlying number.
            strSQL = strSQL & " STATOUTILIZZO=" & StatoUtilizzo
            strSQL = strSQL & " WHERE CHIAVE=" & ChiaveTestaLotto
            Dim DbCommand As New OdbcCommand(strSQL, DBdata, DBdataTran)
            Dim DbRownum As Integer = DbCommand.ExecuteNonQuery
            ' The key must match exactly one header row; zero rows raises an exception.
            If DbRownum <> 1 Then Throw New Exception("er_dt_lotti_testata")

            'Prende l'elenco delle giacenze del lotto
            Dim ListaGiacenzeLotto As ArrayList = RecuperaGiacenzeLottoDaChiaveTestataLotto(DBdata, DBdataTran, ChiaveTestaLotto)
            For Each GiacenzaLotto As GiacenzaLotto In ListaGiacenzeLotto

                strSQL = "UPDATE dt_lotti_giac"
                strSQL = strSQL & " SET PWDATA=CURRENT_TIMESTAMP,"
                strSQL = strSQL & " PWUTENTE='" & Login.Utente & "',"
                strSQL = strSQL & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
                strSQL = strSQL & " LOTTOESTERNO='" & Utility.ValidateString(LottoEsterno & "", TelnoVan.TelnoVan.MatchType.SQLString) & "',"
                ' Stock row descriptions also carry the warehouse, and the internal number is
                ' taken from the stock row itself.
                Dim Descrizione As String = "lotto interno: " & GiacenzaLotto.LottoInterno & " lotto esterno: " & LottoEsterno & " magaz: " & GiacenzaLotto.Magazzino
                strSQL = strSQL & " DESCRIZIONE='" & Utility.ValidateString(Descrizione & "", TelnoVan.TelnoVan.MatchType.SQLString) & "'"
                strSQL = strSQL & " WHERE CHIAVE=" & GiacenzaLotto.Chiave
                DbCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
                DbRownum = DbCommand.ExecuteNonQuery
                ' Each update must touch exactly one row; any other count aborts the loop and the
                ' method returns False, leaving the rollback to the caller.
                If DbRownum <> 1 Then Throw New Exception("er_dt_lotti_giacenze")
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens a connection without a transaction for the read-only checks and closes it in Finally.
    ''' </summary>
    Public Function ControllaPossibilitaEliminazioneTestataLotto(ByVal ChiaveTestataLotto As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Return ControllaPossibilitaEliminazioneTestataLotto(DBdata, Nothing, ChiaveTestataLotto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function ControllaPossibilitaEliminazioneTestataLotto(ByRef DBdata As OdbcConnection, ByVal ChiaveTestataLotto As Integer) As Boolean
        Try
            Return ControllaPossibilitaEliminazioneTestataLotto(DBdata, Nothing, ChiaveTestataLotto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when the header exists and no row in dt_maga_mov, dt_lotti_prel or
    ''' dt_lotti_co refers to its key. A missing header or a query error also gives False.
    ''' </summary>
    Public Function ControllaPossibilitaEliminazioneTestataLotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveTestataLotto As Integer) As Boolean
        Try
            'Prende la testata del lotto
            Dim LottoTestata As TestataLotto = RecuperaTestataLotto(DBdata, DBdataTran, ChiaveTestataLotto)
            If Not LottoTestata.Chiave > 0 Then Throw New Exception("er_RecuperaTestataLotto")

            'Controlla non siano stati fatti movimenti magazzino di scarico con lotto
            Dim strSQL As String = "SELECT COUNT(*) FROM dt_maga_mov WHERE CHIAVETESTATALOTTO=" & LottoTestata.Chiave
            Dim DbCommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCommand = New OdbcCommand(strSQL, DBdata)
            Else
                DbCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            ' COUNT(*) is converted implicitly to Integer, and any count above zero stops the
            ' checks at once.
            Dim Ret As Integer = DbCommand.ExecuteScalar
            If Ret > 0 Then Return False


            'Controlla non siano presenti prelievi lotto
            strSQL = "SELECT COUNT(*) FROM dt_lotti_prel WHERE CHIAVETESTATALOTTO=" & LottoTestata.Chiave
            If DBdataTran Is Nothing Then
                DbCommand = New OdbcCommand(strSQL, DBdata)
            Else
                DbCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            Ret = DbCommand.ExecuteScalar
            If Ret > 0 Then Return False

            'Controlla non siano presenti CO che lo utilizzano su componenti o cicli di produzione
            strSQL = "SELECT COUNT(*) FROM dt_lotti_co WHERE CHIAVETESTATALOTTO=" & LottoTestata.Chiave
            If DBdataTran Is Nothing Then
                DbCommand = New OdbcCommand(strSQL, DBdata)
            Else
                DbCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            Ret = DbCommand.ExecuteScalar
            If Ret > 0 Then Return False

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
End Class
