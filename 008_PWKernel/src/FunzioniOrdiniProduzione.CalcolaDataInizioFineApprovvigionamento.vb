' Works out procurement and need dates on the production calendar table dt_calendar_prz, and
' records an automatic procurement as a request plus a production order row. Each move in days
' goes through a date's PROGRESSIVO in the standard calendar (IMPIANTO empty): it shifts that
' number and reads back the DATA stored at the new progressive, so only days present in the
' calendar are counted. The four CalcolaDataInizioFineApprovvigionamento overloads chain down to
' the last one. The first opens its own connection, the next two load the product's first
' procurement record, and the last walks backwards from the need date. CalcolaDataFabb walks
' forwards from today with the same day and hour rules. Every method logs its exception through
' Utility.LogRecord and reports failure through its return value instead of throwing.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniProduzione

    ''' <summary>
    ''' Creates a request for the order that generated the need, then a production order row for
    ''' procurement that receives the request key as text. Both writes use the caller's connection
    ''' and transaction, so commit or rollback is up to the caller; any failure is logged and
    ''' returned as False.
    ''' </summary>
    Public Function InserisciApprovigionamentoAutomaticoProduttivo(ByRef DBdataRead As Odbc.OdbcConnection, _
                                                           ByRef DBdata As Odbc.OdbcConnection, _
                                                           ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                           ByVal CodiceProdotto As String, _
                                                           ByVal Magazzino As String, _
                                                           ByVal UnitaMisura As String, _
                                                           ByVal Quantita As Double, _
                                                           ByVal LineaProduzione As String, _
                                                           ByVal Reparto As String, _
                                                           ByVal DataConsegnaRichiesta As Integer, _
                                                           ByVal DataInizioProdPrevista As Integer, _
                                                           ByVal DataFineProdPrevista As Integer, _
                                                           ByVal TipoOrdineRichiesta As TipoOrdine, _
                                                           ByVal ChiaveOrdineRichiesta As Integer, _
                                                           ByVal ChiaveRigaOrdineRichiesta As Integer) As Boolean
        Try
            Dim FunzioniRichieste As New FunzioniRichieste(Login)
            Dim ChiaveRichiesta As Integer = 0
            Dim FunzioniOrdiniContoLavoro As FunzioniOrdiniContoLavoro
            Dim RigaOrdineContoLavoro As FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro
            ' Only ContoLavoro and Produzione create a request. For any other order type
            ' ChiaveRichiesta stays 0, and the production row is still inserted with "0" as its
            ' request key.
            Select Case TipoOrdineRichiesta
                Case TipoOrdine.ContoLavoro
                    FunzioniOrdiniContoLavoro = New FunzioniOrdiniContoLavoro(Login)
                    ' The contract-work order row is read inside the caller's transaction because
                    ' its Fornitore is copied onto the request.
                    RigaOrdineContoLavoro = FunzioniOrdiniContoLavoro.RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveRigaOrdineRichiesta, False, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    ChiaveRichiesta = FunzioniRichieste.InserisciRichiestaPerOrdineContoLavoro(DBdata, DBdataTran, CodiceProdotto, UnitaMisura, Quantita, ChiaveOrdineRichiesta, ChiaveRigaOrdineRichiesta, RigaOrdineContoLavoro.Fornitore, "", LineaProduzione, DataConsegnaRichiesta)

                    ' A key of zero or less means no request was written; throwing sends control
                    ' to the Catch, so no production row is inserted after it.
                    If ChiaveRichiesta <= 0 Then
                        Throw New Exception("er_InserisciRichiestaPerOrdineProduzione")
                    End If
                Case TipoOrdine.Produzione
                    ChiaveRichiesta = FunzioniRichieste.InserisciRichiestaPerOrdineProduzione(DBdata, DBdataTran, CodiceProdotto, UnitaMisura, Quantita, ChiaveOrdineRichiesta, "", LineaProduzione, DataConsegnaRichiesta)

                    If ChiaveRichiesta <= 0 Then
                        Throw New Exception("er_InserisciRichiestaPerOrdineProduzione")
                    End If
            End Select

            ' DBdataRead is used only in this call; the two trailing True flags are passed
            ' unchanged.
            Dim Chiave As Integer = InserisciRigaOrdineProduzionePerApprovigionamento(DBdataRead, _
                                                            DBdata, _
                                                            DBdataTran, _
                                                            CodiceProdotto, _
                                                            Magazzino, _
                                                            Quantita, _
                                                            LineaProduzione, _
                                                            DataConsegnaRichiesta, _
                                                            DataInizioProdPrevista, _
                                                            DataFineProdPrevista, _
                                                            CStr(ChiaveRichiesta), _
                                                            True, True)
            If Chiave <= 0 Then
                Throw New Exception("er_InserisciRigaOrdineProduzionePerApprovigionamento")
            End If

            Return True

        Catch ex As Exception
            ' Rows already written before the error stay in the caller's transaction; only the
            ' False result tells the caller to roll back.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone form that opens a private connection from Login.DBAziendaString, runs the
    ''' connection-only overload and closes it. The Finally closes the connection even when opening
    ''' it or the calculation fails.
    ''' </summary>
    Public Function CalcolaDataInizioFineApprovvigionamento(ByVal CodiceProdotto As String, _
                                                            ByVal DataInizioFabbisogno As Integer, _
                                                            ByVal QuantitaApprovvigionamento As Decimal, _
                                                            ByRef DataInizioApprovvigionamento As Integer, _
                                                            ByRef DataFineApprovvigionamento As Integer, _
                                                            ByVal CalcolaAnticipo As Boolean) As Boolean
        Dim dbData As Odbc.OdbcConnection = New Odbc.OdbcConnection
        Try
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()
            ' The result dates reach the caller through the ByRef parameters, which the inner
            ' overloads fill in.
            If CalcolaDataInizioFineApprovvigionamento(dbData, CodiceProdotto, DataInizioFabbisogno, QuantitaApprovvigionamento, DataInizioApprovvigionamento, DataFineApprovvigionamento, CalcolaAnticipo) = False Then _
                Throw New Exception("er_CalcolaDataInizioFineApprovvigionamento")
            dbData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not dbData.State = ConnectionState.Closed Then
                dbData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads the product's procurement records outside any transaction and passes the first one to
    ''' the core overload. A product with no records, or whose first record has Chiave of zero or
    ''' less, ends in a logged error and False.
    ''' </summary>
    Public Function CalcolaDataInizioFineApprovvigionamento(ByRef dbData As Odbc.OdbcConnection, _
                                                            ByVal CodiceProdotto As String, _
                                                            ByVal DataInizioFabbisogno As Integer, _
                                                            ByVal QuantitaApprovvigionamento As Decimal, _
                                                            ByRef DataInizioApprovvigionamento As Integer, _
                                                            ByRef DataFineApprovvigionamento As Integer, _
                                                            ByVal CalcolaAnticipo As Boolean) As Boolean
        Try
            'Recupero i dati di approvvigionamento del prodotto
            Dim FunzioniProdotti As New FunzioniProdotti(Login)
            Dim dtApprovvigionamento As ArrayList = FunzioniProdotti.RecuperaApprovigionamentiProdotto(dbData, Nothing, CodiceProdotto)
            If dtApprovvigionamento.Count = 0 Then
                Throw New Exception("er_RecuperaApprovigionamentiProdotto_" & CodiceProdotto)
            End If
            ' Only the record at index 0 is used, however many are returned.
            Dim ApprovigionamentoProdotto As FunzioniProdotti.ApprovigionamentoProdotto = CType(dtApprovvigionamento(0), FunzioniProdotti.ApprovigionamentoProdotto)
            If ApprovigionamentoProdotto.Chiave <= 0 Then
                Throw New Exception("er_ApprovigionamentoProdotto")
            End If
            If CalcolaDataInizioFineApprovvigionamento(dbData, Nothing, CodiceProdotto, DataInizioFabbisogno, QuantitaApprovvigionamento, DataInizioApprovvigionamento, DataFineApprovvigionamento, CalcolaAnticipo, ApprovigionamentoProdotto) = False Then _
                Throw New Exception("er_CalcolaDataInizioFineApprovvigionamento")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same as the connection-only form, but the record lookup and the core calculation both run
    ''' inside dbDataTran; CalcolaAnticipo defaults to True.
    ''' </summary>
    Public Function CalcolaDataInizioFineApprovvigionamento(ByRef dbData As Odbc.OdbcConnection, _
                                                            ByRef dbDataTran As Odbc.OdbcTransaction, _
                                                            ByVal CodiceProdotto As String, _
                                                            ByVal DataInizioFabbisogno As Integer, _
                                                            ByVal QuantitaApprovvigionamento As Decimal, _
                                                            ByRef DataInizioApprovvigionamento As Integer, _
                                                            ByRef DataFineApprovvigionamento As Integer, _
                                                            Optional ByVal CalcolaAnticipo As Boolean = True) As Boolean
        Try
            'Recupero i dati di approvvigionamento del prodotto
            Dim FunzioniProdotti As New FunzioniProdotti(Login)
            Dim dtApprovvigionamento As ArrayList = FunzioniProdotti.RecuperaApprovigionamentiProdotto(dbData, dbDataTran, CodiceProdotto)
            If dtApprovvigionamento.Count = 0 Then
                Throw New Exception("er_RecuperaApprovigionamentiProdotto_" & CodiceProdotto)
            End If
            Dim ApprovigionamentoProdotto As FunzioniProdotti.ApprovigionamentoProdotto = CType(dtApprovvigionamento(0), FunzioniProdotti.ApprovigionamentoProdotto)
            If ApprovigionamentoProdotto.Chiave <= 0 Then
                Throw New Exception("er_ApprovigionamentoProdotto")
            End If
            If CalcolaDataInizioFineApprovvigionamento(dbData, dbDataTran, CodiceProdotto, DataInizioFabbisogno, QuantitaApprovvigionamento, DataInizioApprovvigionamento, DataFineApprovvigionamento, CalcolaAnticipo, ApprovigionamentoProdotto) = False Then _
                Throw New Exception("er_CalcolaDataInizioFineApprovvigionamento")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Computes the procurement window backwards from the need date. The end is the need date less
    ''' the order lead days. The start is found by walking back from the end through the working
    ''' hours of the routing phases or, failing that, through the standard-lot hours followed by
    ''' fixed production and delivery days.
    ''' </summary>
    Public Function CalcolaDataInizioFineApprovvigionamento(ByRef dbData As Odbc.OdbcConnection, _
                                                            ByRef dbDataTran As Odbc.OdbcTransaction, _
                                                            ByVal CodiceProdotto As String, _
                                                            ByVal DataInizioFabbisogno As Integer, _
                                                            ByVal QuantitaApprovvigionamento As Decimal, _
                                                            ByRef DataInizioApprovvigionamento As Integer, _
                                                            ByRef DataFineApprovvigionamento As Integer, _
                                                            ByVal CalcolaAnticipo As Boolean, _
                                                            ByVal Approvvigionamento As FunzioniProdotti.ApprovigionamentoProdotto) As Boolean
        Try
            Dim Sql As String = ""
            Dim cmdSql As Odbc.OdbcCommand = Nothing
            Dim NProgrDataInizioFabb As Integer
            Dim NProgrDataInizioApp As Integer
            If Approvvigionamento.Chiave <= 0 Then
                Throw New Exception("er_Approvvigionamento")
            End If
            ' A zero need date means today, written as a yyyyMMdd integer like the DATA column.
            If DataInizioFabbisogno = 0 Then DataInizioFabbisogno = CInt(Date.Today.ToString("yyyyMMdd"))
            Sql = "SELECT PROGRESSIVO FROM dt_calendar_prz WHERE IMPIANTO='' AND DATA=" & DataInizioFabbisogno
            If dbDataTran Is Nothing Then
                cmdSql = New Odbc.OdbcCommand(Sql, dbData)
            Else
                cmdSql = New Odbc.OdbcCommand(Sql, dbData, dbDataTran)
            End If
            ' A date missing from the standard calendar gives a Nothing scalar, which the implicit
            ' conversion turns into 0.
            NProgrDataInizioFabb = cmdSql.ExecuteScalar
            NProgrDataInizioApp = NProgrDataInizioFabb
            ' Example: a need date at progressive 500 with GiorniAnticipoOrdine 3 gives
            ' progressive 497, whose DATA becomes the end date. With CalcolaAnticipo False, the
            ' end is the need date's own calendar DATA.
            If CalcolaAnticipo Then
                NProgrDataInizioApp = NProgrDataInizioFabb - Approvvigionamento.GiorniAnticipoOrdine
            End If
            Sql = "SELECT DATA FROM dt_calendar_prz WHERE IMPIANTO='' AND PROGRESSIVO=" & NProgrDataInizioApp
            If dbDataTran Is Nothing Then
                cmdSql = New Odbc.OdbcCommand(Sql, dbData)
            Else
                cmdSql = New Odbc.OdbcCommand(Sql, dbData, dbDataTran)
            End If
            DataFineApprovvigionamento = CInt(cmdSql.ExecuteScalar)

            ' The routing branch needs the company parameter to be present and parse as True, and
            ' the product to be produced internally. Boolean.Parse throws on any other text, which
            ' ends the call with False.
            If Login.ParametriAziendali.ContainsKey("UTILIZZATEMPICICLOXCALCOLOMRP") AndAlso _
                     Boolean.Parse(CStr(Login.ParametriAziendali("UTILIZZATEMPICICLOXCALCOLOMRP"))) = True AndAlso _
                     Approvvigionamento.TipoApprovigionamento = FunzioniProdotti.TipologiaApprovigionamentoProdotto.ProduzioneInterna Then

                'CALCOLO I TEMPI NECESSARI
                Dim FunzioniCicliProduzione As New FunzioniCicliProduzione(Login)

                ' Each phase walks back from the start reached by the previous phase, so phases
                ' are chained in the order RecuperaCicloProdotto returns them with "DESC".
                DataInizioApprovvigionamento = DataFineApprovvigionamento

                Dim TempoRichiesto As Decimal
                Dim DaImputare As Decimal
                Dim CicloProduzione As ArrayList = FunzioniCicliProduzione.RecuperaCicloProdotto(dbData, dbDataTran, CodiceProdotto, "DESC")
                For Each FaseCicloProduzione As FunzioniCicliProduzione.FaseCicloProduzione In CicloProduzione

                    TempoRichiesto = FaseCicloProduzione.TempoAttrezzaggio
                    ' Phase hours are the setup time once, plus machine and labour time scaled
                    ' from QuantitaBase to the quantity, less the overlap time. Example: setup 1,
                    ' machine 2 per base 10, labour 0, overlap 0 and quantity 50 give 1 + 0.2 × 50
                    ' = 11 hours.
                    TempoRichiesto += (FaseCicloProduzione.TempoMacchina / FaseCicloProduzione.QuantitaBase) * QuantitaApprovvigionamento
                    TempoRichiesto += (FaseCicloProduzione.TempoManodopera / FaseCicloProduzione.QuantitaBase) * QuantitaApprovvigionamento
                    TempoRichiesto -= (FaseCicloProduzione.TempoSovrapposizione / FaseCicloProduzione.QuantitaBase) * QuantitaApprovvigionamento

                    'gestione orario di lavoro in giornte libere
                    DaImputare = TempoRichiesto
                    Dim ImputatoSuCalendario As Boolean = False
                    ' A phase with a work centre uses that centre's working days. If the centre
                    ' has no such days at or before the start, the standard calendar below is used
                    ' instead.
                    If Trim(FaseCicloProduzione.CentroDiLavoro) <> "" Then
                        'RECUPERO LE ORE DAL CALENDARIO DEL CENTRO DI LAVORO SE NON CI SONO RECUPERO QUELLE DEL CALENDARIO "STANDARD"
                        Sql = "SELECT DATA, ORELAVORATIVE FROM dt_calendar_prz WHERE IMPIANTO=? AND TIPOGIORNO='L' AND ORELAVORATIVE>0 AND DATA<=" & DataInizioApprovvigionamento
                        Sql += " ORDER BY DATA DESC"
                        If dbDataTran Is Nothing Then
                            cmdSql = New Odbc.OdbcCommand(Sql, dbData)
                        Else
                            cmdSql = New Odbc.OdbcCommand(Sql, dbData, dbDataTran)
                        End If
                        ' The work centre is bound to the ? placeholder, while the date is
                        ' concatenated as an integer.
                        cmdSql.Parameters.AddWithValue("@IMPIANTO", FaseCicloProduzione.CentroDiLavoro)
                        Dim AdpSql As New Odbc.OdbcDataAdapter(cmdSql)
                        Dim DataTable As New DataTable
                        AdpSql.Fill(DataTable)
                        ' Days are consumed newest first. With 11 hours and 8-hour days, the first
                        ' day leaves 3 and the second reaches -5, so the second day becomes the
                        ' new start. If the rows run out before the hours do, the start stays
                        ' where it was.
                        For Each DataRow As DataRow In DataTable.Rows
                            ' The flag is set on the first row, so any centre row at all keeps the
                            ' standard calendar out, even if the centre has too few hours.
                            ImputatoSuCalendario = True
                            DaImputare -= DataRow("ORELAVORATIVE")
                            If DaImputare <= 0 Then
                                'TROVATO!
                                DataInizioApprovvigionamento = DataRow("DATA")
                                Exit For
                            End If
                        Next
                    End If
                    ' Reached when the phase has no work centre or its calendar returned no rows.
                    ' Here TempoRichiesto itself is consumed, because DaImputare was only a copy
                    ' used for the centre pass.
                    If ImputatoSuCalendario = False Then
                        'RECUPERO LE ORE DAL CALENDARIO "STANDARD"
                        Sql = "SELECT DATA, ORELAVORATIVE FROM dt_calendar_prz WHERE IMPIANTO='' AND TIPOGIORNO='L' AND ORELAVORATIVE>0 AND DATA<=" & DataInizioApprovvigionamento
                        Sql += " ORDER BY DATA DESC"
                        If dbDataTran Is Nothing Then
                            cmdSql = New Odbc.OdbcCommand(Sql, dbData)
                        Else
                            cmdSql = New Odbc.OdbcCommand(Sql, dbData, dbDataTran)
                        End If
                        Dim AdpSql As New Odbc.OdbcDataAdapter(cmdSql)
                        Dim DataTable As New DataTable
                        AdpSql.Fill(DataTable)
                        For Each DataRow As DataRow In DataTable.Rows
                            TempoRichiesto -= DataRow("ORELAVORATIVE")
                            If TempoRichiesto <= 0 Then
                                'TROVATO!
                                DataInizioApprovvigionamento = DataRow("DATA")
                                Exit For
                            End If
                        Next
                    End If
                Next
            Else
                ' Without the routing, an end date of 0, as left by a need date missing from the
                ' calendar, is replaced by today.
                If DataFineApprovvigionamento = 0 Then DataFineApprovvigionamento = CInt(Date.Now.ToString("yyyyMMdd"))
                DataInizioApprovvigionamento = DataFineApprovvigionamento

                Dim TempoRichiesto As Decimal
                ' Standard-lot time scales linearly: 16 hours per lot of 100 and a quantity of 50
                ' give 8 hours. If either value is zero or less, no hours are taken off.
                If Approvvigionamento.TempoProdLottoStandard > 0 AndAlso Approvvigionamento.LottoStandard > 0 Then
                    TempoRichiesto = Approvvigionamento.TempoProdLottoStandard / Approvvigionamento.LottoStandard * QuantitaApprovvigionamento
                    Sql = "SELECT DATA, ORELAVORATIVE FROM dt_calendar_prz WHERE IMPIANTO='' AND TIPOGIORNO='L' AND ORELAVORATIVE>0 AND DATA<=" & DataInizioApprovvigionamento
                    Sql += " ORDER BY DATA DESC"
                    If dbDataTran Is Nothing Then
                        cmdSql = New Odbc.OdbcCommand(Sql, dbData)
                    Else
                        cmdSql = New Odbc.OdbcCommand(Sql, dbData, dbDataTran)
                    End If
                    Dim AdpSql As New Odbc.OdbcDataAdapter(cmdSql)
                    Dim DataTable As New DataTable
                    AdpSql.Fill(DataTable)
                    ' Walks back through standard working days, newest first, until the hours are
                    ' used up. The day that does it becomes the start; if the rows run out first,
                    ' the start keeps the end date.
                    For Each DataRow As DataRow In DataTable.Rows
                        TempoRichiesto -= DataRow("ORELAVORATIVE")
                        If TempoRichiesto <= 0 Then
                            'TROVATO!
                            DataInizioApprovvigionamento = DataRow("DATA")
                            Exit For
                        End If
                    Next
                End If

                ' Fixed production days, then delivery days, are each taken off in calendar
                ' progressives from the start found so far; the routing branch applies neither.
                ' Example: a start at progressive 490 with GiorniFissiProduzione 2 and
                ' TempiDiConsegna 5 ends at progressive 483.
                If Approvvigionamento.GiorniFissiProduzione > 0 Then
                    Sql = "SELECT PROGRESSIVO FROM dt_calendar_prz WHERE IMPIANTO='' AND DATA=" & DataInizioApprovvigionamento
                    If dbDataTran Is Nothing Then
                        cmdSql = New Odbc.OdbcCommand(Sql, dbData)
                    Else
                        cmdSql = New Odbc.OdbcCommand(Sql, dbData, dbDataTran)
                    End If
                    NProgrDataInizioApp = cmdSql.ExecuteScalar
                    NProgrDataInizioApp -= Approvvigionamento.GiorniFissiProduzione
                    Sql = "SELECT DATA FROM dt_calendar_prz WHERE IMPIANTO='' AND PROGRESSIVO=" & NProgrDataInizioApp
                    If dbDataTran Is Nothing Then
                        cmdSql = New Odbc.OdbcCommand(Sql, dbData)
                    Else
                        cmdSql = New Odbc.OdbcCommand(Sql, dbData, dbDataTran)
                    End If
                    ' Implicit conversion; a progressive with no calendar row gives Nothing, and
                    ' so a start of 0.
                    DataInizioApprovvigionamento = cmdSql.ExecuteScalar
                End If

                If Approvvigionamento.TempiDiConsegna > 0 Then
                    Sql = "SELECT PROGRESSIVO FROM dt_calendar_prz WHERE IMPIANTO='' AND DATA=" & DataInizioApprovvigionamento
                    If dbDataTran Is Nothing Then
                        cmdSql = New Odbc.OdbcCommand(Sql, dbData)
                    Else
                        cmdSql = New Odbc.OdbcCommand(Sql, dbData, dbDataTran)
                    End If
                    NProgrDataInizioApp = cmdSql.ExecuteScalar
                    NProgrDataInizioApp -= Approvvigionamento.TempiDiConsegna
                    Sql = "SELECT DATA FROM dt_calendar_prz WHERE IMPIANTO='' AND PROGRESSIVO=" & NProgrDataInizioApp
                    If dbDataTran Is Nothing Then
                        cmdSql = New Odbc.OdbcCommand(Sql, dbData)
                    Else
                        cmdSql = New Odbc.OdbcCommand(Sql, dbData, dbDataTran)
                    End If
                    DataInizioApprovvigionamento = cmdSql.ExecuteScalar
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Computes the earliest need date reachable if procurement starts today, moving forward. It
    ''' adds lead, fixed production and delivery days to today's progressive, then moves forward
    ''' through working hours. Returns the DATA found at the final progressive, or 0 after a logged
    ''' error.
    ''' </summary>
    Public Function CalcolaDataFabb(ByRef dbDataRead As Odbc.OdbcConnection, _
                                    ByVal CodiceProdotto As String, _
                                    ByVal QuantitaApprovvigionamento As Decimal, _
                                    ByVal CalcolaAnticipo As Boolean, _
                                    ByVal Approvvigionamento As FunzioniProdotti.ApprovigionamentoProdotto) As Integer
        Try
            ' Today is only the starting point; both branches replace it with a calendar lookup.
            Dim DataFabbisogno As Integer = CInt(Date.Now.ToString("yyyyMMdd"))
            Dim Sql As String = ""
            Dim cmdSql As Odbc.OdbcCommand = Nothing
            Dim ProgressivoData As Integer

            If Login.ParametriAziendali.ContainsKey("UTILIZZATEMPICICLOXCALCOLOMRP") AndAlso _
                     Boolean.Parse(CStr(Login.ParametriAziendali("UTILIZZATEMPICICLOXCALCOLOMRP"))) = True AndAlso _
                     Approvvigionamento.TipoApprovigionamento = FunzioniProdotti.TipologiaApprovigionamentoProdotto.ProduzioneInterna Then

                Sql = "SELECT PROGRESSIVO FROM dt_calendar_prz WHERE IMPIANTO='' AND DATA=" & DataFabbisogno
                cmdSql = New Odbc.OdbcCommand(Sql, dbDataRead)
                ProgressivoData = cmdSql.ExecuteScalar
                ' Example: today at progressive 1000 with GiorniAnticipoOrdine 2,
                ' GiorniFissiProduzione 3 and TempiDiConsegna 5 gives progressive 1010 before any
                ' production hours; without CalcolaAnticipo it is 1008.
                If CalcolaAnticipo Then
                    ProgressivoData += Approvvigionamento.GiorniAnticipoOrdine
                End If
                ProgressivoData += Approvvigionamento.GiorniFissiProduzione
                ProgressivoData += Approvvigionamento.TempiDiConsegna

                'CALCOLO I TEMPI NECESSARI
                Dim FunzioniCicliProduzione As New FunzioniCicliProduzione(Login)

                Dim TempoRichiesto As Decimal
                Dim DaImputare As Decimal
                ' This call takes no transaction and reads the phases on dbDataRead alone, in the
                ' same "DESC" order as the backward calculation.
                Dim CicloProduzione As ArrayList = FunzioniCicliProduzione.RecuperaCicloProdotto(dbDataRead, CodiceProdotto, "DESC")
                For Each FaseCicloProduzione As FunzioniCicliProduzione.FaseCicloProduzione In CicloProduzione

                    TempoRichiesto = FaseCicloProduzione.TempoAttrezzaggio
                    TempoRichiesto += (FaseCicloProduzione.TempoMacchina / FaseCicloProduzione.QuantitaBase) * QuantitaApprovvigionamento
                    TempoRichiesto += (FaseCicloProduzione.TempoManodopera / FaseCicloProduzione.QuantitaBase) * QuantitaApprovvigionamento
                    TempoRichiesto -= (FaseCicloProduzione.TempoSovrapposizione / FaseCicloProduzione.QuantitaBase) * QuantitaApprovvigionamento

                    'gestione orario di lavoro in giornte libere
                    DaImputare = TempoRichiesto
                    Dim ImputatoSuCalendario As Boolean = False
                    If Trim(FaseCicloProduzione.CentroDiLavoro) <> "" Then
                        'RECUPERO LE ORE DAL CALENDARIO DEL CENTRO DI LAVORO SE NON CI SONO RECUPERO QUELLE DEL CALENDARIO "STANDARD"
                        Sql = "SELECT DATA, ORELAVORATIVE, PROGRESSIVO FROM dt_calendar_prz WHERE IMPIANTO=? AND TIPOGIORNO='L' AND ORELAVORATIVE>0 AND  PROGRESSIVO>=" & ProgressivoData
                        Sql += " ORDER BY PROGRESSIVO"
                        cmdSql = New Odbc.OdbcCommand(Sql, dbDataRead)
                        cmdSql.Parameters.AddWithValue("@IMPIANTO", FaseCicloProduzione.CentroDiLavoro)
                        Dim AdpSql As New Odbc.OdbcDataAdapter(cmdSql)
                        Dim DataTable As New DataTable
                        AdpSql.Fill(DataTable)
                        ' Example: 11 hours, with 8-hour rows at progressives 1010 and 1011, bring
                        ' the balance to -5, so 1011 becomes the progressive for the next phase.
                        ' If the rows run out, the progressive is left unchanged.
                        For Each DataRow As DataRow In DataTable.Rows
                            ImputatoSuCalendario = True
                            DaImputare -= DataRow("ORELAVORATIVE")
                            If DaImputare <= 0 Then
                                'TROVATO!
                                ProgressivoData = DataRow("PROGRESSIVO")
                                Exit For
                            End If
                        Next
                    End If
                    ' Reached when the phase has no work centre or its calendar returned no rows;
                    ' TempoRichiesto is consumed directly on the standard calendar.
                    If ImputatoSuCalendario = False Then
                        'RECUPERO LE ORE DAL CALENDARIO "STANDARD"
                        Sql = "SELECT DATA, ORELAVORATIVE, PROGRESSIVO FROM dt_calendar_prz WHERE IMPIANTO='' AND TIPOGIORNO='L' AND ORELAVORATIVE>0 AND  PROGRESSIVO>=" & ProgressivoData
                        Sql += " ORDER BY PROGRESSIVO"
                        cmdSql = New Odbc.OdbcCommand(Sql, dbDataRead)
                        Dim AdpSql As New Odbc.OdbcDataAdapter(cmdSql)
                        Dim DataTable As New DataTable
                        AdpSql.Fill(DataTable)
                        For Each DataRow As DataRow In DataTable.Rows
                            TempoRichiesto -= DataRow("ORELAVORATIVE")
                            If TempoRichiesto <= 0 Then
                                'TROVATO!
                                ProgressivoData = DataRow("PROGRESSIVO")
                                Exit For
                            End If
                        Next
                    End If
                Next
                ' The final progressive is turned back into a date through the standard calendar,
                ' even when it was taken from a work centre's rows.
                Sql = "SELECT DATA FROM dt_calendar_prz WHERE IMPIANTO='' AND PROGRESSIVO=" & ProgressivoData
                cmdSql = New Odbc.OdbcCommand(Sql, dbDataRead)

                DataFabbisogno = CInt(cmdSql.ExecuteScalar())
            Else
                Sql = "SELECT PROGRESSIVO FROM dt_calendar_prz WHERE IMPIANTO='' AND DATA=" & DataFabbisogno
                cmdSql = New Odbc.OdbcCommand(Sql, dbDataRead)
                ProgressivoData = cmdSql.ExecuteScalar
                If CalcolaAnticipo Then
                    ProgressivoData += Approvvigionamento.GiorniAnticipoOrdine
                End If
                ProgressivoData += Approvvigionamento.GiorniFissiProduzione
                ProgressivoData += Approvvigionamento.TempiDiConsegna

                ' Same linear scaling of the standard lot as the backward calculation, but the
                ' hours are consumed forward from the progressive reached after the day offsets.
                If Approvvigionamento.TempoProdLottoStandard > 0 AndAlso Approvvigionamento.LottoStandard > 0 Then
                    Dim TempoRichiesto As Decimal
                    TempoRichiesto = Approvvigionamento.TempoProdLottoStandard / Approvvigionamento.LottoStandard * QuantitaApprovvigionamento
                    Sql = "SELECT DATA, ORELAVORATIVE, PROGRESSIVO FROM dt_calendar_prz WHERE IMPIANTO='' AND TIPOGIORNO='L' AND ORELAVORATIVE>0 AND PROGRESSIVO>=" & ProgressivoData
                    Sql += " ORDER BY PROGRESSIVO"
                    cmdSql = New Odbc.OdbcCommand(Sql, dbDataRead)
                    Dim AdpSql As New Odbc.OdbcDataAdapter(cmdSql)
                    Dim DataTable As New DataTable
                    AdpSql.Fill(DataTable)
                    For Each DataRow As DataRow In DataTable.Rows
                        TempoRichiesto -= DataRow("ORELAVORATIVE")
                        If TempoRichiesto <= 0 Then
                            'TROVATO!
                            ProgressivoData = DataRow("PROGRESSIVO")
                            Exit For
                        End If
                    Next
                End If
                ' When no lot time applies, this is simply the date at today's progressive plus
                ' the day offsets.
                Sql = "SELECT DATA FROM dt_calendar_prz WHERE IMPIANTO='' AND PROGRESSIVO=" & ProgressivoData
                cmdSql = New Odbc.OdbcCommand(Sql, dbDataRead)

                DataFabbisogno = CInt(cmdSql.ExecuteScalar())
            End If

            Return DataFabbisogno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing converts to 0 for the Integer return, so callers see 0 on failure.
            Return Nothing
        End Try

    End Function

End Class
