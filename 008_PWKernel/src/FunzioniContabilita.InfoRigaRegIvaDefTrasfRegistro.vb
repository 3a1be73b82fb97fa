' Checks and records the definitive printing of a VAT register (dt_regiva_def).
' ControllaTrasfRegistro checks that the period ending the day before DataDa was printed
' definitively. It also checks that the protocol numbers in the range follow on from the last
' LASTROWPRINT stored per numerator, with no gaps. InserisciInfoRigaRegIvaDef writes one such row,
' and ModificaPaginaInfoRigaRegIvaDef updates its last printed page. Each public operation comes
' in two forms: one opens its own connection and transaction, commits or rolls back, and delegates
' to an overload that works inside a transaction the caller supplies.
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO

Partial Public Class FunzioniContabilita
#Region "REGISTRO IVA"

    ''' <summary>
    ''' Returns "" when every check passes. In definitive mode (ControlloDefinitiva True) it stops
    ''' at the first problem and returns a bare message key: "at_nonstampatoperiodoprec" or
    ''' "er_bucoprotocollo". Otherwise it collects every problem as localized text, one per line,
    ''' using LanguageConta and falling back to the key itself. CodProtocollo is an output that
    ''' holds the protocol of the last record examined, so on a gap it names the offending protocol.
    ''' Any exception, including a non-numeric protocol, gives "er_generico".
    ''' </summary>
    Public Function ControllaTrasfRegistro(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal CodRegistroIva As String, ByVal DataDa As Integer, ByVal DataA As Integer, ByRef CodProtocollo As String, ByVal ControlloDefinitiva As Boolean, ByVal LanguageConta As Dictionary(Of String, String)) As String
        Try
            Dim FunzioniAnagrafiche = New FunzioniAnagrafiche(Me.Login)
            Dim FunzioniFattureFornitore = New FunzioniFattureFornitore(Me.Login)
            Dim FunzioniFattureVendita = New FunzioniFattureVendita(Me.Login)
            Dim PegasoWeb = New FunzioniPegasoWeb(Me.Login)
            Dim ErrorString As String = ""
            Dim DBCommand As System.Data.Odbc.OdbcCommand = Nothing
            Dim SQLString As String = ""
            Dim Anno As Integer
            Dim DataPrecedente As Integer
            Dim Record As FunzioniContabilita.RecordGiornale
            Dim RecRegIva As FunzioniAnagrafiche.RegistroIVA
            Dim erroenumeratore As Boolean = False
            Dim Primaerroevisualizzato As Boolean = True
            ' DataDa is a yyyyMMdd integer parsed through its string form. Anno is the year of the
            ' day before DataDa, and DataPrecedente is that day as yyyyMMdd. For example,
            ' DataDa=20240301 gives 20240229 and Anno 2024, while DataDa=20240101 gives 20231231
            ' and Anno 2023.
            Dim DataForSql As Date = Date.ParseExact(DataDa, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
            DataForSql = DataForSql.AddDays(-1)
            Anno = DataForSql.Year
            DataForSql = Date.ParseExact(DataDa, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
            DataForSql = DataForSql.AddDays(-1)
            DataPrecedente = DataForSql.ToString("yyyyMMdd")
            ''Verifico che ultimo periodo salvato in info sia stato fatto il definivo certo devo controllare solo l'ultimo periodo nn serve di piu' 
            RecRegIva = FunzioniAnagrafiche.RecuperaRegistroIVA(DBData, CodRegistroIva.Trim)
            ' A blank code means the register lookup found nothing, so the method stops via the
            ' catch and returns "er_generico".
            If RecRegIva.Codice.Trim = "" Then Throw New Exception("er_RecuperaRegistroIVA_" & CodRegistroIva)
            'sequenza
            SQLString = "SELECT COUNT(*) FROM dt_regiva_def WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') "
            ' Only rows for this company (or with no company) and an empty or null STATO are
            ' counted. The match needs a row for this register whose DATAA is exactly the day
            ' before DataDa, so the previous period must end right where this one starts.
            SQLString += " AND CODREGIVA='" & Utility.ValidateString(RecRegIva.Codice.Trim, TelnoVan.TelnoVan.MatchType.NumericMatch) & "'"
            SQLString += " AND ANNO=" & Anno
            SQLString += " AND DATAA=" & DataPrecedente
            DBCommand = New System.Data.Odbc.OdbcCommand(SQLString, DBData)
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda)
            ' No matching row means the previous period was never printed definitively. In
            ' check-only mode this is reported and erroenumeratore is set, which later suppresses
            ' the first gap message.
            If DBCommand.ExecuteScalar <= 0 Then
                If ControlloDefinitiva Then
                    Return "at_nonstampatoperiodoprec"
                Else
                    ErrorString = (If(LanguageConta.ContainsKey("at_nonstampatoperiodoprec"), LanguageConta("at_nonstampatoperiodoprec"), "at_nonstampatoperiodoprec")) & Environment.NewLine
                    erroenumeratore = True
                End If
            End If
            'ultimo protocollo
            Dim listaprot As New Hashtable
            Dim CodiceSemplice As String
            ' The stored last protocols are loaded only when the previous day is in the same year
            ' as DataDa. When DataDa is 1 January, listaprot stays empty, every numerator starts
            ' from 0, and the first protocol must be 0 or 1.
            If Anno = DataDa.ToString.Substring(0, 4) Then
                ' For each numerator, the highest LASTROWPRINT stored by the year's earlier
                ' definitive prints becomes the starting point of the sequence check.
                ' InserisciInfoRigaRegIvaDef is what writes these values.
                SQLString = " select CODNUMERATORE ,MAX(LASTROWPRINT) AS LASTROWPRINT from dt_regiva_def WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
                SQLString += " AND CODREGIVA='" & Utility.ValidateString(RecRegIva.Codice.Trim, TelnoVan.TelnoVan.MatchType.NumericMatch) & "'"
                SQLString += " AND ANNO=" & Anno
                SQLString += " AND DATAA<=" & DataPrecedente
                SQLString += " GROUP BY CODNUMERATORE "
                DBCommand = New System.Data.Odbc.OdbcCommand(SQLString, DBData)
                DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda)
                Dim DBDataReader As System.Data.Odbc.OdbcDataAdapter
                Dim DTDati As DataTable
                DBDataReader = New System.Data.Odbc.OdbcDataAdapter(DBCommand)
                DTDati = New DataTable
                DBDataReader.Fill(DTDati)
                For Each Riga In DTDati.Rows
                    ' Keys and values are stored as trimmed strings here. Later updates store
                    ' Integers under the same keys, and the read at ultimoprotocollo converts
                    ' either form.
                    listaprot.Add((Riga("CODNUMERATORE") & "").Trim, (Riga("LASTROWPRINT") & "").Trim)
                Next
            End If
            ' DicRecord caches journal headers by key, and IdHeader caches accounting causals by
            ' code, so each one is fetched from the database once per call.
            Dim DicRecord As New Hashtable
            Dim dati As New Hashtable
            Dim recordgiornale As FunzioniContabilita.RecordGiornale = Nothing
            Dim recCaucont As New FunzioniAnagrafiche.CausaleContabile
            Dim recCaucontRegIva As New FunzioniAnagrafiche.CausaleContabile
            Dim IdHeader As New Hashtable
            Dim CausContEmesse As String = ""
            Dim recCauscontCorrispondente As FunzioniAnagrafiche.CausaleContabile
            Dim ListaNumerator As ArrayList = Nothing
            Dim CodiceSempliceBlock As String = ""
            ' Records are requested for register type "I" in the DataDa..DataA range with
            ' DATAREGISTRAZIONE as the ordering column. The gap check compares each record only
            ' with the previous one of the same numerator, so the order of this list decides what
            ' counts as a gap.
            Dim listrecrow As ArrayList = RecuperaListaRecordDaInfo(DBData, "I", DataDa, DataA, RecRegIva.Codice.Trim, "", "", 0, 0, "DATAREGISTRAZIONE")
            If Not listrecrow Is Nothing AndAlso listrecrow.Count > 0 Then
                For Each record1 As FunzioniContabilita.RecordGiornale In listrecrow
                    ' A header key that cannot be read (Chiave <= 0) aborts the whole check with
                    ' "er_generico".
                    If Not DicRecord.ContainsKey(record1.KregTestata) Then
                        recordgiornale = RecuperaRecordGiornale(DBData, record1.KregTestata)
                        If recordgiornale.Chiave <= 0 Then Throw New Exception("er_RecuperaRecordGiornale_" & record1.KregTestata)
                        DicRecord.Add(recordgiornale.Chiave, recordgiornale)
                    Else
                        recordgiornale = DicRecord.Item(record1.KregTestata)
                    End If
                    If Not IdHeader.ContainsKey(record1.CausCont.Trim) Then
                        recCaucont = FunzioniAnagrafiche.RecuperaCausaleContabile(DBData, record1.CausCont.Trim)
                        If recCaucont.Codice.Trim = "" Then Throw New Exception("er_RecuperaCausaleContabile_" & record1.CausCont.Trim)
                        IdHeader.Add(record1.CausCont.Trim, recCaucont)
                    Else
                        recCaucont = IdHeader.Item(record1.CausCont.Trim)
                    End If
                    ' When the row's register differs from its journal header's register, the
                    ' protocol numbering comes from the causal named in CausaleFiscIntra rather
                    ' than the row's own causal. When they match, the row's causal is used
                    ' directly.
                    If record1.CodRegIva.Trim <> recordgiornale.CodRegIva.Trim Then
                        If Not IdHeader.ContainsKey(recCaucont.CausaleFiscIntra.Trim) Then
                            recCaucontRegIva = FunzioniAnagrafiche.RecuperaCausaleContabile(DBData, recCaucont.CausaleFiscIntra.Trim)
                            If recCaucontRegIva.Codice.Trim = "" Then Throw New Exception("er_RecuperaCausaleContabile_" & recCaucont.CausaleFiscIntra.Trim)
                            IdHeader.Add(recCaucont.CausaleFiscIntra.Trim, recCaucontRegIva)
                        Else
                            recCaucontRegIva = FunzioniAnagrafiche.RecuperaCausaleContabile(DBData, recCaucont.CausaleFiscIntra.Trim)
                            If recCaucontRegIva.Codice.Trim = "" Then Throw New Exception("er_RecuperaCausaleContabile_" & recCaucont.CausaleFiscIntra.Trim)
                        End If
                    Else
                        recCaucontRegIva = recCaucont
                    End If
                    ' Only automatic protocol counters have a code layout. Its segments are read
                    ' from the "DOC" configuration for the record's counter, and an empty
                    ' configuration aborts the check.
                    If recCaucontRegIva.TipoContNumProto = PWKernel.FunzioniAnagrafiche.TipoContatore.Automatico Then
                        ListaNumerator = PegasoWeb.recuperaConfCodici(DBData, "DOC", record1.CodContatoreProtocollo.Trim, Nothing)
                        If ListaNumerator Is Nothing OrElse (Not ListaNumerator Is Nothing AndAlso ListaNumerator.Count = 0) Then Throw New Exception("er_recuperaConfCodici_DOC_" & recCaucontRegIva.CodContatoreNumProto)
                        If ListaNumerator.Count <= 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_" & CausContEmesse)
                    Else
                        ListaNumerator = Nothing
                    End If
                    Dim posizioneinizioprottocollo As Integer = 0
                    Dim lunghezzaprotocollo As Integer = 0
                    Dim lunghezzacodice As Integer = 0
                    Dim protoslash As Boolean = False
                    ' The layout segments are walked in order to locate the numeric part of the
                    ' protocol string. The lengths of the segments before it are summed to give
                    ' its offset. CodiceSemplice ends up as the code of the segment where the walk
                    ' stopped, and that code is the key into listaprot.
                    If Not ListaNumerator Is Nothing AndAlso ListaNumerator.Count > 0 Then
                        For Each conf As FunzioniPegasoWeb.confCodici In ListaNumerator
                            Select Case conf.tipo
                                Case FunzioniPegasoWeb.tipoConfCodici.numProg, FunzioniPegasoWeb.tipoConfCodici.numAnnuale, FunzioniPegasoWeb.tipoConfCodici.numSubordinato
                                    ' For example, a 2-character prefix segment followed by a
                                    ' numProg segment of length 5 gives offset 2 and length 5.
                                    ' Protocol "AB00015" then yields 15.
                                    posizioneinizioprottocollo = lunghezzacodice
                                    lunghezzaprotocollo = conf.lunghezza
                                    CodiceSemplice = conf.codice
                                    Exit For
                                ' A SoloNumProg segment means the whole protocol string is the
                                ' number, so no substring is taken below.
                                Case FunzioniPegasoWeb.tipoConfCodici.SoloNumProg
                                    CodiceSemplice = conf.codice
                                    protoslash = True
                                    Exit For
                                Case Else
                                    lunghezzacodice += conf.lunghezza
                                    CodiceSemplice = conf.codice
                            End Select
                        Next
                    Else
                        ' Non-automatic counters share the key "OTHER" and treat the entire
                        ' protocol string as the number.
                        CodiceSemplice = "OTHER"
                        posizioneinizioprottocollo = 0
                        lunghezzaprotocollo = (record1.NumPrIva.Trim).Length
                    End If
                    ' A numerator with no stored history starts from 0.
                    Dim ultimoprotocollo As Integer = 0
                    If listaprot.ContainsKey(CodiceSemplice.Trim) Then
                        ultimoprotocollo = listaprot(CodiceSemplice.Trim)
                    End If
                    ' In definitive mode the register code is appended so the caller can show
                    ' which register has the gap.
                    CodProtocollo = record1.NumPrIva.Trim
                    If ControlloDefinitiva Then CodProtocollo = CodProtocollo & " - Registro: " & RecRegIva.Codice
                    ' Both branches below apply the same rule and differ only in how the number is
                    ' extracted. A protocol equal to the last one, or exactly one higher, is
                    ' accepted. Any other value is a gap, including a lower number.
                    If protoslash Then
                        ' Integer.Parse throws on non-numeric protocols, which turns the whole
                        ' check into "er_generico".
                        If ultimoprotocollo <> Integer.Parse(record1.NumPrIva.Trim) Then
                            ' For example, with last protocol 14, protocol 14 or 15 is accepted,
                            ' but 17 is a gap.
                            If ultimoprotocollo + 1 <> Integer.Parse(record1.NumPrIva.Trim) Then
                                If ControlloDefinitiva Then
                                    Return "er_bucoprotocollo"
                                Else
                                    ' If the previous period was already reported as missing, the
                                    ' first gap found is not reported, and only later gaps add
                                    ' lines.
                                    If erroenumeratore Then
                                        If Primaerroevisualizzato Then
                                            Primaerroevisualizzato = False
                                        Else
                                            ErrorString &= (If(LanguageConta.ContainsKey("er_bucoprotocollo"), LanguageConta("er_bucoprotocollo").Replace("%PARAMETRO%", CodProtocollo), "er_bucoprotocollo")) & Environment.NewLine
                                        End If
                                    Else
                                        ErrorString &= (If(LanguageConta.ContainsKey("er_bucoprotocollo"), LanguageConta("er_bucoprotocollo").Replace("%PARAMETRO%", CodProtocollo), "er_bucoprotocollo")) & Environment.NewLine
                                    End If
                                    ' In check-only mode the baseline moves to the current number
                                    ' even after a gap. Each gap is therefore reported once, and
                                    ' the following records are compared with this number.
                                    If listaprot.ContainsKey(CodiceSemplice.Trim) Then
                                        listaprot.Item(CodiceSemplice.Trim) = Integer.Parse(record1.NumPrIva.Trim)
                                    Else
                                        listaprot.Add(CodiceSemplice.Trim, Integer.Parse(record1.NumPrIva.Trim))
                                    End If
                                End If
                            Else
                                ' Consecutive protocol: advance the numerator's last number so the
                                ' next record is compared against it.
                                If listaprot.ContainsKey(CodiceSemplice.Trim) Then
                                    listaprot.Item(CodiceSemplice.Trim) = Integer.Parse(record1.NumPrIva.Trim)
                                Else
                                    listaprot.Add(CodiceSemplice.Trim, Integer.Parse(record1.NumPrIva.Trim))
                                End If
                            End If
                        Else
                            If listaprot.ContainsKey(CodiceSemplice.Trim) Then
                                listaprot.Item(CodiceSemplice.Trim) = Integer.Parse(record1.NumPrIva.Trim)
                            Else
                                listaprot.Add(CodiceSemplice.Trim, Integer.Parse(record1.NumPrIva.Trim))
                            End If
                        End If
                    Else
                        ' Substring throws when the protocol is shorter than the offset plus
                        ' length from the layout, ending the check with "er_generico".
                        If ultimoprotocollo <> Integer.Parse(record1.NumPrIva.Trim.ToString.Substring(posizioneinizioprottocollo, lunghezzaprotocollo)) Then
                            If ultimoprotocollo + 1 <> Integer.Parse(record1.NumPrIva.Trim.ToString.Substring(posizioneinizioprottocollo, lunghezzaprotocollo)) Then
                                If ControlloDefinitiva Then
                                    Return "er_bucoprotocollo"
                                Else
                                    If erroenumeratore Then
                                        If Primaerroevisualizzato Then
                                            Primaerroevisualizzato = False
                                        Else
                                            ErrorString &= (If(LanguageConta.ContainsKey("er_bucoprotocollo"), LanguageConta("er_bucoprotocollo").Replace("%PARAMETRO%", CodProtocollo), "er_bucoprotocollo")) & Environment.NewLine
                                        End If
                                    Else
                                        ErrorString &= (If(LanguageConta.ContainsKey("er_bucoprotocollo"), LanguageConta("er_bucoprotocollo").Replace("%PARAMETRO%", CodProtocollo), "er_bucoprotocollo")) & Environment.NewLine
                                    End If
                                    If listaprot.ContainsKey(CodiceSemplice.Trim) Then
                                        listaprot.Item(CodiceSemplice.Trim) = Integer.Parse(record1.NumPrIva.Trim.ToString.Substring(posizioneinizioprottocollo, lunghezzaprotocollo))
                                    Else
                                        listaprot.Add(CodiceSemplice.Trim, Integer.Parse(record1.NumPrIva.Trim.ToString.Substring(posizioneinizioprottocollo, lunghezzaprotocollo)))
                                    End If
                                End If
                            Else
                                If listaprot.ContainsKey(CodiceSemplice.Trim) Then
                                    listaprot.Item(CodiceSemplice.Trim) = Integer.Parse(record1.NumPrIva.Trim.ToString.Substring(posizioneinizioprottocollo, lunghezzaprotocollo))
                                Else
                                    listaprot.Add(CodiceSemplice.Trim, Integer.Parse(record1.NumPrIva.Trim.ToString.Substring(posizioneinizioprottocollo, lunghezzaprotocollo)))
                                End If
                            End If
                        Else
                            If listaprot.ContainsKey(CodiceSemplice.Trim) Then
                                listaprot.Item(CodiceSemplice.Trim) = Integer.Parse(record1.NumPrIva.Trim.ToString.Substring(posizioneinizioprottocollo, lunghezzaprotocollo))
                            Else
                                listaprot.Add(CodiceSemplice.Trim, Integer.Parse(record1.NumPrIva.Trim.ToString.Substring(posizioneinizioprottocollo, lunghezzaprotocollo)))
                            End If
                        End If
                    End If
                Next
            End If
            ' Empty when no problem was found in check-only mode, or always empty when definitive
            ' mode got this far.
            Return ErrorString
        Catch ex As Exception
            ' Logged against the current user, unlike the other methods here, which log under
            ' "PWNET".
            Utility.LogRecord(ex, Login.Utente)
            Return "er_generico"
        End Try
    End Function


    ''' <summary>
    ''' Opens its own connection and transaction around the transactional overload. It commits only
    ''' when that overload returns a positive key, and otherwise rolls back and returns -1.
    ''' </summary>
    Public Function InserisciInfoRigaRegIvaDef(ByVal CodRegIva As String, ByVal AnnoCont As Integer, ByVal Periodo As Integer, ByVal DataDa As Integer, ByVal DataA As Integer, ByVal CodiceIva As String, ByVal Imponibile As Decimal, ByVal Imposta As Decimal, ByVal ImpostaDetr As Decimal, ByVal CodNumeratore As String, ByVal LastPagePrint As Integer, ByVal LastRowPrint As Integer) As Integer
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            ' A key of 0 (nothing read back) or -1 (failure) is treated as an error, so the
            ' transaction is rolled back.
            Dim ChiaveBolla As Integer = InserisciInfoRigaRegIvaDef(DBdata, DBdataTran, CodRegIva, AnnoCont, Periodo, DataDa, DataA, CodiceIva, Imponibile, Imposta, ImpostaDetr, CodNumeratore, LastPagePrint, LastRowPrint)
            If ChiaveBolla <= 0 Then
                Throw New Exception("er_InserisciInfoRigaRegIvaDef")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return ChiaveBolla
        Catch ex As Exception
            ' The connection may have failed to open before the transaction began, so there may be
            ' nothing to roll back.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, "PWNET")
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try


    End Function

    ''' <summary>
    ''' Inserts one dt_regiva_def row inside the caller's transaction and returns its CHIAVE. It
    ''' returns -1 on any failure, and 0 if the key cannot be read back. It neither commits nor
    ''' rolls back, so the caller owns the transaction.
    ''' </summary>
    Public Function InserisciInfoRigaRegIvaDef(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal CodRegIva As String, ByVal AnnoCont As Integer, ByVal Periodo As Integer, ByVal DataDa As Integer, ByVal DataA As Integer, ByVal CodiceIva As String, ByVal Imponibile As Decimal, ByVal Imposta As Decimal, ByVal ImpostaDetr As Decimal, ByVal CodNumeratore As String, ByVal LastPagePrint As Integer, ByVal LastRowPrint As Integer) As Integer
        Try
            ' An invalid license makes the insert fail with -1 before any SQL runs.
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim SQLString As String = ""
            Dim DBCommand As System.Data.Odbc.OdbcCommand = Nothing

            SQLString = "INSERT INTO  dt_regiva_def (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CODREGIVA,ANNO,PERIODO,DATADA,DATAA,CODICEIVA,IMPONIBILE,IMPOSTA,IMPOSTADETR,CODNUMERATORE,LASTPAGEPRINT,LASTROWPRINT)"
            ' The row starts not in use (INUSE 0) with the session ID in USERINUSE, which the key
            ' lookup below relies on. STATO is set to '', so ControllaTrasfRegistro counts this
            ' row as an active definitive print.
            SQLString &= " VALUES(0,?,'',"
            SQLString &= "CURRENT_TIMESTAMP,?,?,"
            SQLString &= "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.NumericMatch) & "','',"
            ' The new key is one more than the current maximum, or 1 on an empty table, computed
            ' inside the INSERT statement itself.
            SQLString &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_regiva_def AS NEWK),"
            SQLString &= "'" & Utility.ValidateString(CodRegIva, TelnoVan.TelnoVan.MatchType.NumericMatch) & "',"
            SQLString &= AnnoCont & ","
            SQLString &= Periodo & ","
            SQLString &= DataDa & ","
            SQLString &= DataA & ","
            SQLString &= "'" & Utility.ValidateString(CodiceIva, TelnoVan.TelnoVan.MatchType.NumericMatch) & "',"
            ' Amounts are rounded to 2 decimals, and any comma decimal separator from the current
            ' culture is turned into a dot. For example, 1234.567 rounds to 1234.57 and is written
            ' as 1234.57 whatever the locale.
            SQLString &= Math.Round(Imponibile, 2).ToString.Replace(",", ".") & ","
            SQLString &= Math.Round(Imposta, 2).ToString.Replace(",", ".") & ","
            SQLString &= Math.Round(ImpostaDetr, 2).ToString.Replace(",", ".") & ","
            SQLString &= "'" & Utility.ValidateString(CodNumeratore, TelnoVan.TelnoVan.MatchType.NumericMatch) & "',"
            SQLString &= LastPagePrint & ","
            SQLString &= LastRowPrint & ")"

            DBCommand = New System.Data.Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            DBCommand.Parameters.AddWithValue("@USERINUSE", Login.SessionID)
            DBCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente)
            DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab)
            ' Exactly one inserted row counts as success, and any other count raises an error.
            If DBCommand.ExecuteNonQuery = 1 Then
                Dim Chiave As Integer = 0

                ' The key is read back as the highest CHIAVE carrying this session's ID, which is
                ' the row just inserted when the session has no later insert of its own.
                SQLString = "SELECT MAX(CHIAVE) FROM dt_regiva_def WHERE USERINUSE=?"
                DBCommand = New System.Data.Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
                DBCommand.Parameters.AddWithValue("@USERINUSE", Login.SessionID)
                Dim Temp As String = DBCommand.ExecuteScalar & ""
                ' A null result leaves the key at 0, which the wrapper treats as a failure.
                If Temp <> "" Then Chiave = Integer.Parse(Temp)

                Return Chiave
            Else
                Throw New Exception("er_InserisciInfoRigaRegIvaDefDaAnnoRegistro")
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            ' Errors are logged and reported as -1 without rolling back, so the caller must roll
            ' back.
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Updates the last printed page of one row in its own transaction. It returns False, after
    ''' rolling back, if the row cannot be updated.
    ''' </summary>
    Public Function ModificaPaginaInfoRigaRegIvaDef(ByVal Chiave As Integer, ByVal LastPagePrint As Integer) As Boolean

        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If ModificaPaginaInfoRigaRegIvaDef(DBdata, DBdataTran, Chiave, LastPagePrint) = False Then Throw New Exception("er_ModificaPaginaInfoRigaRegIvaDef_" & Chiave)

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Updates LASTPAGEPRINT and the audit columns (user, timestamp, program) for the row with this
    ''' key, inside the caller's transaction. It does not change LASTROWPRINT, so the protocol
    ''' baseline used by ControllaTrasfRegistro stays as it was.
    ''' </summary>
    Public Function ModificaPaginaInfoRigaRegIvaDef(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal LastPagePrint As Integer) As Boolean
        Try
            'quindi la riga ESISTE sia in MOD.ED. che nel File ed è modificata

            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim SQLString As String = ""
            Dim DBCommand As System.Data.Odbc.OdbcCommand = Nothing

            SQLString = "UPDATE dt_regiva_def"
            SQLString &= " SET PWUTENTE=?,"
            SQLString &= " PWDATA=CURRENT_TIMESTAMP,"
            SQLString &= " PWPROGRAMMA=?,"
            SQLString &= " LASTPAGEPRINT=" & LastPagePrint
            ' The row is matched by key alone, with no company or state filter.
            SQLString &= " WHERE CHIAVE=" & Chiave

            DBCommand = New System.Data.Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            DBCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente)
            DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab)
            ' A key that matches no row counts as a failure, so a missing row gives False rather
            ' than a silent success.
            If DBCommand.ExecuteNonQuery <= 0 Then Throw New Exception("er_ModificaPaginaInfoRigaRegIvaDef_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the transactional SbloccaPeriodoRegIva overload for this year and period in a fresh
    ''' connection. It commits on True and rolls back and returns False otherwise.
    ''' </summary>
    Public Function SbloccaPeriodoRegIva(ByVal AnnoCont As Integer, ByVal Periodo As Integer) As Boolean
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            ' A False result from the overload is turned into an exception, so that the catch
            ' rolls the transaction back.
            If SbloccaPeriodoRegIva(DBdata, DBdataTran, AnnoCont, Periodo) = False Then Throw New Exception("er_SbloccaPeriodoRegIva_" & AnnoCont & "_" & Periodo)

            DBdataTran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

#End Region

End Class
