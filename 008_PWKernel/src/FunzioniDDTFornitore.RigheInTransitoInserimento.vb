' Manages supplier delivery-note rows held in transit in the dt_ddtfor_tran table: inserting them,
' attaching lot information and deleting them. An insert first checks and possibly remaps the
' warehouses, then InserisciRigaDDTFornitoreInTransito_Dati writes the row and reads back its key.
' For normal rows of traced or inspected products, a lot stock record is then found or created at
' the destination warehouse and stored on the row through
' ModificaInfoLotto_RigaDDTFornitoreInTransito. Overloads without a connection open their own
' connection and transaction, commit on success and roll back on failure; the others work inside
' the caller's transaction. Every method logs exceptions with Login.Utente and returns -1 or False
' instead of throwing.
Imports System.Data.Odbc
Imports System.IO
Imports TelnoVan.TelnoVan
Imports System.Web

Partial Public Class FunzioniDDTFornitore

#Region "Righe DDT Fornitore in transito"
    ''' <summary>
    ''' Returns the new row key, or -1 on any failure. It runs inside the caller's transaction and
    ''' never commits or rolls back, so a -1 can follow an insert that already happened and the
    ''' caller must roll back. lottoInserito is only ever set to True here, when lot information was
    ''' written; otherwise it keeps the caller's value.
    ''' </summary>
    Public Function InserisciRigaDDTFornitoreInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
        NumeroDDT As String, DataDDT As Integer, Fornitore As String, Causale As String,
        MagazzinoOrigine As String, MagazzinoDestinazione As String, Prodotto As String, UnitaMisura As String,
        Quantita As Double, Prezzo As Decimal, ConfermaPrz As StatoConfermaPrezzo, Valuta As String,
        ChiaveOrdine As Integer, TipoOrdine As TipoOrdine, ChiaveRigaOrdine As Integer,
        CodiceCommessa As String, DescProdotto As String,
        TipoRiga As TipoRigaCicloAttivo, VoceDiCosto As String, InsAutoInfoLottoDaNumDDT As Boolean,
        CentroDiCosto As String, Kkit As Integer,
        DataconsegnaRichiesta As Integer, DataconsegnaConfermata As Integer, DataAppr As Integer,
        ByRef lottoInserito As Boolean, ComportamentoCausale As FunzioniMagazzino.ComportamentoCausale,
        ChiavePrebolla As Integer, ChiaveRigaPrebolla As Integer,
        Optional StazioneCommessa As Integer = 0, Optional CreaComponenteInCommessa As FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa = FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa.NonCreare) As Integer
        Try
            'se il magazzino di provenienza è vuoto blocco tranne nel caso di prenotazione rosa
            If (MagazzinoOrigine & "").Trim = "" AndAlso TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.OrdineTerzista Then
                Throw New Exception("er_MagazzinoOrigine")
            End If

            'controllo se esiste il parametro GRUPPOXCACOLOMAGA così posso trovarmi il magazzino corretto
            Dim funz As Dictionary(Of String, String) = Utility.GetFunctions("GestioneDDTFornitore", "", True, False)
            If funz.ContainsKey("GRUPPOXCACOLOMAGA") AndAlso (funz.Item("GRUPPOXCACOLOMAGA") & "").Trim() <> "" Then
                If (MagazzinoDestinazione & "").Trim() = "" Then
                    Throw New Exception("er_no magazzino")
                End If
                MagazzinoDestinazione = CalcoloMagazzinoDaGruppo(DBdata, DBdataTran, MagazzinoDestinazione, funz.Item("GRUPPOXCACOLOMAGA"), New Dictionary(Of String, FunzioniMagazzino.Magazzino))
                If (MagazzinoDestinazione & "").Trim() = "" Then
                    Throw New Exception("er_test_" & MagazzinoDestinazione & "_" & funz.Item("GRUPPOXCACOLOMAGA"))
                End If
            End If

            ' This path always passes False for SaldaRigaOrdine, so rows inserted here never ask
            ' to settle the order row.
            Dim KRiga As Integer = InserisciRigaDDTFornitoreInTransito_Dati(DBdata, DBdataTran, NumeroDDT, DataDDT, Fornitore, Causale, MagazzinoOrigine, MagazzinoDestinazione, Prodotto, UnitaMisura, Quantita, Prezzo, ConfermaPrz, Valuta, ChiaveOrdine, TipoOrdine, ChiaveRigaOrdine, False, CodiceCommessa, DescProdotto, TipoRiga, VoceDiCosto, CentroDiCosto, Kkit, DataconsegnaRichiesta, DataconsegnaConfermata, DataAppr, ComportamentoCausale, StazioneCommessa, CreaComponenteInCommessa, ChiavePrebolla, ChiaveRigaPrebolla)
            ' Covers both -1 from a failed insert and 0 when the key could not be read back.
            If KRiga <= 0 Then
                Throw New Exception("er_InserisciRigaDDTFornitoreInTransito_Dati")
            Else
                ' Lot handling applies only to Normale rows; Utilizzo, ValorizzazioneOrdine and
                ' other row types return the key without lot data.
                If TipoRiga = TipoRigaCicloAttivo.Normale Then
                    Dim KGiacenzaLotto As Integer = 0
                    Dim FProdotti As FunzioniProdotti = New FunzioniProdotti(Login)
                    Dim FControlloQualita As FunzioniControlloQualita = New FunzioniControlloQualita(Login)
                    Dim parametriControlloQlta As FunzioniProdotti.ParametriControlloQualita = FProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBdata, DBdataTran, Prodotto)
                    ' The lot search runs only when the product requires traceability or incoming
                    ' inspection.
                    If parametriControlloQlta.Tracciabilita OrElse parametriControlloQlta.controllaIngresso Then
                        ' For order types other than the two handled below, the type stays
                        ' NessunOrdine and KGiacenzaLotto stays 0. Then only the
                        ' InsAutoInfoLottoDaNumDDT branch can write lot data, and it marks the lot
                        ' type as 'N'.
                        Dim TipoLottoPerRicerca As FunzioniControlloQualita.TipoLotto = FunzioniControlloQualita.TipoLotto.NessunOrdine
                        Select Case TipoOrdine
                            Case TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisto
                                TipoLottoPerRicerca = FunzioniControlloQualita.TipoLotto.Acquisto
                                ' For purchase orders, lot headers come from the order row and
                                ' order keys. Only the first header is used because of Exit For:
                                ' its stock record at the destination warehouse is reused if it
                                ' exists, or inserted otherwise. An empty list leaves
                                ' KGiacenzaLotto at 0.
                                Dim ArrTestateLotti As ArrayList = FControlloQualita.RecuperaTestateLottiDaOrigine(DBdata, DBdataTran, FunzioniControlloQualita.TipoRiferimentoOrigineLotto.OrdineAcquisto, ChiaveRigaOrdine, ChiaveOrdine)
                                For Each TestLotto As FunzioniControlloQualita.TestataLotto In ArrTestateLotti
                                    Dim GiacLotto As FunzioniControlloQualita.GiacenzaLotto = FControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBdata, DBdataTran, TestLotto.Chiave, MagazzinoDestinazione)
                                    If GiacLotto.Chiave <= 0 Then
                                        Dim chiaveGiac As Integer = FControlloQualita.InserisciGiacenzaLotto(DBdata, DBdataTran, TestLotto.Chiave, TestLotto.TipoLotto, TestLotto.LottoInterno, TestLotto.LottoEsterno, TestLotto.CodiceProdotto, MagazzinoDestinazione)
                                        If chiaveGiac <= 0 Then
                                            Throw New Exception("er_kGiac_")
                                        End If
                                        KGiacenzaLotto = chiaveGiac
                                    Else
                                        KGiacenzaLotto = GiacLotto.Chiave
                                    End If
                                    Exit For
                                Next
                            Case TelnoVan.TelnoVan.TipoOrdine.OrdineTerzista
                                TipoLottoPerRicerca = FunzioniControlloQualita.TipoLotto.ContoLavoro
                                Dim ArrTestateLotti As ArrayList = Nothing
                                ' A pre-delivery-note row key greater than zero takes precedence
                                ' over the order keys, so lots follow the earlier note rather than
                                ' the subcontracting order.
                                If ChiaveRigaPrebolla > 0 Then
                                    'ho passato la prebolla magari perche sono in trasferimento tra stabilimenti
                                    ArrTestateLotti = FControlloQualita.RecuperaTestateLottiDaOrigine(DBdata, DBdataTran, FunzioniControlloQualita.TipoRiferimentoOrigineLotto.DDTFornitore, ChiaveRigaPrebolla, ChiavePrebolla)
                                Else
                                    'ho passato l'ordine
                                    ArrTestateLotti = FControlloQualita.RecuperaTestateLottiDaOrigine(DBdata, DBdataTran, FunzioniControlloQualita.TipoRiferimentoOrigineLotto.OrdineTerzista, ChiaveRigaOrdine, ChiaveOrdine)
                                End If
                                ' Same first-header-only rule as for purchase orders: an existing
                                ' stock record at the destination is reused, otherwise a new one
                                ' is inserted.
                                If Not ArrTestateLotti Is Nothing Then
                                    For Each TestLotto As FunzioniControlloQualita.TestataLotto In ArrTestateLotti
                                        Dim GiacLotto As FunzioniControlloQualita.GiacenzaLotto = FControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBdata, DBdataTran, TestLotto.Chiave, MagazzinoDestinazione)
                                        If GiacLotto.Chiave <= 0 Then
                                            Dim chiaveGiac As Integer = FControlloQualita.InserisciGiacenzaLotto(DBdata, DBdataTran, TestLotto.Chiave, TestLotto.TipoLotto, TestLotto.LottoInterno, TestLotto.LottoEsterno, TestLotto.CodiceProdotto, MagazzinoDestinazione)
                                            If chiaveGiac <= 0 Then
                                                Throw New Exception("er_kGiac_")
                                            End If
                                            KGiacenzaLotto = chiaveGiac
                                        Else
                                            KGiacenzaLotto = GiacLotto.Chiave
                                        End If
                                        Exit For
                                    Next
                                End If
                        End Select
                        ' Priority order: a linked lot stock record wins. Otherwise, if the flag
                        ' is set, the lot is built from the DDT number and date. If neither
                        ' applies, the row keeps the empty lot defaults from the insert.
                        If KGiacenzaLotto > 0 Then
                            ' A positive ChiaveLotto with LottoFittizio False selects the update
                            ' mode that stores only the key and clears code, dates and type.
                            ' TipoLottoPerRicerca is therefore not written in this call.
                            If Not ModificaInfoLotto_RigaDDTFornitoreInTransito(DBdata, DBdataTran, KRiga, False, "", 0, 0, KGiacenzaLotto, TipoLottoPerRicerca) Then
                                Throw New Exception("ER_ModificaInfoLotto_RigaDDTFornitoreInTransito_" & KRiga)
                            Else
                                lottoInserito = True
                            End If
                        ElseIf InsAutoInfoLottoDaNumDDT Then
                            ' Uses the DDT number as lot code and the DDT date as lot date, with
                            ' expiry 0. The dates are written only if Utility.IsDate accepts them.
                            If Not ModificaInfoLotto_RigaDDTFornitoreInTransito(DBdata, DBdataTran, KRiga, False, NumeroDDT, DataDDT, 0, 0, TipoLottoPerRicerca) Then
                                Throw New Exception("ER_ModificaInfoLotto_RigaDDTFornitoreInTransito_" & KRiga)
                            Else
                                lottoInserito = True
                            End If
                        End If
                    End If
                End If
            End If
            Return KRiga
        Catch ex As Exception
            ' Exceptions from the lot lookups or updates land here too, so a row inserted earlier
            ' in this call remains in the caller's transaction.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Builds one INSERT with literal values and returns the new CHIAVE. It returns 0 when the key
    ''' can't be read back and -1 on an exception or when the insert doesn't affect exactly one row.
    ''' </summary>
    Private Function InserisciRigaDDTFornitoreInTransito_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
        NumeroDDT As String, DataDDT As Integer, Fornitore As String, Causale As String,
        MagazzinoOrigine As String, MagazzinoDestinazione As String, Prodotto As String, UnitaMisura As String,
        Quantita As Double, Prezzo As Decimal, ConfermaPrz As StatoConfermaPrezzo, Valuta As String,
        ChiaveOrdine As Integer, TipoOrdine As TipoOrdine, ChiaveRigaOrdine As Integer, SaldaRigaOrdine As Boolean,
        CodiceCommessa As String, DescProdotto As String,
        TipoRiga As TipoRigaCicloAttivo, VoceDiCosto As String, CentroDiCosto As String,
        kkit As Integer,
        DataconsegnaRichiesta As Integer, DataconsegnaConfermata As Integer, DataAppr As Integer,
        ComportamentoCausale As FunzioniMagazzino.ComportamentoCausale,
        StazioneCommessa As Integer, CreaComponenteInCommessa As FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa,
        ChiavePrebolla As Integer, ChiaveRigaPrebolla As Integer) As Integer
        Try
            ' Utilizzo and ValorizzazioneOrdine rows are always stored with quantity 1, whatever
            ' quantity was passed.
            If TipoRiga = TipoRigaCicloAttivo.Utilizzo OrElse TipoRiga = TipoRigaCicloAttivo.ValorizzazioneOrdine Then
                'se di utilizzo assegno 1 come quantita
                Quantita = 1
            End If
            Dim Sql As String = "INSERT INTO dt_ddtfor_tran (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,NUMERODDT,DATADDT,CODICEFORNITORE,CAUSALE,MAGAZZINOORIGINE,"
            Sql &= "MAGAZZINODESTINAZIONE,PRODOTTO,UM,QUANTITA,PREZZO,PREZZODADEFINIRE,VALUTA,DATACREAZIONE,CHIAVEORDINE,TIPOORDINE,CHIAVERIGAORDINE,SALDARIGAORDINE,CODICECOMMESSA,CODICELOTTO,"
            Sql &= "DATALOTTO,LOTTOFITTIZIO,DATASCADENZALOTTO,CHIAVELOTTO,TIPOLOTTO,DESCPRODOTTO,TIPORIGA,VOCEDICOSTO,CENTRODICOSTO,KKIT,DATACONSEGNARICHIESTA,DATACONSEGNACONFERMATA,DATAAPPR,"
            Sql &= "COMPORTAMENTOCAUSALE,CHIAVESTAZIONE,CREACOMPONENTEINCOMMESSA,CHIAVEPREBOLLA,CHIAVERIGAPREBOLLA)"
            ' The row is written with INUSE 0 and the session ID in USERINUSE; the key read-back
            ' below depends on that session ID. PWDATA takes the database's CURRENT_TIMESTAMP.
            Sql &= " VALUES(0,'" & Login.SessionID & "','',"
            Sql &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            Sql &= "'" & Utility.ValidateString(Login.Azienda, MatchType.AlphaNumeric) & "','',"
            ' The key is computed in the statement as the table's highest CHIAVE plus one, or 1
            ' when the table is empty. For example, existing keys 1 to 41 give 42.
            Sql &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ddtfor_tran AS NEWK),"
            Sql &= "'" & Utility.ValidateString(NumeroDDT, MatchType.AlphaNumeric) & "',"
            Sql &= DataDDT & ","
            Sql &= "'" & Utility.ValidateString(Fornitore, MatchType.AlphaNumeric) & "',"
            Sql &= "'" & Utility.ValidateString(Causale, MatchType.AlphaNumeric) & "',"
            Sql &= "'" & Utility.ValidateString(MagazzinoOrigine, MatchType.AlphaNumeric) & "',"
            Sql &= "'" & Utility.ValidateString(MagazzinoDestinazione, MatchType.AlphaNumeric) & "',"
            Sql &= "'" & Utility.ValidateString(Prodotto, MatchType.AlphaNumeric) & "',"
            Sql &= "'" & Utility.ValidateString(UnitaMisura, MatchType.AlphaNumeric) & "',"
            ' Rounds to 6 decimals and swaps a comma for a point, so a culture that formats 2.5 as
            ' "2,5" still yields the SQL literal 2.5.
            Sql &= Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            Sql &= Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            ' The price confirmation state goes into PREZZODADEFINIRE as its integer enum value.
            Sql &= CInt(ConfermaPrz) & ","
            Sql &= "'" & Utility.ValidateString((Valuta & ""), MatchType.AlphaNumeric) & "',"
            ' DATACREAZIONE is taken from the application server clock as an eight-digit
            ' year-month-day number, not from the database.
            Sql &= Date.Now.ToString("yyyyMMdd") & ","
            Sql &= ChiaveOrdine & ","
            ' Order types map to '', 'A' (purchase) and 'C' (subcontracting).
            Select Case TipoOrdine
                Case TelnoVan.TelnoVan.TipoOrdine.Vuoto : Sql &= "'',"
                Case TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisto : Sql &= "'A',"
                Case TelnoVan.TelnoVan.TipoOrdine.OrdineTerzista : Sql &= "'C',"
            End Select
            Sql &= ChiaveRigaOrdine & ","
            ' Booleans are stored as the text 'true' or 'false', the same form used for
            ' LOTTOFITTIZIO.
            Sql &= "'" & SaldaRigaOrdine.ToString.ToLower & "',"
            ' After the job code come empty lot defaults in column order: CODICELOTTO '',
            ' DATALOTTO 0, LOTTOFITTIZIO 'false', DATASCADENZALOTTO 0, CHIAVELOTTO 0, TIPOLOTTO
            ' ''. ModificaInfoLotto_RigaDDTFornitoreInTransito fills them later.
            Sql &= "'" & Utility.ValidateString(CodiceCommessa, MatchType.AlphaNumeric) & "','',0,'false',0,0,'','" & Utility.ValidateString(DescProdotto, MatchType.AlphaNumeric) & "',"
            Sql &= CInt(TipoRiga) & ","
            ' Cost item and cost centre become "" when Nothing and are trimmed before being
            ' stored.
            Sql &= "'" & Utility.ValidateString((VoceDiCosto & "").Trim, MatchType.AlphaNumeric) & "',"
            Sql &= "'" & Utility.ValidateString((CentroDiCosto & "").Trim, MatchType.AlphaNumeric) & "',"
            Sql &= kkit & ","
            Sql &= DataconsegnaRichiesta & ","
            Sql &= DataconsegnaConfermata & ","
            Sql &= DataAppr & ","
            Sql &= CInt(ComportamentoCausale) & ","
            Sql &= StazioneCommessa & ","
            Sql &= CInt(CreaComponenteInCommessa) & ","
            Sql &= ChiavePrebolla & ","
            Sql &= ChiaveRigaPrebolla & ""
            Sql &= ")"
            Dim cmdInsert As New OdbcCommand(Sql, DBdata, DBdataTran)
            ' Success requires exactly one affected row; anything else throws and returns -1.
            If cmdInsert.ExecuteNonQuery = 1 Then
                Dim K As Integer = 0
                'Prendo l'ID appena inserito
                Sql = "SELECT MAX(CHIAVE) FROM dt_ddtfor_tran WHERE USERINUSE='" & Login.SessionID & "'"
                Dim cmdDiSelect As New OdbcCommand(Sql, DBdata, DBdataTran)
                ' Concatenating with "" turns a null or DBNull result into an empty string,
                ' leaving K at 0.
                Dim risul As String = cmdDiSelect.ExecuteScalar & ""
                If risul <> "" Then
                    K = Integer.Parse(risul)
                End If
                Return K
            Else
                Throw New Exception("er_InserisciRigaDDTFornitoreInTransito_Dati")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Standalone form: opens a connection from Login.DBAziendaString, starts a transaction and
    ''' delegates to the transactional overload. It commits only when that overload returns True. A
    ''' False result is turned into an exception so the Catch block rolls back.
    ''' </summary>
    Public Function ModificaInfoLotto_RigaDDTFornitoreInTransito(Chiave As Integer, LottoFittizio As Boolean, CodiceLotto As String, DataLotto As Integer, DataScadenzaLotto As Integer,
                                   ChiaveLotto As Integer, TipoLotto As FunzioniControlloQualita.TipoLotto) As Boolean
        Dim myCn As New OdbcConnection
        Dim myTr As OdbcTransaction = Nothing
        Try
            myCn.ConnectionString = Login.DBAziendaString
            myCn.Open()
            myTr = myCn.BeginTransaction
            If Not ModificaInfoLotto_RigaDDTFornitoreInTransito(myCn, myTr, Chiave, LottoFittizio, CodiceLotto, DataLotto, DataScadenzaLotto, ChiaveLotto, TipoLotto) Then
                Throw New Exception("er_ModificaRigaDDTFornitoreInTransito")
            Else
                myTr.Commit()
                myCn.Close()

                Return True
            End If
        Catch ex As Exception
            ' myTr is still Nothing if opening the connection or starting the transaction failed,
            ' so there is nothing to roll back.
            If Not myTr Is Nothing Then myTr.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If myCn.State <> ConnectionState.Closed Then myCn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Checks first that the row exists by loading it, then builds an UPDATE in one of three modes.
    ''' It returns True only when exactly one row changes; a missing key or zero affected rows are
    ''' logged and return False.
    ''' </summary>
    Public Function ModificaInfoLotto_RigaDDTFornitoreInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer, LottoFittizio As Boolean, CodiceLotto As String, DataLotto As Integer, DataScadenzaLotto As Integer, ChiaveLotto As Integer, TipoLotto As FunzioniControlloQualita.TipoLotto) As Boolean
        Try
            Dim rig As RigaDDTInTransito = RecuperaRigaDDTFornitoreInTransito(DBdata, DBdataTran, Chiave, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If rig.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaDDTFornitoreInTransito")
            End If

            Dim Sql As String = ""
            Sql = "UPDATE dt_ddtfor_tran SET "
            ' Fictitious-lot mode clears code, dates and lot key and marks the type 'X', ignoring
            ' the other lot arguments.
            If LottoFittizio Then
                Sql &= "LOTTOFITTIZIO='true',CODICELOTTO='',DATALOTTO=0,DATASCADENZALOTTO=0,CHIAVELOTTO=0,TIPOLOTTO='X'"
            ElseIf ChiaveLotto > 0 Then
                Sql &= "LOTTOFITTIZIO='false',CODICELOTTO='',DATALOTTO=0,DATASCADENZALOTTO=0,TIPOLOTTO='',CHIAVELOTTO=" & ChiaveLotto
            Else
                ' Explicit-lot mode writes type, code and dates but doesn't change CHIAVELOTTO, so
                ' a previously stored key remains.
                Sql &= "LOTTOFITTIZIO='false',"
                ' Lot types map to letters A, T, X, N, P and C. A value outside these six adds no
                ' TIPOLOTTO assignment, leaving the stored type as is.
                Select Case TipoLotto
                    Case FunzioniControlloQualita.TipoLotto.Acquisto : Sql &= "TIPOLOTTO='A',"
                    Case FunzioniControlloQualita.TipoLotto.ContoLavoro : Sql &= "TIPOLOTTO='T',"
                    Case FunzioniControlloQualita.TipoLotto.Fittizio : Sql &= "TIPOLOTTO='X',"
                    Case FunzioniControlloQualita.TipoLotto.NessunOrdine : Sql &= "TIPOLOTTO='N',"
                    Case FunzioniControlloQualita.TipoLotto.Produzione : Sql &= "TIPOLOTTO='P',"
                    Case FunzioniControlloQualita.TipoLotto.RicevutoDaCliente : Sql &= "TIPOLOTTO='C',"
                End Select
                Sql &= "CODICELOTTO='" & Utility.ValidateString(CodiceLotto, MatchType.AlphaNumeric) & "'"
                ' Each date is written only when Utility.IsDate accepts the number's string form.
                ' Otherwise the column keeps its current value, which is 0 for a row fresh from
                ' the insert.
                If Utility.IsDate(CStr(DataLotto)) Then
                    Sql &= ",DATALOTTO=" & DataLotto
                End If
                If Utility.IsDate(CStr(DataScadenzaLotto)) Then
                    Sql &= ",DATASCADENZALOTTO=" & DataScadenzaLotto
                End If
            End If
            Sql &= " WHERE CHIAVE=" & Chiave

            Dim cmdUpdate As New OdbcCommand(Sql, DBdata, DBdataTran)

            If cmdUpdate.ExecuteNonQuery = 1 Then
                Return True
            Else
                Throw New Exception("er_ModificaInfoLotto_RigaDDTFornitoreInTransito_" & Chiave)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Standalone form using two connections: myCn carries the transaction for the writes, and
    ''' dbDataRead is a separate connection with no transaction for the lookups. Both are closed on
    ''' success and again in Finally if still open.
    ''' </summary>
    Public Function EliminaRigaDDTFornitoreInTransito(ByVal Chiave As Integer) As Boolean
        Dim myCn As New OdbcConnection
        Dim myTr As OdbcTransaction = Nothing
        Dim dbDataRead As New OdbcConnection
        Try
            myCn.ConnectionString = Login.DBAziendaString
            myCn.Open()
            myTr = myCn.BeginTransaction
            dbDataRead.ConnectionString = Login.DBAziendaString
            dbDataRead.Open()
            If Not EliminaRigaDDTFornitoreInTransito(dbDataRead, myCn, myTr, Chiave) Then
                Throw New Exception("er_EliminaRigaDDTFornitoreInTransito")
            Else
                myTr.Commit()
                myCn.Close()
                dbDataRead.Close()

                Return True
            End If
        Catch ex As Exception
            If Not myTr Is Nothing Then myTr.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If myCn.State <> ConnectionState.Closed Then myCn.Close()
            If dbDataRead.State <> ConnectionState.Closed Then dbDataRead.Close()
        End Try
    End Function
    ''' <summary>
    ''' Loads the row inside the transaction and looks up its purchase causale through dbDataRead. A
    ''' causale with an empty code aborts the delete. The loaded row and causale are then passed to
    ''' the overload that takes them.
    ''' </summary>
    Public Function EliminaRigaDDTFornitoreInTransito(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As Boolean
        Try
            Dim rig As RigaDDTInTransito = RecuperaRigaDDTFornitoreInTransito(DBdata, DBdataTran, Chiave, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If rig.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaDDTFornitoreInTransito")
            End If
            Dim FAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim causAc As FunzioniAnagrafiche.CausaleAcquisto = FAnagrafiche.RecuperaCausaleAcquisto(dbDataRead, rig.Causale)
            If causAc.Codice = "" Then
                Throw New Exception("ER_RecuperaCausaleAcquisto_" & rig.Causale)
            End If
            If Not EliminaRigaDDTFornitoreInTransito(dbDataRead, DBdata, DBdataTran, rig, causAc) Then
                Throw New Exception("er_EliminaRigaDDTFornitoreInTransito")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

End Class
