' Computes simulated monthly balance movements for a set of accounts from pending vl_ratris rows,
' and writes nothing back. CalcolaSimulazioneIndiciRatRis makes two passes. It reads TIPO 0 rows
' forward from their start month and TIPO 1 rows backward from the month before their end date.
' Each row's company-currency amount is added to SaldoConto objects keyed by year and account,
' both for the row's own account and for one of four default counterpart accounts. The queries run
' on the caller's connection and transaction, while account and exchange-rate lookups use a second
' connection that the method opens and closes in Finally. The CalcolaHashSimulazioneRatRis
' overloads chain from opening a connection, to loading the default-account table, to the overload
' that takes it, and each level logs errors and returns Nothing.
Imports System.io
Imports System.Data.Odbc
Imports System.Globalization
Imports TelnoVan
Imports System.Drawing
Imports Siberix.ReportWriter
Imports PWKernel.FunzioniPNRitenute
Imports System.Linq
Imports TelnoVan.Extensions

Partial Public Class FunzioniContabilita

#Region "Simulazione Ratei Risconti"

    ''' <summary>
    ''' Returns one SaldoConto per year and account touched, or an empty list when CodConti is
    ''' empty. It returns Nothing after logging when any step throws, such as an unknown account, a
    ''' failed journal lookup, a DBNull amount or a zero exchange rate. AnnoInizioSrc limits only
    ''' the TIPO 1 rows, while AnnoFineSrc limits both passes and fixes the rate date.
    ''' </summary>
    Public Function CalcolaSimulazioneIndiciRatRis(ByRef DBData As OdbcConnection, ByRef DbdataTran As OdbcTransaction, ByVal CodConti As HashSet(Of String), ByVal AnnoInizioSrc As Integer, ByVal AnnoFineSrc As Integer, ByVal HashValoriDefConta As Hashtable) As List(Of SaldoConto)

        ' Separate connection for RecuperaConto and CambioValuta, so these lookups run outside the
        ' caller's transaction on DBData.
        Dim DBIndici As New OdbcConnection
        Try

            DBIndici.ConnectionString = Login.DBAziendaString
            DBIndici.Open()

            Dim SaldiConti As New List(Of SaldoConto)

            ' Returning here avoids sending a query with an empty IN list; the Finally block still
            ' closes DBIndici.
            If CodConti.Count <= 0 Then Return SaldiConti

            Dim FunzioniAnagraficheCoge As New FunzioniAnagraficheCoge(Login)
            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)


            ' A missing or blank entry leaves a default code empty, and the loops below then still
            ' build balances under keys such as "2024_" with an empty CodConto.
            Dim ContoDefRateoAtt As String = ""
            Dim ContoDefRateoPas As String = ""
            Dim ContoDefRiscAtt As String = ""
            Dim ContoDefRiscPas As String = ""
            If HashValoriDefConta.ContainsKey("CONTODEFRATEOATT") Then
                If (HashValoriDefConta("CONTODEFRATEOATT") & "").trim <> "" Then ContoDefRateoAtt = (HashValoriDefConta("CONTODEFRATEOATT") & "").Trim
            End If
            If HashValoriDefConta.ContainsKey("CONTODEFRATEOPAS") Then
                If (HashValoriDefConta("CONTODEFRATEOPAS") & "").trim <> "" Then ContoDefRateoPas = (HashValoriDefConta("CONTODEFRATEOPAS") & "").Trim
            End If
            If HashValoriDefConta.ContainsKey("CONTODEFRISCATT") Then
                If (HashValoriDefConta("CONTODEFRISCATT") & "").trim <> "" Then ContoDefRiscAtt = (HashValoriDefConta("CONTODEFRISCATT") & "").Trim
            End If
            If HashValoriDefConta.ContainsKey("CONTODEFRISCPAS") Then
                If (HashValoriDefConta("CONTODEFRISCPAS") & "").trim <> "" Then ContoDefRiscPas = (HashValoriDefConta("CONTODEFRISCPAS") & "").Trim
            End If

            Dim MeseInizioSrc As Integer = 0
            ' December 31 of the end year, used only as the exchange-rate date; a year that does
            ' not fit yyyyMMdd makes ParseExact throw and ends in the Catch.
            Dim DataFineSrc As Date = Date.ParseExact(AnnoFineSrc & "1231", "yyyyMMdd", New DateTimeFormatInfo)

            Dim CambioValutaDaValutaRegistrazioneAVutaAzienda As New Dictionary(Of String, Decimal)
            Dim Cambio As Decimal = 0
            Dim ValutaReg As String = ""

            Dim HashRecuperaConto As New Dictionary(Of String, PWKernel.FunzioniAnagraficheCoge.Conto)
            Dim RecConto As FunzioniAnagraficheCoge.Conto = Nothing
            Dim Conto As String
            Dim ImportoTot As Decimal = 0

            ' Shared by both passes, so TIPO 0 and TIPO 1 amounts for the same year and account
            ' accumulate in one SaldoConto. Keys are the year, an underscore and the account code,
            ' such as "2024_6010".
            Dim HashValoriSaldiOriginali As New Dictionary(Of String, SaldoConto)

            ' MAXDATA is the latest DATAINICOMP among the rows that pass the WHERE filter and
            ' share a KRATRIS, and it becomes the end of each row's month range. Rows with a blank
            ' DITTA match every company.
            Dim SQldaContabilizzare As String = "SELECT CONTO,DATAINICOMP,DATAFINECOMP,VALUTA,IMPORTO,MAX(vl_ratris.DATAINICOMP) OVER (PARTITION BY vl_ratris.KRATRIS) AS MAXDATA from vl_ratris WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            SQldaContabilizzare &= " AND TIPO=" & 0
            SQldaContabilizzare &= " AND AVANZCONTABILIZ<>" & 2
            ' Dates are compared as yyyyMMdd values, so an end year of 2024 keeps rows whose
            ' DATAFINECOMP is at most 20241231.
            SQldaContabilizzare &= " AND DATAFINECOMP<=" & AnnoFineSrc & "1231"
            SQldaContabilizzare &= " AND CONTO IN (" & String.Join(",", CodConti.Select(Function(CodiceConto) "?")) & ")"

            Dim CmdSQLDaContabilizzare As New OdbcCommand(SQldaContabilizzare, DBData, DbdataTran)
            ' ODBC binds parameters by position, not by name, so DITTA must come first and the
            ' account codes must follow in the same HashSet order used to build the placeholders.
            CmdSQLDaContabilizzare.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            For Each CodiceConto As String In CodConti
                CmdSQLDaContabilizzare.Parameters.AddWithValue("@CONTO", CodiceConto & "")
            Next
            Dim DaSQLDaContabilizzare As New OdbcDataAdapter(CmdSQLDaContabilizzare)
            Dim DtSQLDaContabilizzare As New DataTable
            DaSQLDaContabilizzare.Fill(DtSQLDaContabilizzare)

            Dim DrSQLDaContabilizzare As IEnumerator(Of DataRow) = DtSQLDaContabilizzare.Rows.GetEnumerator()

            While DrSQLDaContabilizzare.MoveNext

                ' Rows with a blank account are skipped before the amount is read.
                If Not (DrSQLDaContabilizzare.Current("CONTO") & "").trim <> "" Then Continue While

                ImportoTot = CType(DrSQLDaContabilizzare.Current("IMPORTO"), Decimal)
                ' Zero amounts are skipped so they create no balances; a DBNull IMPORTO makes
                ' CType throw and aborts the run.
                If ImportoTot = 0 Then Continue While

                Dim DataInizioFromDB As Integer = CInt(DrSQLDaContabilizzare.Current("DATAINICOMP").ToString.Substring(0, 4))

                Conto = (DrSQLDaContabilizzare.Current("CONTO") & "").trim
                Dim SaldoContoRatei As SaldoConto = Nothing
                Dim SaldoContoRateiCDR As SaldoConto = Nothing
                Dim SaldoContoRisconti As SaldoConto = Nothing

                ' Each account is read once per run and cached, and the cache is shared with the
                ' second pass.
                If Not HashRecuperaConto.ContainsKey((DrSQLDaContabilizzare.Current("CONTO") & "").trim) Then
                    HashRecuperaConto.Add((DrSQLDaContabilizzare.Current("CONTO") & "").trim, FunzioniAnagraficheCoge.RecuperaConto(DBIndici, (DrSQLDaContabilizzare.Current("CONTO") & "").trim, False))
                End If
                RecConto = HashRecuperaConto((DrSQLDaContabilizzare.Current("CONTO") & "").trim)
                ' An empty Codice from RecuperaConto is treated as an unknown account, and the
                ' exception message carries the code.
                If (RecConto.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaConto_" & (DrSQLDaContabilizzare.Current("CONTO") & "").trim)


                If Login.ValutaAzienda <> (DrSQLDaContabilizzare.Current("VALUTA") & "").trim Then
                    ' The rate is the one for 31 December of the end year, not for the row's
                    ' dates, so runs on different days give the same totals. Cambio carries over
                    ' from earlier rows, and a zero rate makes the Decimal division throw, which
                    ' aborts the whole run. Example: 1000 divided by a rate of 1.25 gives 800.00.
                    Utility.CambioValuta(DBIndici, Login.ValutaAzienda, (DrSQLDaContabilizzare.Current("VALUTA") & "").trim, TelnoVan.Extensions.DateTimeExtensions.ToIntStr(DataFineSrc), 1, Cambio)
                    ImportoTot = Math.Round(ImportoTot / Cambio, 2, MidpointRounding.AwayFromZero)
                End If

                Dim DataInizioComp As DateTime
                DataInizioComp = TelnoVan.Extensions.DateTimeExtensions.DateFromString(DrSQLDaContabilizzare.Current("DATAINICOMP"))
                Dim DataFineComp As DateTime
                ' Because MAXDATA is the group's latest start date, the row holding that date
                ' covers only its own start month.
                DataFineComp = TelnoVan.Extensions.DateTimeExtensions.DateFromString(DrSQLDaContabilizzare.Current("MAXDATA"))

                Dim MeseInizio As Integer = CInt(DrSQLDaContabilizzare.Current("DATAINICOMP").ToString.Substring(4, 2))
                ' For example, DATAINICOMP 20230315 and MAXDATA 20240630 give 2023 months 3..12,
                ' then 2024 months 1..6. The year range and the first month both come from
                ' DATAINICOMP.
                For AnnoRatRis As Integer = DataInizioComp.Year To DataFineComp.Year

                    ' The three balances for this year, for the row's account, ContoDefRateoAtt
                    ' and ContoDefRateoPas, are fetched or created, updated for each month, and
                    ' stored back only after the month loop.
                    Dim KeyRateo As String = AnnoRatRis & "_" & Conto
                    If Not HashValoriSaldiOriginali.TryGetValue(KeyRateo, SaldoContoRatei) Then
                        SaldoContoRatei = New SaldoConto With {
                                                                .Anno = AnnoRatRis,
                                                                .CodConto = Conto
                                                                }
                    End If

                    Dim KeyRateoCDR As String = AnnoRatRis & "_" & ContoDefRateoAtt
                    If Not HashValoriSaldiOriginali.TryGetValue(KeyRateoCDR, SaldoContoRateiCDR) Then
                        SaldoContoRateiCDR = New SaldoConto With {
                                                                    .Anno = AnnoRatRis,
                                                                    .CodConto = ContoDefRateoAtt
                                                                    }
                    End If

                    Dim KeyRisconto As String = AnnoRatRis & "_" & ContoDefRateoPas
                    If Not HashValoriSaldiOriginali.TryGetValue(KeyRisconto, SaldoContoRisconti) Then
                        SaldoContoRisconti = New SaldoConto With {
                                                                    .Anno = AnnoRatRis,
                                                                    .CodConto = ContoDefRateoPas
                                                                    }
                    End If

                    ' Earlier years run to December, and the final year stops at MAXDATA's month.
                    Dim UltimoMese As Integer
                    If AnnoRatRis <> DataFineComp.Year Then
                        UltimoMese = 12
                    Else
                        UltimoMese = DataFineComp.Month
                    End If

                    ' Every month in the range receives the whole converted amount, not a share of
                    ' it, and Math.Abs drops the row's sign. For Ricavi, 500 or -500 gives -500 on
                    ' the account and +500 on ContoDefRateoAtt; for Costi, it gives +500 on the
                    ' account and -500 on ContoDefRateoPas. Any other SezConto adds nothing,
                    ' though its balances are still stored.
                    For Mese As Integer = MeseInizio To UltimoMese
                        If RecConto.SezConto = PWKernel.FunzioniAnagraficheCoge.SezConto.Ricavi Then
                            'RATEO
                            SaldoContoRatei.SommaValore(Mese, -(Math.Abs(ImportoTot)))
                            'RATEO CDR
                            SaldoContoRateiCDR.SommaValore(Mese, Math.Abs(ImportoTot))
                        ElseIf RecConto.SezConto = PWKernel.FunzioniAnagraficheCoge.SezConto.Costi Then
                            'RATEO
                            SaldoContoRatei.SommaValore(Mese, Math.Abs(ImportoTot))
                            SaldoContoRisconti.SommaValore(Mese, -(Math.Abs(ImportoTot)))
                        End If
                    Next

                    ' Only the first year starts at DATAINICOMP's month, and later years start in
                    ' January.
                    MeseInizio = 1
                    HashValoriSaldiOriginali(KeyRateo) = SaldoContoRatei
                    HashValoriSaldiOriginali(KeyRateoCDR) = SaldoContoRateiCDR
                    HashValoriSaldiOriginali(KeyRisconto) = SaldoContoRisconti
                Next

            End While

            ' INICOMPRIS is the earliest DATAFINECOMP among filtered rows sharing a KRATRIS and
            ' marks where the backward walk stops. No end-date filter is applied here; the journal
            ' date check below limits the rows instead.
            SQldaContabilizzare = "SELECT vl_ratris.*,MIN(vl_ratris.DATAFINECOMP) OVER (PARTITION BY vl_ratris.KRATRIS) AS INICOMPRIS from vl_ratris WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            ' For AnnoInizioSrc 2024 this appends DATAINICOMP>20231231, so only rows starting in
            ' 2024 or later are read.
            SQldaContabilizzare &= " AND DATAINICOMP>" & AnnoInizioSrc - 1 & "1231"
            SQldaContabilizzare &= " AND TIPO=" & 1
            SQldaContabilizzare &= " AND AVANZCONTABILIZ<>" & 2
            SQldaContabilizzare &= " AND CONTO IN (" & String.Join(",", CodConti.Select(Function(CodiceConto) "?")) & ")"

            ' Rebuilt with the same positional parameter order as the first query.
            CmdSQLDaContabilizzare = New OdbcCommand(SQldaContabilizzare, DBData, DbdataTran)
            CmdSQLDaContabilizzare.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            For Each CodiceConto As String In CodConti
                CmdSQLDaContabilizzare.Parameters.AddWithValue("@CONTO", CodiceConto & "")
            Next
            DaSQLDaContabilizzare = New OdbcDataAdapter(CmdSQLDaContabilizzare)
            DtSQLDaContabilizzare = New DataTable
            DaSQLDaContabilizzare.Fill(DtSQLDaContabilizzare)

            DrSQLDaContabilizzare = DtSQLDaContabilizzare.Rows.GetEnumerator()


            While DrSQLDaContabilizzare.MoveNext
                If (DrSQLDaContabilizzare.Current("CONTO") & "").trim <> "" Then

                    ' Only rows linked to a journal record take part; a null or non-positive
                    ' KREGCONTFATT skips the row.
                    If Not IsDBNull(DrSQLDaContabilizzare.Current("KREGCONTFATT")) AndAlso DrSQLDaContabilizzare.Current("KREGCONTFATT") > 0 Then
                        Dim RecordGiornale As FunzioniContabilita.RecordGiornale = RecuperaRecordGiornale(DBData, DbdataTran, CInt(DrSQLDaContabilizzare.Current("KREGCONTFATT")))
                        ' A key of zero or less is treated as a failure and ends the whole
                        ' simulation through the Catch.
                        If RecordGiornale.Chiave <= 0 Then Throw New Exception("er_RecuperaRecordGiornale_" & DrSQLDaContabilizzare.Current("KREGCONTFATT"))

                        ' Rows whose journal registration date is after 31 December of the end
                        ' year are left out.
                        If RecordGiornale.DataRegistrazione > (AnnoFineSrc & "1231") Then
                            Continue While
                        End If

                        ImportoTot = CType(DrSQLDaContabilizzare.Current("IMPORTO"), Decimal)
                        If ImportoTot = 0 Then Continue While

                        Dim DataInizioFromDB As Integer = CInt(DrSQLDaContabilizzare.Current("DATAINICOMP").ToString.Substring(0, 4))
                        Conto = (DrSQLDaContabilizzare.Current("CONTO") & "").trim
                        Dim SaldoContoRatei As SaldoConto = Nothing
                        Dim SaldoContoRateiCDR As SaldoConto = Nothing
                        Dim SaldoContoRisconti As SaldoConto = Nothing

                        If Not HashRecuperaConto.ContainsKey((DrSQLDaContabilizzare.Current("CONTO") & "").trim) Then
                            HashRecuperaConto.Add((DrSQLDaContabilizzare.Current("CONTO") & "").trim, FunzioniAnagraficheCoge.RecuperaConto(DBIndici, (DrSQLDaContabilizzare.Current("CONTO") & "").trim, False))
                        End If
                        RecConto = HashRecuperaConto((DrSQLDaContabilizzare.Current("CONTO") & "").trim)
                        If (RecConto.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaConto_" & (DrSQLDaContabilizzare.Current("CONTO") & "").trim)

                        If Login.ValutaAzienda <> (DrSQLDaContabilizzare.Current("VALUTA") & "").trim Then
                            Utility.CambioValuta(DBIndici, Login.ValutaAzienda, (DrSQLDaContabilizzare.Current("VALUTA") & "").trim, TelnoVan.Extensions.DateTimeExtensions.ToIntStr(DataFineSrc), 1, Cambio)
                            ImportoTot = Math.Round(ImportoTot / Cambio, 2, MidpointRounding.AwayFromZero)
                        End If

                        Dim INICOMPRIS As Date
                        INICOMPRIS = TelnoVan.Extensions.DateTimeExtensions.DateFromString(DrSQLDaContabilizzare.Current("INICOMPRIS"))
                        Dim DataFineCompRis As DateTime
                        ' The walk begins one month before the row's end date, so DATAFINECOMP
                        ' 20240315 starts at February 2024.
                        DataFineCompRis = TelnoVan.Extensions.DateTimeExtensions.DateFromString(DrSQLDaContabilizzare.Current("DATAFINECOMP")).AddMonths(-1)

                        Dim MeseInizio As Integer = DataFineCompRis.Month
                        Dim AnnoInizio As Integer = DataFineCompRis.Year

                        ' Years run backward from that start to INICOMPRIS's year. DATAFINECOMP
                        ' 20240315 with INICOMPRIS 20231031 gives 2024 months 2 down to 1, then
                        ' 2023 months 12 down to 10. For the row whose DATAFINECOMP is the group
                        ' minimum, the start lies before INICOMPRIS, so both ranges are empty and
                        ' it adds nothing.
                        For Y As Integer = AnnoInizio To INICOMPRIS.Year Step -1


                            Dim KeyRateo As String = Y & "_" & Conto
                            If Not HashValoriSaldiOriginali.TryGetValue(KeyRateo, SaldoContoRatei) Then
                                SaldoContoRatei = New SaldoConto With {
                                                                    .Anno = Y,
                                                                    .CodConto = Conto
                                                                    }
                            End If


                            ' The counterparts here are ContoDefRiscAtt and ContoDefRiscPas, keyed
                            ' by year the same way as in the first pass.
                            Dim KeyRateoCDR As String = Y & "_" & ContoDefRiscAtt
                            If Not HashValoriSaldiOriginali.TryGetValue(KeyRateoCDR, SaldoContoRateiCDR) Then
                                SaldoContoRateiCDR = New SaldoConto With {
                                                                           .Anno = Y,
                                                                           .CodConto = ContoDefRiscAtt
                                                                           }
                            End If


                            Dim KeyRisconto As String = Y & "_" & ContoDefRiscPas
                            If Not HashValoriSaldiOriginali.TryGetValue(KeyRisconto, SaldoContoRisconti) Then
                                SaldoContoRisconti = New SaldoConto With {
                                                                           .Anno = Y,
                                                                           .CodConto = ContoDefRiscPas
                                                                           }
                            End If

                            Dim UltimoMese As Integer
                            ' Years after INICOMPRIS's year run down to January, and that year
                            ' stops at INICOMPRIS's month.
                            If Y <> INICOMPRIS.Year Then
                                UltimoMese = 1
                            Else
                                UltimoMese = INICOMPRIS.Month
                            End If

                            For Mese As Integer = MeseInizio To UltimoMese Step -1

                                ' Signs are mirrored from the first pass. For Costi, 500 gives
                                ' -500 on the account and +500 on ContoDefRiscAtt; for Ricavi, it
                                ' gives +500 on the account and -500 on ContoDefRiscPas.
                                If RecConto.SezConto = PWKernel.FunzioniAnagraficheCoge.SezConto.Costi Then
                                    'RATEO
                                    SaldoContoRatei.SommaValore(Mese, -(Math.Abs(ImportoTot)))
                                    'RATEO CDR
                                    SaldoContoRateiCDR.SommaValore(Mese, Math.Abs(ImportoTot))
                                ElseIf RecConto.SezConto = PWKernel.FunzioniAnagraficheCoge.SezConto.Ricavi Then
                                    'RATEO
                                    SaldoContoRatei.SommaValore(Mese, Math.Abs(ImportoTot))
                                    SaldoContoRisconti.SommaValore(Mese, -(Math.Abs(ImportoTot)))
                                End If
                            Next

                            ' Each earlier year restarts from December.
                            MeseInizio = 12

                            HashValoriSaldiOriginali(KeyRateo) = SaldoContoRatei
                            HashValoriSaldiOriginali(KeyRateoCDR) = SaldoContoRateiCDR
                            HashValoriSaldiOriginali(KeyRisconto) = SaldoContoRisconti
                        Next
                    End If
                End If
            End While

            DBIndici.Close()

            ' Balances from both passes, including those created for a year where no month was
            ' added.
            Return HashValoriSaldiOriginali.Values.ToList

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Callers must tell Nothing, a logged failure, from an empty list, which means no
            ' accounts were requested.
            Return Nothing
        Finally
            ' Covers the early return and the exception path, where the Close above is not
            ' reached.
            If DBIndici.State <> ConnectionState.Closed Then DBIndici.Close()
        End Try
    End Function

    ''' <summary>
    ''' Opens its own company-database connection for the call and closes it in Finally once the
    ''' result has been computed.
    ''' </summary>
    Function CalcolaHashSimulazioneRatRis(ByVal DataInizio As Integer, ByVal DataFine As Integer) As Dictionary(Of String, Decimal)

        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Return CalcolaHashSimulazioneRatRis(DBData, DataInizio, DataFine)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the default-account table on the given connection and passes it on; this overload
    ''' leaves the connection open for the caller to close.
    ''' </summary>
    Function CalcolaHashSimulazioneRatRis(ByRef DBData As OdbcConnection, ByVal DataInizio As Integer, ByVal DataFine As Integer) As Dictionary(Of String, Decimal)

        Try

            Dim HashValoriDefConta As Hashtable = Me.FunzioniPegasoWeb.RecuperaHashValoriDefConta(DBData)

            ' Delegates to the overload taking the default-account table, and a Nothing from it is
            ' returned unchanged.
            Return CalcolaHashSimulazioneRatRis(DBData, DataInizio, DataFine, HashValoriDefConta)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


#End Region


End Class
