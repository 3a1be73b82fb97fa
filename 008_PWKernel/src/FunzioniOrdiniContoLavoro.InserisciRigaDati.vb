' Adds and edits rows of subcontracting orders (dt_ordter_rows). The private insert runs inside a
' connection and transaction supplied by the caller and never commits. It builds one INSERT whose
' VALUES follow the column list position by position. It derives the planned time, the carrier
' delivery date, the row key and the order line number along the way. It then returns the new key,
' read back through the session ID, or -1 on any failure. The public edit opens its own connection
' and transaction and hands the work to the overload that takes them. It commits only when that
' overload returns True and rolls back otherwise.
Imports System.Net.Mail
Imports OfficeOpenXml

Partial Public Class FunzioniOrdiniContoLavoro

#Region "Routines di accesso ai Dati"

    ''' <summary>
    ''' Returns the CHIAVE of the inserted row, 0 if the read-back finds nothing, or -1 on any
    ''' exception. Commit and rollback are left to the caller. DescProdotto is ByRef but is only
    ''' read here.
    ''' </summary>
    Private Function InserisciRigaOrdineContoLavoro_Dati(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOrdine As String, ByVal NumeroOrdine As String, ByVal DataOrdine As Integer, _
                    ByVal Fornitore As String, ByVal Causale As String, ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer, _
                    ByVal DataCreazioneRiga As Integer, ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, ByVal Prodotto As String, ByVal Magazzino As String, ByVal UnitaMisura As String, ByVal Quantita As Decimal, ByVal Valuta As String, ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ConfermaPrz As TelnoVan.TelnoVan.StatoConfermaPrezzo, _
                    ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, ByVal DataArrivoEffettivo As Integer, _
                    ByVal AvanzamentoBollettazione As AvanzamentoOrdineContoLavoro, ByVal ValoreBollettato As Double, ByVal QuantitaRicevuta As Double, _
                    ByVal AvanzamentoFatturazione As AvanzamentoOrdineContoLavoro, ByVal ValoreFatturato As Double, ByVal QuantitaEvasa As Double, _
                    ByVal CodiceCommessa As String, ByVal CreaComponenteInCommessa As Boolean, ByVal VoceDiCosto As String, ByVal FaseLavorazione As String, ByVal LineaProduzione As String, ByVal ChiaveOrdineProduzione As Integer, ByVal ChiaveFaseProduzione As Integer, ByRef DescProdotto As String, ByVal CodiceIVA As String, ByVal CentroDiCosto As String, ByVal FaseLavorazioneTestata As String, ByVal TipoOrdineContoLav As TipoOrdineContoLavoroAAA, ByVal PrezzoScontato As Decimal, ByVal PrezzoScontatoVa As Decimal) As Integer


        Try
            ' An empty or blank row phase takes the header phase instead. A Nothing
            ' FaseLavorazione throws on Trim, so the method returns -1.
            If FaseLavorazione.Trim = "" Then
                FaseLavorazione = FaseLavorazioneTestata
            End If

            ' Stays 0 for any row that is not a Prodotto row, and for a product with no
            ' external-production supply record for this supplier.
            Dim TempoPrevisto As Decimal = Decimal.Zero

            'Se riga di tipo Prodotto recupero il tempo previsto per l'intera riga
            If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                Dim ObjFunzioniProdotti As New FunzioniProdotti(Login)
                Dim ApprovigionamentoProdotto As FunzioniProdotti.ApprovigionamentoProdotto
                ApprovigionamentoProdotto = ObjFunzioniProdotti.RecuperaApprovigionamentoProdotto(DBdata, DBdataTran, Prodotto, FunzioniProdotti.TipologiaApprovigionamentoProdotto.ProduzioneEsterna, Fornitore)

                If ApprovigionamentoProdotto.Chiave > 0 Then
                    ' Example: GiorniFissiProduzione 2 gives 16. With LottoStandard 100,
                    ' TempoProdLottoStandard 50 and Quantita 40, the proportional part adds
                    ' 50/100*40 = 20, so the total is 36.
                    TempoPrevisto = (ApprovigionamentoProdotto.GiorniFissiProduzione * 8)
                    ' Both values must be non-zero. Otherwise the proportional part is skipped,
                    ' which also avoids dividing by a zero lot.
                    If ApprovigionamentoProdotto.LottoStandard <> Decimal.Zero _
                        AndAlso ApprovigionamentoProdotto.TempoProdLottoStandard <> Decimal.Zero Then
                        TempoPrevisto += (ApprovigionamentoProdotto.TempoProdLottoStandard / ApprovigionamentoProdotto.LottoStandard) * Quantita
                    End If

                End If
            End If

            Dim DataConsegnaPerVettore As Integer = 0

            ' The confirmed date wins over the requested one. When both are 0 the value stays 0.
            ' It is written into the DATAAPPR column.
            If DataConsegnaConfermata <> 0 Then
                DataConsegnaPerVettore = DataConsegnaConfermata
            Else
                If DataConsegnaRichiesta <> 0 Then
                    DataConsegnaPerVettore = DataConsegnaRichiesta
                End If
            End If

            If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrittiva OrElse TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Funzionale Then
                'Le righe di tipo descrittiva o funzionale hanno la quantità sempre pari a uno
                Quantita = 1
            End If

            ' The order key must be an integer string in invariant culture. Empty or non-numeric
            ' text throws, so the method returns -1.
            Dim ChiaveOrdineNumerica As Long = Long.Parse(ChiaveOrdine, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture)

            Dim Sql As String

            ' Each column here pairs by position with one appended value below. Adding or moving a
            ' column means changing the VALUES part in the same place.
            Sql = "INSERT INTO dt_ordter_rows (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            Sql &= "CHIAVE,CHIAVEORDINE,NUMEROORDINE,DATAORDINE,RIGAORDINE,CODICEFORNITORE,CAUSALE,DATACONSEGNARICHIESTA,DATACONSEGNACONFERMATA,DATACREAZIONERIGA,"
            Sql &= "TIPORIGA,CODICEPRODOTTO,MAGAZZINO,UM,QUANTITA,VALUTA,PREZZO,SCONTO1,SCONTO2,SCONTO3,SCONTO4,SCONTO5,SCONTO6,SCONTO7,SCONTO8,SCONTO9,PREZZODADEFINIRE,"
            Sql &= "RIFERIMENTI,DATARIFERIMENTI,DATAARRIVOEFFETTIVO,AVANZAMETOBOLLETTAZIONE,VALOREBOLLETTATO,QUANTITARICEVUTA,AVANZAMETOFATTURAZIONE,VALOREFATTURATO,QUANTITAEVASA,"
            Sql &= "CODICECOMMESSA,CREACOMPONENTEINCOMMESSA,VOCEDICOSTO,FASELAVORAZIONE,SALDARIGAORDINE,LINEAPRODUZIONE,ANNOCONSEGNA,SETTIMANACONSEGNA,DATAINIZIO,DATAFINE,"
            Sql &= "STATOORDINE,CHIAVEORDINEPRODUZIONE,CHIAVEFASEPRODUZIONE,"
            Sql &= "TIPOORDINE,DATAAPPR,DESCPRODOTTO,CHIAVEORDPRGORI,CHIAVERIGAPRGORI,AVANQTACONFPRG,CODICEIVA,ETICHETTESTAMPATE,PRIORITA,DATAFATTIBILEDAL,QTAPRIOR,CENTRODICOSTO,TEMPOPREVISTO,PREZZOSCONTATO,PREZZOSCONTATOVA)"

            ' INUSE is 0 and USERINUSE holds the session ID. The read-back query at the end relies
            ' on that session ID to find the new key.
            Sql &= " VALUES(0,'" & Login.SessionID & "','',"
            Sql &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            Sql &= "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.NumericOnly) & "','',"

            'Clausola in cui si mette in calcolo il numero progressivo in modo automatico
            Sql &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ordter_rows AS NEWK),"

            Sql &= ChiaveOrdineNumerica.ToString(Globalization.CultureInfo.InvariantCulture) & ","
            Sql &= "'" & Utility.ValidateString(NumeroOrdine, TelnoVan.TelnoVan.MatchType.NumericOnly) & "',"
            Sql &= DataOrdine & ","

            'Clausola in cui si mette in calcolo il numero progressivo in modo automatico
            Sql &= "(SELECT COALESCE(MAX(RIGAORDINE)+1,1) FROM dt_ordter_rows AS NEWORD WHERE CHIAVEORDINE=" & ChiaveOrdineNumerica.ToString(Globalization.CultureInfo.InvariantCulture) & "),"

            Sql &= "'" & Utility.ValidateString(Fornitore, TelnoVan.TelnoVan.MatchType.NumericOnly) & "',"
            Sql &= "'" & Utility.ValidateString(Causale, TelnoVan.TelnoVan.MatchType.NumericOnly) & "',"
            Sql &= DataConsegnaRichiesta & ","
            Sql &= DataConsegnaConfermata & ","
            Sql &= DataCreazioneRiga & ","
            Sql &= TipoRiga & ","
            Sql &= "'" & Utility.ValidateString(Prodotto, TelnoVan.TelnoVan.MatchType.NumericOnly) & "',"
            Sql &= "'" & Utility.ValidateString(Magazzino, TelnoVan.TelnoVan.MatchType.NumericOnly) & "',"
            Sql &= "'" & Utility.ValidateString(UnitaMisura, TelnoVan.TelnoVan.MatchType.NumericOnly) & "',"
            ' Decimals are rounded to 6 places with the default to-even rule. Any comma becomes a
            ' dot, so a comma-decimal culture still yields a valid SQL literal, e.g. 12,5 becomes
            ' 12.5.
            Sql &= Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            Sql &= "'" & Utility.ValidateString(Valuta, TelnoVan.TelnoVan.MatchType.NumericOnly) & "',"
            Sql &= Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            Sql &= Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
            Sql &= Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
            Sql &= Math.Round(Sconto3, 6).ToString.Replace(",", ".") & ","
            Sql &= Math.Round(Sconto4, 6).ToString.Replace(",", ".") & ","
            Sql &= Math.Round(Sconto5, 6).ToString.Replace(",", ".") & ","
            Sql &= Math.Round(Sconto6, 6).ToString.Replace(",", ".") & ","
            Sql &= Math.Round(Sconto7, 6).ToString.Replace(",", ".") & ","
            Sql &= Math.Round(Sconto8, 6).ToString.Replace(",", ".") & ","
            Sql &= Math.Round(Sconto9, 6).ToString.Replace(",", ".") & ","
            ' Concatenating the enum writes its underlying number into PREZZODADEFINIRE.
            Sql &= ConfermaPrz & ","
            ' Nothing is turned into an empty string before validation. Later optional text fields
            ' follow the same pattern.
            Sql &= "'" & Utility.ValidateString(If(Riferimenti Is Nothing, "", Riferimenti), TelnoVan.TelnoVan.MatchType.NumericOnly) & "',"
            Sql &= DataRiferimenti & ","

            Sql &= DataArrivoEffettivo & ","

            'Avanzamento bolettazione
            If AvanzamentoBollettazione = AvanzamentoOrdineContoLavoro.NonIniziata Then
                ' N, P and C cover the three known states. Any other value appends nothing, which
                ' leaves VALUES one item short, so the INSERT fails and the method returns -1.
                Sql &= "'N',"
            ElseIf AvanzamentoBollettazione = AvanzamentoOrdineContoLavoro.Parziale Then
                Sql &= "'P',"
            ElseIf AvanzamentoBollettazione = AvanzamentoOrdineContoLavoro.Completata Then
                Sql &= "'C',"
            End If


            Sql &= Math.Round(ValoreBollettato, 6).ToString.Replace(",", ".") & ","
            Sql &= Math.Round(QuantitaRicevuta, 6).ToString.Replace(",", ".") & ","

            'Avanzamento fatturazione
            If AvanzamentoFatturazione = AvanzamentoOrdineContoLavoro.NonIniziata Then
                Sql &= "'N',"
            ElseIf AvanzamentoFatturazione = AvanzamentoOrdineContoLavoro.Parziale Then
                Sql &= "'P',"
            ElseIf AvanzamentoFatturazione = AvanzamentoOrdineContoLavoro.Completata Then
                Sql &= "'C',"
            End If

            Sql &= Math.Round(ValoreFatturato, 6).ToString.Replace(",", ".") & ","
            Sql &= Math.Round(QuantitaEvasa, 6).ToString.Replace(",", ".") & ","

            Sql &= "'" & Utility.ValidateString(If(CodiceCommessa Is Nothing, "", CodiceCommessa), TelnoVan.TelnoVan.MatchType.NumericOnly) & "',"
            ' The Boolean is stored as the text 'true' or 'false'.
            Sql &= "'" & CreaComponenteInCommessa.ToString.ToLower & "',"
            Sql &= "'" & Utility.ValidateString(If(VoceDiCosto Is Nothing, "", VoceDiCosto), TelnoVan.TelnoVan.MatchType.NumericOnly) & "',"
            Sql &= "'" & Utility.ValidateString(If(FaseLavorazione Is Nothing, "", FaseLavorazione), TelnoVan.TelnoVan.MatchType.NumericOnly) & "',"

            'SaldaOrdine = false
            Sql &= "'false'," & "'" & Utility.ValidateString(If(LineaProduzione Is Nothing, "", LineaProduzione), TelnoVan.TelnoVan.MatchType.NumericOnly) & "',"


            'Calcolo su settimana
            If Utility.IsDate(DataConsegnaRichiesta) Then
                ' For a valid requested date, ANNOCONSEGNA takes the first four digits of the
                ' integer and SETTIMANACONSEGNA takes Utility.WeekOfYear. Otherwise both are 0.
                Sql &= DataConsegnaRichiesta.ToString.Substring(0, 4) & ","
                Sql &= Utility.WeekOfYear(DataConsegnaRichiesta) & ","
            Else
                Sql &= "0,0,"
            End If

            ' DATAINIZIO and DATAFINE both start at the requested delivery date, and STATOORDINE
            ' starts empty.
            Sql &= DataConsegnaRichiesta & "," & DataConsegnaRichiesta & ",''," 'STATOORDINE


            Sql &= ChiaveOrdineProduzione & ","
            Sql &= ChiaveFaseProduzione & ","
            ' The order type is written as its integer value inside quotes.
            Sql &= "'" & CType(TipoOrdineContoLav, Integer) & "',"
            Sql &= DataConsegnaPerVettore & ","
            Sql &= "'" & Utility.ValidateString(DescProdotto, TelnoVan.TelnoVan.MatchType.NumericOnly) & "',"
            ' CHIAVEORDPRGORI, CHIAVERIGAPRGORI and AVANQTACONFPRG all start at 0.
            Sql &= "0,0," & "0,"
            ' After CODICEIVA, ETICHETTESTAMPATE starts at 0. PRIORITA, DATAFATTIBILEDAL and
            ' QTAPRIOR follow at 0.
            Sql &= "'" & Utility.ValidateString(CodiceIVA, TelnoVan.TelnoVan.MatchType.NumericOnly) & "',0,"
            Sql &= 0 & ",0,0,"
            Sql &= "'" & Utility.ValidateString(CentroDiCosto, TelnoVan.TelnoVan.MatchType.NumericOnly) & "',"
            ' Only the planned time rounds midpoints away from zero. The other decimals use the
            ' default to-even rounding.
            Sql &= Math.Round(TempoPrevisto, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Sql &= Math.Round(PrezzoScontato, 6).ToString().Replace(",", ".") & ","
            Sql &= Math.Round(PrezzoScontatoVa, 6).ToString().Replace(",", ".")

            Sql &= ")"

            Dim DbCommand As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)

            ' Anything other than exactly one inserted row counts as failure.
            If DbCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciRigaOrdineContoLavoro_Dati")
            End If

            Dim ReturnChiave As Integer = 0
            ' The key is read back as the highest CHIAVE carrying this session ID, inside the same
            ' transaction, so the uncommitted insert is visible. A NULL result leaves the return
            ' value at 0.
            Sql = "SELECT MAX(CHIAVE) FROM dt_ordter_rows WHERE USERINUSE='" & Login.SessionID & "'"
            DbCommand = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Dim TestoAppoggio As String = DbCommand.ExecuteScalar & ""
            If TestoAppoggio <> "" Then ReturnChiave = Integer.Parse(TestoAppoggio)

            Return ReturnChiave

        Catch ex As Exception
            ' The exception is logged and -1 is returned. The caller's transaction is left as it
            ' is, so the caller must roll back.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Returns True only after the transactional overload succeeds and the commit completes. Any
    ''' failure is logged and returns False.
    ''' </summary>
    Public Function ModificaRigaOrdineContoLavoro(ByVal ChiaveRiga As Integer, _
                                                  ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer, _
                                                  ByVal Magazzino As String, ByVal Quantita As Decimal, ByVal UnitaMisura As String, ByVal Prezzo As Decimal, _
                                                  ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, _
                                                  ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, _
                                                  ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, _
                                                  ByVal ConfermaPrz As TelnoVan.TelnoVan.StatoConfermaPrezzo, ByVal Riferimenti As String, _
                                                  ByVal DataRiferimenti As Integer, _
                                                  ByVal Nota As String, ByVal TipoNota As TipoNotaRigaOrdineContoLavoro, ByVal RiportaNotaSuOrdine As Boolean, _
                                                  ByVal AggiornaTestataOrdine As Boolean, ByVal HashNuoveRichieste As Hashtable, _
                                                  ByVal FaseLavorazione As String, ByVal DescProdotto As String, ByVal VoceDiCosto As String, ByVal CodiceIVA As String, _
                                                  ByVal CentroDiCosto As String) As Boolean


        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The transaction is started here so that every change made by the overload commits or
            ' rolls back as a unit.
            DBdataTran = DBdata.BeginTransaction()

            If ModificaRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveRiga, DataConsegnaRichiesta, DataConsegnaConfermata, _
                            Magazzino, Quantita, UnitaMisura, Prezzo, _
                            Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ConfermaPrz, _
                            Riferimenti, DataRiferimenti, AggiornaTestataOrdine, HashNuoveRichieste, FaseLavorazione, _
                            DescProdotto, VoceDiCosto, CodiceIVA, CentroDiCosto) = False Then

                Throw New Exception("er_ModificaRigaOrdineContoLavoro")
            End If

            ' The connection is closed right after the commit. The Finally block closes it on
            ' every other path.
            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            ' If Open or BeginTransaction failed, DBdataTran is still Nothing and there is nothing
            ' to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

End Class
