' Reads and writes payment rows in dt_scad_pag and payment header rows in dt_scad_pagh, always
' scoped to the company in Login.Azienda. Most operations come in pairs. A public wrapper opens
' its own connection from Login.DBAziendaString and, when it writes, begins a transaction, calls
' the overload that takes a connection and transaction, then commits or rolls back. The inner
' overload builds the SQL and either joins the caller's transaction or runs without one when
' passed Nothing. Errors are logged through Utility.LogRecord and turned into return values (-1,
' 0, False or Nothing) instead of being rethrown, so every caller must check the result.
Option Strict Off
Option Explicit On

Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports Siberix.ReportWriter
Imports TelnoVan

Partial Public Class FunzioniScadenziari

#Region "Gestione tabella dt_scad_pag (Pagamenti)"

    ''' <summary>
    ''' Stand-alone insert that returns the new payment key or -1. The inner overload swallows its
    ''' own errors, so its result is the only signal of whether to commit.
    ''' </summary>
    Public Function InserisciPagamento(ChiaveScadenza As Integer, ValorePagato As Decimal, DataPagamento As Integer, LegameScadenza As String, ChiavePagamento As Integer) As Integer
        Dim DBDataAzienda As OdbcConnection = New OdbcConnection

        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBDataAzienda.ConnectionString = Login.DBAziendaString
            DBDataAzienda.Open()
            ' The key lookup and the insert both run inside this transaction, so a later failure
            ' undoes the insert.
            DBDataTran = DBDataAzienda.BeginTransaction

            Dim Chiave As Integer = InserisciPagamento(DBDataAzienda, DBDataTran, ChiaveScadenza, ValorePagato, DataPagamento, LegameScadenza, ChiavePagamento)
            ' The inner call has already logged its error and returned -1; throwing here sends
            ' control to the Catch so the transaction is rolled back rather than committed.
            If Chiave <= 0 Then Throw New Exception("er_InserisciPagamento")

            DBDataTran.Commit()
            DBDataAzienda.Close()
            Return Chiave
        Catch objException As Exception
            Utility.LogRecord(objException, Login.Utente)
            ' DBDataTran is still Nothing when Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return -1
        Finally
            ' Closes the connection on every error path; on success it was already closed before
            ' Return.
            If DBDataAzienda.State <> ConnectionState.Closed Then DBDataAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Computes the next key as MAX(CHIAVE)+1, or 1 on an empty table, then inserts a row with the
    ''' audit columns blank and DIFFCAMBI and KREGCONTDIFFCAMBI at 0, so a new payment starts
    ''' unlinked from any exchange-difference registration. For example, an existing maximum of 41
    ''' gives key 42. Returns the key, or -1 after logging.
    ''' </summary>
    Public Function InserisciPagamento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ChiaveScadenza As Integer, ValorePagato As Decimal, DataPagamento As Integer, LegameScadenza As String, ChiavePagamento As Integer) As Integer
        Try
            Dim Chiave As Integer = 1
            Dim SQL As String = "SELECT MAX(CHIAVE) FROM dt_scad_pag"
            Dim comando As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                comando = New OdbcCommand(SQL, DBData)
            Else
                comando = New OdbcCommand(SQL, DBData, DBDataTran)
            End If

            ' On an empty table MAX returns DBNull; concatenating with "" yields an empty string,
            ' so Chiave stays at 1.
            Dim ChiaveMax As String = comando.ExecuteScalar & ""
            If ChiaveMax <> "" Then Chiave = Integer.Parse(ChiaveMax) + 1

            SQL = "INSERT INTO dt_scad_pag (STATO,DITTA,INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,CHIAVE,CHIAVESCADENZA,VALOREPAGATO,DATAPAGAMENTO,LEGAMESCADENZA,CHIAVEPAGAMENTO,DIFFCAMBI,KREGCONTDIFFCAMBI) VALUES "
            SQL += "('','" & Login.Azienda & "',0,'','','','',"
            SQL += Chiave & ","
            SQL += ChiaveScadenza & ","
            ' The Decimal is formatted with the current culture and any comma becomes a point, so
            ' the SQL literal always uses a dot: 12,3456789 under an Italian culture becomes
            ' "12.345679".
            SQL += Math.Round(ValorePagato, 6).ToString.Replace(",", ".") & ","
            SQL += DataPagamento & ","
            ' LegameScadenza is the only value bound as a parameter; ODBC matches "?" markers by
            ' position, so the name given to AddWithValue is not used in matching.
            SQL += "?,"
            SQL += ChiavePagamento & ",0,0)"

            comando = New OdbcCommand(SQL, DBData, DBDataTran)

            If DBDataTran Is Nothing Then
                comando = New OdbcCommand(SQL, DBData)
            Else
                comando = New OdbcCommand(SQL, DBData, DBDataTran)
            End If
            ' Concatenating with "" turns Nothing into an empty string, so the parameter always
            ' has a string value.
            comando.Parameters.AddWithValue("@LegameScadenza", LegameScadenza & "")

            Dim Ris As Integer = comando.ExecuteNonQuery
            ' An insert that affects no rows counts as failure and makes the method return -1.
            If Ris <= 0 Then Throw New Exception("er_InserisciPagamento")
            Return Chiave
        Catch objException As Exception
            Utility.LogRecord(objException, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Transactional wrapper for the update. The String key is implicitly converted to the Integer
    ''' overload's parameter under Option Strict Off; a non-numeric key raises a conversion error,
    ''' which is logged, and the method returns False.
    ''' </summary>
    Public Function ModificaPagamento(Chiave As String, ChiaveScadenza As Integer, ValorePagato As Decimal, DataPagamento As Integer, LegameScadenza As String, ChiavePagamento As Integer) As Boolean
        Dim DBDataAzienda As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBDataAzienda.ConnectionString = Login.DBAziendaString
            DBDataAzienda.Open()
            DBDataTran = DBDataAzienda.BeginTransaction

            Dim Ris As Integer = ModificaPagamento(DBDataAzienda, DBDataTran, Chiave, ChiaveScadenza, ValorePagato, DataPagamento, LegameScadenza, ChiavePagamento)
            ' The inner method returns 0 on failure and True, stored in an Integer as -1, on
            ' success; bitwise Not turns 0 into -1 (true) and -1 into 0, so only a failure raises.
            If Not Ris Then Throw New Exception("er_ModificaPagamento_" & Chiave)
            DBDataTran.Commit()
            DBDataAzienda.Close()

            Return True

        Catch objException As Exception
            Utility.LogRecord(objException, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBDataAzienda.State <> ConnectionState.Closed Then DBDataAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Overwrites every editable column of one payment and stamps PWDATA, PWUTENTE and PWPROGRAMMA
    ''' with the current time, user and application. DIFFCAMBI and KREGCONTDIFFCAMBI are left
    ''' untouched, so an existing exchange-difference link survives the edit. It returns 0 on
    ''' failure and True (-1 as Integer) on success.
    ''' </summary>
    Public Function ModificaPagamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer, ChiaveScadenza As Integer, ValorePagato As Decimal, DataPagamento As Integer, LegameScadenza As String, ChiavePagamento As Integer) As Integer
        Try
            Dim SQL As String = "UPDATE dt_scad_pag SET"
            SQL &= " PWDATA=CURRENT_TIMESTAMP,"
            SQL &= " PWUTENTE='" & Login.Utente & "',"
            SQL &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            SQL &= " CHIAVESCADENZA=" & ChiaveScadenza & ","
            ' Math.Round on Decimal uses banker's rounding here, to 6 decimals as on insert.
            SQL &= " VALOREPAGATO=" & Math.Round(ValorePagato, 6).ToString.Replace(",", ".") & ","
            SQL &= " DATAPAGAMENTO=" & DataPagamento & ","
            ' Unlike the insert, this value is embedded as a quoted literal after passing through
            ' Utility.ValidateString.
            SQL &= " LEGAMESCADENZA='" & Utility.ValidateString(LegameScadenza, MatchType.ComunSubject) & "',"
            SQL &= " CHIAVEPAGAMENTO=" & ChiavePagamento
            SQL &= " WHERE CHIAVE=" & Chiave
            Dim comando As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                comando = New OdbcCommand(SQL, DBdata)
            Else
                comando = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            ' Anything other than exactly one affected row, whether a missing key or duplicated
            ' keys, is treated as failure, and the wrapper rolls back.
            If comando.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaPagamento_" & Chiave)

            Return True
        Catch objException As Exception
            Utility.LogRecord(objException, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Lists the payments whose KREGCONTDIFFCAMBI equals the given accounting registration. It only
    ''' reads, so no transaction is opened. It returns an empty list when nothing matches and
    ''' Nothing on error.
    ''' </summary>
    Public Function PrelevaListaPagamentiDaKRegContabileDiffCambi(KregContabile As Integer) As ArrayList
        Dim DBDataAzienda As OdbcConnection = New OdbcConnection
        Try

            DBDataAzienda.ConnectionString = Login.DBAziendaString
            DBDataAzienda.Open()

            Dim Ris As ArrayList = PrelevaListaPagamentiDaKRegContabileDiffCambi(DBDataAzienda, Nothing, KregContabile)
            DBDataAzienda.Close()

            Return Ris
        Catch objException As Exception
            Utility.LogRecord(objException, Login.Utente)
            Return Nothing
        Finally
            If DBDataAzienda.State <> ConnectionState.Closed Then DBDataAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lets a caller reuse an open connection without supplying a transaction.
    ''' </summary>
    Public Function PrelevaListaPagamentiDaKRegContabileDiffCambi(ByRef DBdata As OdbcConnection, KregContabile As Integer) As ArrayList
        Try
            Return PrelevaListaPagamentiDaKRegContabileDiffCambi(DBdata, Nothing, KregContabile)
        Catch objException As Exception
            Utility.LogRecord(objException, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function PrelevaListaPagamentiDaKRegContabileDiffCambi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, KregContabile As Integer) As ArrayList
        Try
            Dim Tabella As New ArrayList
            ' Rows with a NULL or empty DITTA match as well as the current company's rows.
            Dim SQL As String = "SELECT * FROM dt_scad_pag WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND KREGCONTDIFFCAMBI=" & KregContabile
            Dim comando As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                comando = New OdbcCommand(SQL, DBdata)
            Else
                comando = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            Dim Dadap As OdbcDataAdapter = New OdbcDataAdapter(comando)
            Dim Dt As DataTable = New DataTable

            Dadap.Fill(Dt)
            ' The enumerator itself is handed to RiempiStrutturaPagamento, which reads the row at
            ' its Current position on each pass.
            Dim RigheDati As System.Collections.IEnumerator = Dt.Rows.GetEnumerator
            While RigheDati.MoveNext
                Tabella.Add(RiempiStrutturaPagamento(RigheDati))
            End While

            Return Tabella
        Catch objException As Exception
            Utility.LogRecord(objException, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Transactional wrapper. KPag arrives as a String and is implicitly converted to the Integer
    ''' overload's parameter. A failure in the link update or in deleting the old registration rolls
    ''' back both.
    ''' </summary>
    Public Function LegaRegistrazioneDiffCambiAPag(KPag As String, KRegCont As Integer, EseguitoDiffCambi As Boolean, EliminaRegConta As Boolean) As Boolean
        Dim DBDataAzienda As OdbcConnection = New OdbcConnection

        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBDataAzienda.ConnectionString = Login.DBAziendaString
            DBDataAzienda.Open()
            DBDataTran = DBDataAzienda.BeginTransaction

            Dim Ris As Boolean = LegaRegistrazioneDiffCambiAPag(DBDataAzienda, DBDataTran, KPag, KRegCont, EseguitoDiffCambi, EliminaRegConta)
            If Not Ris Then Throw New Exception("er_LegaRegistrazioneDiffCambiAPag_" & KPag)

            DBDataTran.Commit()
            DBDataAzienda.Close()
            Return True
        Catch objException As Exception
            Utility.LogRecord(objException, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBDataAzienda.State <> ConnectionState.Closed Then DBDataAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Links a payment to an exchange-difference accounting registration by setting DIFFCAMBI from
    ''' EseguitoDiffCambi and KREGCONTDIFFCAMBI to KRegCont. When EliminaRegConta is set, it then
    ''' deletes the registration the payment pointed to before. The payment is read before the
    ''' update so the old key is still known. For example, a payment linked to 15 and called with
    ''' KRegCont 0 and EliminaRegConta True ends up unlinked, and registration 15 is deleted.
    ''' </summary>
    Public Function LegaRegistrazioneDiffCambiAPag(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, KPag As Integer, KRegCont As Integer, EseguitoDiffCambi As Boolean, EliminaRegConta As Boolean) As Boolean
        Try
            Dim FunzCont As New FunzioniContabilita(Login)

            Dim Pagamento As Pagamento = RecuperaPagamento(DBdata, DBdataTran, KPag)
            ' A key of zero or less from RecuperaPagamento is treated as a payment that was not
            ' found.
            If Pagamento.Chiave <= 0 Then Throw New Exception("er_RecuperaPagamento_" & KPag)

            Dim SQL As String = "UPDATE dt_scad_pag SET"
            SQL &= " PWDATA=CURRENT_TIMESTAMP,"
            SQL &= " PWUTENTE='" & Login.Utente & "',"
            SQL &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            SQL &= " DIFFCAMBI=" & Utility.Convert_BooleanToInt(EseguitoDiffCambi) & ","
            SQL &= " KREGCONTDIFFCAMBI=" & KRegCont
            SQL &= " WHERE CHIAVE=" & KPag
            Dim comando As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                comando = New OdbcCommand(SQL, DBdata)
            Else
                comando = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            If comando.ExecuteNonQuery <> 1 Then Throw New Exception("er_LegaRegistrazioneDiffCambiAPag_" & KPag)

            ' Pagamento holds the values read before the update, so KregContDiffCambi is the
            ' previous link, not KRegCont.
            If EliminaRegConta AndAlso Pagamento.KregContDiffCambi > 0 Then
                ' The deletion runs on the same connection and transaction, so when this method is
                ' called through the wrapper, a failed delete also undoes the link update.
                If Not FunzCont.EliminaRegistrazione(DBdata, DBdataTran, Pagamento.KregContDiffCambi, True, False, False, False, False, True, True, False, False) Then Throw New Exception("er_EliminaRegistrazione_" & Pagamento.KregContDiffCambi)
            End If

            Return True
        Catch objException As Exception
            Utility.LogRecord(objException, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Gestione tabella dt_scad_pagh (Testate Pagamenti)"

    ''' <summary>
    ''' Transactional wrapper: the header flag and the linked effect's flag are committed together
    ''' or not at all.
    ''' </summary>
    Public Function SettaFlagInviatoTestataPagamento(ChiaveTestataPagamento As Integer, FlagSentContabilita As StatoInvioContabilita) As Boolean
        Dim DBDataAzienda As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBDataAzienda.ConnectionString = Login.DBAziendaString
            DBDataAzienda.Open()
            DBDataTran = DBDataAzienda.BeginTransaction

            If Not SettaFlagInviatoTestataPagamento(DBDataAzienda, DBDataTran, ChiaveTestataPagamento, FlagSentContabilita) Then Throw New Exception("er_SettaFlagSentContabilita_" & ChiaveTestataPagamento)

            DBDataTran.Commit()
            DBDataAzienda.Close()

            Return True
        Catch objException As Exception
            Utility.LogRecord(objException, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBDataAzienda.State <> ConnectionState.Closed Then DBDataAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes the send-to-accounting status into the header's INVIATO column and requires exactly
    ''' one row updated. It then looks up the effect tied to that header and gives the effect the
    ''' same status, except that Parziale becomes Inviato for the effect. For example, a header set
    ''' to Parziale leaves its effect marked Inviato.
    ''' </summary>
    Public Function SettaFlagInviatoTestataPagamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveTestataPagamento As Integer, FlagSentContabilita As StatoInvioContabilita) As Boolean
        Try
            Dim gruppo As New System.Collections.Specialized.StringCollection()
            gruppo.Add("CHIAVE=" & ChiaveTestataPagamento)

            ' The enum is reduced to its integer value before Utility.SetFlag writes it; the
            ' StringCollection carries the WHERE condition that selects the single header.
            Dim Ris As Integer = Utility.SetFlag(DBdata, DBdataTran, "dt_scad_pagh", Integer.Parse(CInt(FlagSentContabilita)), "INVIATO", gruppo)
            If Ris <> 1 Then Throw New Exception("er_update_dt_scad_pagh_INVIATO_" & ChiaveTestataPagamento)

            Dim Effetto As Effetto = PrelevaEffettoDaTestataPagamento(DBdata, DBdataTran, ChiaveTestataPagamento)

            ' An effect key of zero or less means no effect is tied to this header, so only the
            ' header is updated and the call still succeeds.
            If Effetto.Chiave > 0 Then
                If FlagSentContabilita = StatoInvioContabilita.Parziale Then FlagSentContabilita = StatoInvioContabilita.Inviato
                If Not SettaFlagInviatoEffetto(DBdata, DBdataTran, Effetto.Chiave, FlagSentContabilita) Then Throw New Exception("er_SettaFlagInviatoEffetto_" & Effetto.Chiave)
            End If

            Return True
        Catch objException As Exception
            Utility.LogRecord(objException, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the DataRow at the enumerator's current position into a TestataPagamento. Under
    ''' Option Strict Off each assignment converts implicitly, and INVIATO and TIPOSCADENZIARIO are
    ''' cast to their enums. If any column fails to convert, the error is logged and Nothing is
    ''' returned instead of a partly filled header.
    ''' </summary>
    Private Function RiempiStrutturaTestataPagamento(ByVal RigheDati As System.Collections.IEnumerator) As TestataPagamento
        Try
            Dim Ris As New TestataPagamento()
            Ris.Stato = RigheDati.Current("STATO")
            Ris.Chiave = RigheDati.Current("CHIAVE")
            Ris.DataRegistrazione = RigheDati.Current("DATAREGISTRAZIONE")
            Ris.DataDoc = RigheDati.Current("DATADOC")
            Ris.NumeroDoc = RigheDati.Current("NUMERODOC")
            Ris.Cliente = RigheDati.Current("CLIENTE")
            Ris.Valuta = RigheDati.Current("VALUTA")
            Ris.Importo = RigheDati.Current("IMPORTO")
            Ris.BancaAppoggio = RigheDati.Current("BANCAAPPOGGIO")
            Ris.Nota = RigheDati.Current("NOTA")
            Ris.Inviato = CType(RigheDati.Current("INVIATO"), StatoInvioContabilita)
            Ris.DataEmissioneRiba = RigheDati.Current("DATAEMISSIONERIBA")
            Ris.PortafoglioRiba = RigheDati.Current("PORTAFOGLIORIBA")
            Ris.AnticipoRiba = RigheDati.Current("ANTICIPORIBA")
            Ris.ChiaveDistinta = RigheDati.Current("CHIAVEDISTINTA")
            Ris.TipoPagamento = RigheDati.Current("TIPOPAGAMENTO")
            Ris.TipoScadenziario = CType(RigheDati.Current("TIPOSCADENZIARIO"), TipoScadenziario)
            Ris.KRegCont = RigheDati.Current("KREGCONT")
            Ris.KSepa = RigheDati.Current("KSEPA")
            Ris.Cambio = RigheDati.Current("CAMBIO")
            Return Ris
        Catch objException As Exception
            Utility.LogRecord(objException, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Read-only wrapper with its own connection and no transaction.
    ''' </summary>
    Public Function RecuperaTestataPagamento(ChiavePagamento As Integer) As TestataPagamento
        Dim DBdataAzienda As OdbcConnection = New OdbcConnection

        Try
            DBdataAzienda.ConnectionString = Login.DBAziendaString
            DBdataAzienda.Open()

            Dim Ris As TestataPagamento = RecuperaTestataPagamento(DBdataAzienda, Nothing, ChiavePagamento)
            DBdataAzienda.Close()
            Return Ris
        Catch objException As Exception
            Utility.LogRecord(objException, Login.Utente)
            Return Nothing
        Finally
            If DBdataAzienda.State <> ConnectionState.Closed Then DBdataAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lets a caller reuse an open connection without supplying a transaction.
    ''' </summary>
    Public Function RecuperaTestataPagamento(ByRef DBdata As OdbcConnection, ChiavePagamento As Integer) As TestataPagamento
        Try
            Return RecuperaTestataPagamento(DBdata, Nothing, ChiavePagamento)
        Catch objException As Exception
            Utility.LogRecord(objException, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads one header by key for the current company, or for rows with no company set. When no
    ''' row matches it returns the freshly constructed, unfilled TestataPagamento, and it returns
    ''' Nothing only on error, so callers must tell these two cases apart.
    ''' </summary>
    Public Function RecuperaTestataPagamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiavePagamento As Integer) As TestataPagamento
        Try
            Dim Ris As New TestataPagamento

            Dim SQL As String = "SELECT * FROM dt_scad_pagh WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CHIAVE=" & ChiavePagamento
            Dim comando As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                comando = New OdbcCommand(SQL, DBdata)
            Else
                comando = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            Dim Dadap As OdbcDataAdapter = New OdbcDataAdapter(comando)
            Dim Dt As DataTable = New DataTable

            Dadap.Fill(Dt)

            Dim RigheDati As System.Collections.IEnumerator = Dt.Rows.GetEnumerator
            ' Each match overwrites Ris, so if several rows shared a key, the last one read would
            ' be returned.
            While RigheDati.MoveNext
                Ris = RiempiStrutturaTestataPagamento(RigheDati)
            End While
            Return Ris
        Catch objException As Exception
            Utility.LogRecord(objException, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Read-only wrapper with its own connection and no transaction.
    ''' </summary>
    Public Function RecuperaTestataPagamentoDaEffetto(ChiaveEffetto As Integer) As TestataPagamento
        Dim DBdataAzienda As OdbcConnection = New OdbcConnection

        Try
            DBdataAzienda.ConnectionString = Login.DBAziendaString
            DBdataAzienda.Open()

            Dim Ris As TestataPagamento = RecuperaTestataPagamentoDaEffetto(DBdataAzienda, Nothing, ChiaveEffetto)
            DBdataAzienda.Close()
            Return Ris
        Catch objException As Exception
            Utility.LogRecord(objException, Login.Utente)
            Return Nothing
        Finally
            If DBdataAzienda.State <> ConnectionState.Closed Then DBdataAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lets a caller reuse an open connection without supplying a transaction.
    ''' </summary>
    Public Function RecuperaTestataPagamentoDaEffetto(ByRef DBdata As OdbcConnection, ChiaveEffetto As Integer) As TestataPagamento
        Try
            Return RecuperaTestataPagamentoDaEffetto(DBdata, Nothing, ChiaveEffetto)
        Catch objException As Exception
            Utility.LogRecord(objException, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds the header that owns an effect through the effect's CHIAVETESTATAPAGAMENTO column. The
    ''' company filter applies to the effect row inside the subquery, not to the header. An unknown
    ''' effect makes the subquery yield no value, so no header matches and the empty
    ''' TestataPagamento is returned. If the subquery returns more than one row, the database raises
    ''' an error and the method returns Nothing.
    ''' </summary>
    Public Function RecuperaTestataPagamentoDaEffetto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveEffetto As Integer) As TestataPagamento
        Try
            Dim Ris As New TestataPagamento

            Dim SQL As String = "SELECT * FROM dt_scad_pagh WHERE CHIAVE=("
            SQL &= "SELECT CHIAVETESTATAPAGAMENTO FROM dt_scad_eff WHERE (DITTA Is NULL Or DITTA='' OR DITTA='" & Login.Azienda & "') AND CHIAVE=" & ChiaveEffetto
            SQL &= ")"
            Dim comando As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                comando = New OdbcCommand(SQL, DBdata)
            Else
                comando = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            Dim Dadap As OdbcDataAdapter = New OdbcDataAdapter(comando)
            Dim Dt As DataTable = New DataTable

            Dadap.Fill(Dt)

            Dim RigheDati As System.Collections.IEnumerator = Dt.Rows.GetEnumerator
            While RigheDati.MoveNext
                Ris = RiempiStrutturaTestataPagamento(RigheDati)
            End While
            Return Ris
        Catch objException As Exception
            Utility.LogRecord(objException, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region


End Class
