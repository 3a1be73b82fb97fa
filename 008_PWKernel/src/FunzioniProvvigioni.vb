' Computes and stores sales commissions per invoice, records and reverses their payouts, and
' manages which elements a user is authorised to see. Every public operation comes in two forms.
' One form opens its own ODBC connection from the login's company connection string. The other
' works on a connection and transaction the caller supplies and never commits them. Commission
' rows in dt_provvi hold the imponibile, the accrued commission and the amount already liquidated.
' The liquidation methods then move money in and out of the LIQUIDATO column of those rows, one
' row at a time. Failures are logged through Utility and reported as False, -1 or Nothing instead
' of being rethrown.
Imports System
Imports System.Data
Imports System.Data.Odbc
Imports System.Math


Public Class FunzioniProvvigioni
    ''' <summary>
    ''' Session data read throughout: user for logging, company code for the DITTA filters and
    ''' inserts, session id for USERINUSE, and the company connection string.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' The argument is stored into a typed field, so it must convert to the login structure or the
    ''' assignment throws. The utility object used for all error logging is built from the same
    ''' login.
    ''' </summary>
    Sub New(ByVal LoginValue As Object)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    ''' <summary>
    ''' Resolves the element code and invoice key into full objects plus the invoice's due-date
    ''' list, then delegates to the overload that does the calculation. A blank element code or an
    ''' invoice key of zero or less raises an error code that is logged, and the method returns
    ''' False. The caller's transaction is left open either way.
    ''' </summary>
    Public Function InserisciProvvigioni(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                         ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, _
                                         ByVal ChiaveFattura As Integer, _
                                         ByVal TipoElemento As String, _
                                         ByVal codElemento As String, _
                                         ByVal Cliente As String, _
                                         ByVal Percentuale As Decimal, _
                                         ByVal Imponibile As Decimal, _
                                         ByVal Liquidato As Decimal) As Boolean
        Try
            'ricarica oggetto elemento
            Dim objGesElemento As New FunzioniElementi(Login)
            Dim objElemento As FunzioniElementi.AnagraficaElementi = objGesElemento.PrelevaAnagraficaElementi(DBData, DBDataTran, codElemento)
            ' The element lookup signals "not found" with a blank Codice rather than Nothing, so
            ' the trimmed code is tested.
            If objElemento.Codice.Trim = "" Then Throw New Exception("er_PrelevaELemento_" & codElemento)

            'ricarica oggetto fattura
            Dim objGesFatt As New FunzioniFattureVendita(Login)
            Dim objFattura As FunzioniFattureVendita.TestataFatturaVendita = objGesFatt.RecuperaTestataFatturaVendita(DBData, DBDataTran, ChiaveFattura)
            If objFattura.Chiave <= 0 Then Throw New Exception("er_objFattura_" & ChiaveFattura)

            'ricarica lista scadenze fattura
            Dim ListaObjScadFat As ArrayList = objGesFatt.RecuperaListaScadenzeFattura(DBData, DBDataTran, objFattura.Chiave)

            'chiama la funzione di inserimento della provvigione
            If Not InserisciProvvigioni(DBData, DBDataTran, objFattura, TipoElemento, objElemento, Cliente, Percentuale, Imponibile, Liquidato, ListaObjScadFat) Then Throw New Exception("er_InserisciProvvigioni_" & codElemento)

            ' Success here only means the inner call returned True; committing is up to whoever
            ' owns DBDataTran.
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Upserts the commission row for one invoice, element, client and percentage. Any stored
    ''' imponibile and liquidated amounts are read back and the old rows deleted. The new amounts
    ''' are added to them, and the row is rewritten with recalculated totals, paid percentage and
    ''' accrued commission. Calling it twice with the same key fields therefore accumulates the
    ''' amounts instead of duplicating rows.
    ''' </summary>
    Public Function InserisciProvvigioni(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                             ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, _
                                             ByVal objFattura As FunzioniFattureVendita.TestataFatturaVendita, _
                                             ByVal TipoElemento As String, _
                                             ByVal objElemento As FunzioniElementi.AnagraficaElementi, _
                                             ByVal Cliente As String, _
                                             ByVal Percentuale As Decimal, _
                                             ByVal Imponibile As Decimal, _
                                             ByVal Liquidato As Decimal, _
                                             ByVal ListaObjScadFat As ArrayList) As Boolean
        Try
            Dim si As String
            Dim sc As OdbcCommand
            Dim DataResponse As OdbcDataReader

            'verifica se sul dettaglio esiste già la provvigione da inserire
            Dim TotaleImponibile As Decimal = 0
            Dim TotaleLiquidato As Decimal = 0
            ' The key fields match the ones written by InserisciProvvigioni_dati, so this finds
            ' the row a previous call created. The percentage is rendered with its decimal comma
            ' swapped for a point so it forms a valid SQL numeric literal.
            si = "SELECT IMPONIBILE,LIQUIDATO FROM dt_provvi WHERE CHIAVEFATTURA=" & objFattura.Chiave
            si &= " AND DATAFATTURA=" & objFattura.DataFattura
            si &= " AND TIPOELEMENTO=?"
            si &= " AND ELEMENTO =?"
            si &= " AND CLIENTE=?"
            si &= " AND PERCENTUALE =" & Percentuale.ToString.Replace(",", ".")
            sc = New OdbcCommand(si, DBData, DBDataTran)
            sc.Parameters.AddWithValue("TIPOELEMENTO", TipoElemento & "")
            sc.Parameters.AddWithValue("ELEMENTO", objElemento.Codice & "")
            sc.Parameters.AddWithValue("CLIENTE", Cliente & "")
            DataResponse = sc.ExecuteReader()
            ' If several rows match, the values of the last one read win; no summing happens here.
            While DataResponse.Read
                TotaleImponibile = DataResponse.Item("IMPONIBILE")
                TotaleLiquidato = DataResponse.Item("LIQUIDATO")
            End While
            DataResponse.Close()

            ' Old rows are removed only when the stored imponibile is nonzero. A zero value leaves
            ' any matching rows in place while the new row is still inserted.
            If TotaleImponibile <> 0 Then
                si = "DELETE FROM dt_provvi WHERE CHIAVEFATTURA=" & objFattura.Chiave
                si &= " AND DATAFATTURA=" & objFattura.DataFattura
                si &= " AND TIPOELEMENTO=?"
                si &= " AND ELEMENTO =?"
                si &= " AND CLIENTE=?"
                si &= " AND PERCENTUALE =" & Percentuale.ToString.Replace(",", ".")
                sc = New OdbcCommand(si, DBData, DBDataTran)
                sc.Parameters.AddWithValue("TIPOELEMENTO", TipoElemento & "")
                sc.Parameters.AddWithValue("ELEMENTO", objElemento.Codice & "")
                sc.Parameters.AddWithValue("CLIENTE", Cliente & "")
                ' When a nonzero imponibile was just read, the delete must remove at least one
                ' row, so zero affected rows aborts the whole operation.
                If sc.ExecuteNonQuery <= 0 Then Throw New Exception("er_delete_dt_provvigioni")
            End If

            Dim TotaleFattura As Decimal = 0
            Dim ScadCollFatturaPagata As Decimal = 0
            ' 99999999 is only a placeholder; it is overwritten in both branches below before
            ' being parsed as a date.
            Dim DataScadFatAnt As Integer = 99999999

            'cicla le scadenze per determinare il totale della fattura e la scadenza antecedente più recente
            If Not ListaObjScadFat Is Nothing AndAlso ListaObjScadFat.Count > 0 Then
                ' Each instalment is rounded to 2 decimals before summing, and the reference date
                ' ends up as the due date of the last instalment in list order.
                For Each objSca As FunzioniFattureVendita.ScadenzaFatturaVendita In ListaObjScadFat
                    TotaleFattura += Math.Round(objSca.Importo, 2)
                    DataScadFatAnt = objSca.DataScadenza
                Next
            Else
                ' Without instalments the invoice header total and invoice date stand in for the
                ' sum and the reference date.
                TotaleFattura = objFattura.Totale
                DataScadFatAnt = objFattura.DataFattura
            End If

            'determina il totale pagato
            Dim Importopag As Object = Nothing
            Dim TotaleFatturaPagata As Decimal = 0

            Dim ListaScadColl As String = ""
            ' Collects, as a comma-separated list, the KSCADCOLL values of dt_scad rows whose
            ' KSCADCOLL points at one of this invoice's client-type schedule rows. Only rows with
            ' an empty or matching DITTA and an empty STATO are kept.
            si = "SELECT KSCADCOLL FROM dt_scad" & _
                 " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)" & _
                 "AND (STATO IS NULL OR STATO='')"
            si &= " AND KSCADCOLL>0 AND KSCADCOLL in(select chiave from dt_scad where chiavefattura=" & objFattura.Chiave & " AND TIPOSCADENZIARIO=" & CInt(FunzioniScadenziari.TipoScadenziario.Cliente) & ")"
            sc = New OdbcCommand(si, DBData, DBDataTran)
            sc.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            DataResponse = sc.ExecuteReader
            While DataResponse.Read
                ListaScadColl &= DataResponse.Item("KSCADCOLL") & ","
            End While
            DataResponse.Close()
            ' Strips the trailing comma left by the loop, e.g. "12,15," becomes "12,15", so the
            ' list can be placed inside an IN clause.
            If ListaScadColl.Trim.EndsWith(",") Then ListaScadColl = ListaScadColl.Trim.TrimEnd(",")
            If ListaScadColl.Trim <> "" Then
                ' First share of the paid total: payments on schedule rows linked through
                ' KSCADCOLL to the keys just gathered. The query is skipped entirely when the list
                ' is empty.
                si = "SELECT SUM(VALOREPAGATO) AS VALOREPAGATO FROM dt_scad_pag WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
                si &= " AND CHIAVESCADENZA in ("
                si &= "SELECT CHIAVE FROM dt_scad WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
                si &= " AND KSCADCOLL>0 "
                si &= " AND KSCADCOLL in(" & ListaScadColl & ")"
                si &= ")"
                sc = New OdbcCommand(si, DBData, DBDataTran)
                sc.Parameters.AddWithValue("DITTA", Login.Azienda & "")
                sc.Parameters.AddWithValue("DITTA2", Login.Azienda & "")
                Importopag = sc.ExecuteScalar
                ' SUM returns NULL when no payment rows match, so DBNull is tested before adding.
                If Importopag IsNot DBNull.Value AndAlso Not Importopag Is Nothing Then
                    TotaleFatturaPagata += Importopag
                End If
            End If

            ' Second share: payments on this invoice's own client-type schedule rows with
            ' KSCADCOLL=0. Rows whose key is already in the linked list are left out.
            si = "SELECT SUM(VALOREPAGATO) AS VALOREPAGATO FROM dt_scad_pag WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') "
            si &= " AND CHIAVESCADENZA in ("
            si &= " select chiave from dt_scad where chiavefattura=" & objFattura.Chiave & " AND TIPOSCADENZIARIO=" & CInt(FunzioniScadenziari.TipoScadenziario.Cliente) & " and KSCADCOLL=0"
            If ListaScadColl.Trim <> "" Then si &= " AND CHIAVE NOT IN(" & ListaScadColl & ")"
            si &= ")"
            sc = New OdbcCommand(si, DBData, DBDataTran)
            sc.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Importopag = sc.ExecuteScalar
            If Importopag IsNot DBNull.Value AndAlso Not Importopag Is Nothing Then
                TotaleFatturaPagata += Importopag
            End If

            'determina la percentuale di pagamento
            Dim PercentualePagamento As Decimal = 0
            ' Paid percentage over the invoice total, e.g. 610 paid of 1220 gives 50. A zero total
            ' leaves it at 0 and avoids dividing by zero.
            If TotaleFattura > 0 Then
                PercentualePagamento = (TotaleFatturaPagata * 100) / TotaleFattura
            End If
            ' A negative invoice total is treated as fully paid: 100 percent, with the paid amount
            ' set equal to the total. This also makes the "paid equals total" test below succeed.
            If TotaleFattura < 0 Then
                PercentualePagamento = 100
                TotaleFatturaPagata = TotaleFattura
            End If

            'determina il flag di liquidazione anticipata entro i giorni previsti da data scadenza antecedente
            Dim DataRif As Date = DateTime.ParseExact(DataScadFatAnt.ToString, "yyyyMMdd", New Globalization.DateTimeFormatInfo)
            Dim FlagMag90 As Boolean = False
            ' The early-liquidation flag can only be raised when the element has financial
            ' attributes and both the days threshold and the early percentage are positive. It is
            ' raised when more whole days than that threshold have passed since the reference
            ' date.
            If objElemento.AttributiFinanziari.Codice > 0 AndAlso objElemento.AttributiFinanziari.GiorniAnticipoLiquidProvv > 0 AndAlso objElemento.AttributiFinanziari.PercentualeAnticipoLiquidProvv > 0 Then
                If DateTime.Now.Subtract(DataRif).TotalDays > objElemento.AttributiFinanziari.GiorniAnticipoLiquidProvv Then FlagMag90 = True
            End If

            Dim TipoLiquidProv As FunzioniElementi.TipoLiquidazioniProvv = FunzioniElementi.TipoLiquidazioniProvv.Pagato
            ' Without financial attributes (Codice 0 or less) the element falls back to
            ' liquidation on payment.
            If objElemento.AttributiFinanziari.Codice > 0 Then TipoLiquidProv = objElemento.AttributiFinanziari.TipoLiquidazioneProvv

            'calcola i totali e la provvigione
            TotaleImponibile += Imponibile
            TotaleLiquidato += Liquidato

            Dim Provvigione As Decimal = 0
            Dim ProvvigioneMaturata As Decimal = 0

            ' Full commission on the cumulative imponibile, e.g. 1000 at 5 percent gives 50; this
            ' is stored regardless of payment state.
            Provvigione = ((TotaleImponibile / 100) * Percentuale)
            ' A zero invoice total leaves the accrued commission at 0 whatever the liquidation
            ' type.
            If TotaleFattura <> 0 Then
                If TipoLiquidProv = FunzioniElementi.TipoLiquidazioniProvv.Pagato Then
                    ' Under liquidation on payment, the full commission accrues only when the paid
                    ' amount exactly equals the invoice total.
                    If TotaleFatturaPagata = TotaleFattura Then
                        ProvvigioneMaturata = ((TotaleImponibile / 100) * Percentuale)
                    Else
                        If FlagMag90 Then
                            ' Partial early accrual: the imponibile is first cut to the early
                            ' percentage, e.g. 1000 at 40 percent is 400, then 5 percent of that
                            ' gives 20.
                            ProvvigioneMaturata = ((((TotaleImponibile * (objElemento.AttributiFinanziari.PercentualeAnticipoLiquidProvv / 100)) / 100) * Percentuale))
                        Else
                            ' Without the early flag an unpaid or partly paid invoice accrues
                            ' nothing; the expression always yields 0.
                            ProvvigioneMaturata = 0.0 * Percentuale
                        End If
                    End If
                ElseIf TipoLiquidProv = FunzioniElementi.TipoLiquidazioniProvv.Fatturato Then
                    ' Liquidation on invoicing accrues the full commission as soon as the invoice
                    ' exists, independent of payments.
                    ProvvigioneMaturata = ((TotaleImponibile / 100) * Percentuale)
                End If
            End If

            ' The helper returns the new row key or -1, so anything not above zero is turned into
            ' an error.
            If Not InserisciProvvigioni_dati(DBData, DBDataTran, objFattura.Chiave, objFattura.DataFattura, TipoElemento, objElemento.Codice, Cliente, Percentuale, TotaleImponibile, Provvigione, ProvvigioneMaturata, TotaleLiquidato, TotaleFattura, TotaleFatturaPagata, PercentualePagamento, FlagMag90) > 0 Then Throw New Exception("er_ChiaveProv_" & objFattura.Chiave)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes one dt_provvi row and returns its key, or -1 after logging on any failure. Monetary
    ''' and percentage values are rounded to 6 decimals and written as point-decimal literals. The
    ''' early flag is stored as the text 'true' or 'false' in ENTRO90GIORNI.
    ''' </summary>
    Private Function InserisciProvvigioni_dati(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                    ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, _
                                    ByVal kFattura As Integer, _
                                    ByVal dataFattura As Integer, _
                                    ByVal TipoElemento As String, _
                                    ByVal codElemento As String, _
                                    ByVal Cliente As String, _
                                    ByVal Percentuale As Decimal, _
                                    ByVal TotaleImponibile As Decimal, _
                                    ByVal Provvigione As Decimal, _
                                    ByVal ProvvigioneMaturata As Decimal, _
                                    ByVal TotaleLiquidato As Decimal, _
                                    ByVal TotaleFattura As Decimal, _
                                    ByVal TotaleFatturaPagato As Decimal, _
                                    ByVal PercentualePagamento As Decimal, _
                                    ByVal FlagMag90 As Boolean) As Integer
        Try
            Dim sc As OdbcCommand
            Dim si As String

            si = "INSERT INTO dt_provvi(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            si &= "CHIAVE,TIPOELEMENTO,ELEMENTO,CLIENTE,CHIAVEFATTURA,DATAFATTURA,PERCENTUALE,"
            si &= "IMPONIBILE,PROVVIGIONE,PROVVIGIONEMATURATA,LIQUIDATO,TOTALEFATTURA,TOTALEFATTURAPAGATO,PERCPAGATO,ENTRO90GIORNI) "
            si &= " VALUES(0,?,'',CURRENT_TIMESTAMP,'','',?,'',"
            ' The key is computed inside the INSERT as the current maximum plus one, or 1 when the
            ' table is empty.
            si &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_provvi AS NEWK),"
            si &= "?,?,?," & kFattura & "," & dataFattura & ","
            si &= Math.Round(Percentuale, 6).ToString.Replace(",", ".") & "," & Math.Round(TotaleImponibile, 6).ToString.Replace(",", ".") & "," & Math.Round(Provvigione, 6).ToString.Replace(",", ".") & "," & Math.Round(ProvvigioneMaturata, 6).ToString.Replace(",", ".") & "," & Math.Round(TotaleLiquidato, 6).ToString.Replace(",", ".") & "," & Math.Round(TotaleFattura, 6).ToString.Replace(",", ".") & "," & Math.Round(TotaleFatturaPagato, 6).ToString.Replace(",", ".") & "," & Math.Round(PercentualePagamento, 6).ToString.Replace(",", ".") & ",'" & FlagMag90.ToString.ToLower & "')"

            sc = New OdbcCommand(si, DBData, DBDataTran)
            ' USERINUSE is filled with the session id so the new key can be found again by the
            ' SELECT below.
            sc.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
            sc.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            sc.Parameters.AddWithValue("TIPOELEMENTO", TipoElemento & "")
            sc.Parameters.AddWithValue("ELEMENTO", codElemento & "")
            sc.Parameters.AddWithValue("CLIENTE", Cliente & "")
            ' Exactly one row must be inserted; any other count aborts.
            If sc.ExecuteNonQuery <> 1 Then Throw New Exception("er_INSERT_dt_provvigioni")

            Dim Chiave As Integer = 0
            ' Reads the highest key stamped with this session id, which is taken to be the row
            ' just inserted.
            si = "SELECT MAX(CHIAVE) FROM dt_provvi WHERE USERINUSE=?"
            sc = New OdbcCommand(si, DBData, DBDataTran)
            sc.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
            Dim Ris As String = sc.ExecuteScalar & ""
            ' An empty result means no row carries this session id, which is treated as an error
            ' and logged with the invoice key.
            If Ris <> "" Then
                Chiave = Integer.Parse(Ris)
            Else
                Throw New Exception("er_AppChiave_" & kFattura)
            End If

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Self-contained version: opens a connection and transaction, runs the inner overload, and
    ''' commits only when it returns True. Otherwise it rolls back and returns False. The Finally
    ''' block closes the connection on every path.
    ''' </summary>
    Public Function InserisciLiquidazioneProvvigioni(ByVal ChiaveFattura As Integer, _
                                                     ByVal DataLiquidazione As Integer, _
                                                     ByVal ValoreLiquidazione As Decimal, _
                                                     ByVal Commento As String, _
                                                     ByVal TipoElemento As String, _
                                                     ByVal Elemento As String, _
                                                     ByVal ChiaveOrdine As Integer, _
                                                     ByVal PercProvvigione As Decimal) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not InserisciLiquidazioneProvvigioni(DBData, DBDataTran, ChiaveFattura, DataLiquidazione, ValoreLiquidazione, Commento, TipoElemento, Elemento, ChiaveOrdine, PercProvvigione) Then Throw New Exception("er_InserisciLiquidazioneProvvigioni")

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Records a payout in dt_provvi_liq, then spreads its value across the matching commission
    ''' rows by raising LIQUIDATO. Rows for the invoice, element type, element and percentage are
    ''' each filled up to their accrued commission until the payout is used up. The rows are visited
    ''' in whatever order the query returns them, since no ordering is requested.
    ''' </summary>
    Public Function InserisciLiquidazioneProvvigioni(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                                     ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, _
                                                     ByVal ChiaveFattura As Integer, _
                                                     ByVal DataLiquidazione As Integer, _
                                                     ByVal ValoreLiquidazione As Decimal, _
                                                     ByVal Commento As String, _
                                                     ByVal TipoElemento As String, _
                                                     ByVal Elemento As String, _
                                                     ByVal ChiaveOrdine As Integer, _
                                                     ByVal PercProvvigione As Decimal) As Boolean

        Try
            ' The key defaults to 1 for an empty table; otherwise it is the current maximum plus
            ' one.
            Dim Chiave As Integer = 1
            Dim si As String = "SELECT MAX(CHIAVE) FROM dt_provvi_liq"
            Dim sc As New OdbcCommand(si, DBData, DBDataTran)
            Dim Ris As String = sc.ExecuteScalar & ""
            If Ris <> "" Then
                Chiave = Integer.Parse(Ris) + 1
            End If

            si = "INSERT INTO dt_provvi_liq(STATO,DITTA,INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,CHIAVE,CHIAVEFATTURA,VALORELIQUIDATO,DATAPAGAMENTO,COMMENTO,TIPOELEMENTO,ELEMENTO,CHIAVEORDINE,PERCPROVVIGIONE) VALUES"
            ' The invoice key and payment date are written as quoted literals, and the amount is
            ' rounded to 6 decimals with a decimal point.
            si &= "('',?,0,'','','',''," & Chiave & ",'" & ChiaveFattura & "'," & Math.Round(ValoreLiquidazione, 6).ToString.Replace(",", ".") & ",'"
            si &= DataLiquidazione & "',?,?,?," & ChiaveOrdine & ","
            si &= Math.Round(PercProvvigione, 6).ToString.Replace(",", ".") & ")"

            sc = New OdbcCommand(si, DBData, DBDataTran)
            sc.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            ' The comment is passed through the utility's string validation with the
            ' TestoSenzaAccenti match type before being stored.
            sc.Parameters.AddWithValue("COMMENTO", Utility.ValidateString(Commento, TelnoVan.TelnoVan.MatchType.TestoSenzaAccenti) & "")
            sc.Parameters.AddWithValue("TIPOELEMENTO", TipoElemento & "")
            sc.Parameters.AddWithValue("ELEMENTO", Elemento & "")
            If sc.ExecuteNonQuery <= 0 Then Throw New Exception("er_dt_provvigioni_liquidate")

            'modifica valori di liquidato nei dettagli
            Dim ImpLiq As Decimal = ValoreLiquidazione
            ' The row filter does not include CLIENTE, so rows for every client of this invoice,
            ' element and percentage share the payout.
            si = "SELECT * FROM  dt_provvi WHERE CHIAVEFATTURA=" & ChiaveFattura
            si &= " AND TIPOELEMENTO=?"
            si &= " AND ELEMENTO =?"
            si &= " AND PERCENTUALE=" & Math.Round(PercProvvigione, 6).ToString.Replace(",", ".")
            sc = New OdbcCommand(si, DBData, DBDataTran)
            sc.Parameters.AddWithValue("TIPOELEMENTO", TipoElemento & "")
            sc.Parameters.AddWithValue("ELEMENTO", Elemento & "")
            Dim da As OdbcDataAdapter = New OdbcDataAdapter(sc)
            Dim dt As DataTable = New DataTable
            da.Fill(dt)
            Dim ItDettaglio As IEnumerator = dt.Rows.GetEnumerator
            Dim ImpRes As Decimal = 0
            While ItDettaglio.MoveNext
                ' Once the remaining amount reaches zero the loop stops; rows with nothing left to
                ' liquidate are skipped.
                If Math.Abs(ImpLiq) > 0 Then
                    If Math.Abs(ItDettaglio.Current("PROVVIGIONEMATURATA") - ItDettaglio.Current("LIQUIDATO")) > 0 Then
                        Dim DaLiq As Decimal = 0
                        ' Each row takes the smaller of its open balance and the remaining amount.
                        ' With 100 to spread over open balances of 30 and 120, the first row takes
                        ' 30 (70 left) and the second takes 70 (0 left). Any amount still left
                        ' after the last row is recorded only in dt_provvi_liq.
                        If Not Math.Abs(ItDettaglio.Current("PROVVIGIONEMATURATA") - ItDettaglio.Current("LIQUIDATO")) >= Math.Abs(ImpLiq) Then
                            DaLiq = ItDettaglio.Current("PROVVIGIONEMATURATA") - ItDettaglio.Current("LIQUIDATO")
                        Else
                            DaLiq = ImpLiq
                        End If
                        ImpLiq = ImpLiq - DaLiq
                        si = "UPDATE dt_provvi SET LIQUIDATO = LIQUIDATO + " & Math.Round(DaLiq, 6).ToString.Replace(",", ".") & " WHERE CHIAVE=" & ItDettaglio.Current("CHIAVE")
                        sc = New OdbcCommand(si, DBData, DBDataTran)
                        If sc.ExecuteNonQuery <= 0 Then Throw New Exception("er_dt_provvigioni")
                    End If
                Else
                    Exit While
                End If
            End While

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Self-contained version of the payout removal with its own connection and transaction. It
    ''' commits only on success and otherwise rolls back and returns False.
    ''' </summary>
    Public Function EliminaLiquidazioneProvvigioni(ByVal ChiaveLiquidazione As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not EliminaLiquidazioneProvvigioni(DBData, DBDataTran, ChiaveLiquidazione) Then Throw New Exception("er_EliminaLiquidazioneProvvigioni")

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one payout record and subtracts its amount back out of the LIQUIDATO column of the
    ''' invoice's commission rows. Rows are visited in query order until the amount is exhausted.
    ''' The key arrives as a string, so a non-numeric value makes CInt throw, and the method logs it
    ''' and returns False.
    ''' </summary>
    Public Function EliminaLiquidazioneProvvigioni(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                                     ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, _
                                                     ByVal ChiaveLiquidazione As String) As Boolean

        Try

            'modifica valori di liquidato nei dettagli

            'recupera i dati della liquidazione da eliminare
            Dim si As String = "SELECT * FROM  dt_provvi_liq WHERE CHIAVE=?"
            Dim sc As New OdbcCommand(si, DBData, DBDataTran)
            sc.Parameters.AddWithValue("CHIAVE", CInt(ChiaveLiquidazione))
            Dim ImpLiq As Decimal = 0
            Dim ChiaveFattura As Integer = 0
            Dim TipoElemento As String = ""
            Dim Elemento As String = ""
            Dim adLiq As New OdbcDataAdapter(sc)
            Dim dtLiq As New DataTable
            adLiq.Fill(dtLiq)
            Dim dtLiqIt As IEnumerator = dtLiq.Rows.GetEnumerator
            ' If no payout row exists the values stay at their defaults. The following DELETE then
            ' affects no rows and raises an error.
            While dtLiqIt.MoveNext
                ImpLiq = dtLiqIt.Current("VALORELIQUIDATO")
                ChiaveFattura = dtLiqIt.Current("CHIAVEFATTURA")
                TipoElemento = dtLiqIt.Current("TIPOELEMENTO")
                Elemento = dtLiqIt.Current("ELEMENTO")
            End While

            si = "DELETE FROM dt_provvi_liq WHERE CHIAVE=?"
            sc = New OdbcCommand(si, DBData, DBDataTran)
            sc.Parameters.AddWithValue("CHIAVE", CInt(ChiaveLiquidazione))
            If sc.ExecuteNonQuery <= 0 Then Throw New Exception("er_deletedt_provvigioni_liquidate")

            'elimina valore da importo liquidato a dettaglio fino ad esaurimento
            si = "SELECT * FROM  dt_provvi WHERE CHIAVEFATTURA=" & ChiaveFattura
            si &= " AND TIPOELEMENTO=?"
            si &= " AND ELEMENTO =?"
            sc = New OdbcCommand(si, DBData, DBDataTran)
            sc.Parameters.AddWithValue("TIPOELEMENTO", TipoElemento & "")
            sc.Parameters.AddWithValue("ELEMENTO", Elemento & "")
            Dim da As OdbcDataAdapter = New OdbcDataAdapter(sc)
            Dim dt As DataTable = New DataTable
            da.Fill(dt)
            Dim ItDettaglio As IEnumerator = dt.Rows.GetEnumerator
            Dim ImpLiqPrec As Decimal = 0
            While ItDettaglio.MoveNext
                If ImpLiq <> 0 Then
                    ' A row qualifies only if some of its accrued commission is already
                    ' liquidated. For example, accrued 50 with 30 liquidated gives 20 < 50, so it
                    ' enters. A row with nothing liquidated gives 50 < 50, which is false, so it
                    ' is skipped.
                    If Math.Abs(ItDettaglio.Current("PROVVIGIONEMATURATA") - ItDettaglio.Current("LIQUIDATO")) < Math.Abs(ItDettaglio.Current("PROVVIGIONEMATURATA")) Then
                        Dim DaLiq As Decimal = 0
                        ' Each row gives back the smaller of its liquidated amount and what
                        ' remains. With 100 to reverse and 30 liquidated on the first row, 30
                        ' comes off and 70 carries to the next row.
                        If Not Math.Abs(ItDettaglio.Current("LIQUIDATO")) >= Math.Abs(ImpLiq) Then
                            DaLiq = ItDettaglio.Current("LIQUIDATO")
                        Else
                            DaLiq = ImpLiq
                        End If
                        ImpLiq = ImpLiq - DaLiq
                        ' Unlike the insert path, the amount is not rounded before being written
                        ' into the SQL.
                        si = "UPDATE dt_provvi SET LIQUIDATO = LIQUIDATO - " & DaLiq.ToString.Replace(",", ".") & " WHERE CHIAVE=" & ItDettaglio.Current("CHIAVE")
                        sc = New OdbcCommand(si, DBData, DBDataTran)
                        If sc.ExecuteNonQuery <= 0 Then Throw New Exception("er_dt_provvigioni")
                    End If
                Else
                    Exit While
                End If
            End While

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection without a transaction for a read-only sum. On error it returns Nothing,
    ''' which as a Decimal is 0, so a failure looks the same as a zero balance.
    ''' </summary>
    Public Function RecuperaProvvigioneDisponibile(ByVal TipoElemento As String, ByVal Elemento As String) As Decimal
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Return RecuperaProvvigioneDisponibile(DBData, TipoElemento, Elemento)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Available commission is the accrued commission minus the liquidated amount, summed over
    ''' every row of the element, across all invoices and with no DITTA filter. Works without a
    ''' transaction, and a NULL sum from no matching rows yields 0.
    ''' </summary>
    Public Function RecuperaProvvigioneDisponibile(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                                     ByVal TipoElemento As String, _
                                                     ByVal Elemento As String) As Decimal
        Try
            Dim si As String = "SELECT SUM(PROVVIGIONEMATURATA-LIQUIDATO) AS SOMMA FROM dt_provvi WHERE TIPOELEMENTO=? AND ELEMENTO=?"
            Dim sc As New OdbcCommand(si, DBData)
            sc.Parameters.AddWithValue("TIPOELEMENTO", TipoElemento & "")
            sc.Parameters.AddWithValue("ELEMENTO", Elemento & "")
            Dim Ris As Object = sc.ExecuteScalar
            Dim Importo As Decimal = 0
            If Not Ris Is Nothing AndAlso Ris IsNot DBNull.Value Then Importo = Ris
            Return Importo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-contained version of the authorisation insert, committing only on success and rolling
    ''' back otherwise.
    ''' </summary>
    Public Function InserisciEntitaAutorizzate(ByVal Utente As String, _
                                                     ByVal Elemento As String, _
                                                     ByVal TipoElemento As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not InserisciEntitaAutorizzate(DBData, DBDataTran, Utente, Elemento, TipoElemento) Then Throw New Exception("er_InserisciEntitaAutorizzate")

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Adds one user-to-element authorisation row with key equal to the current maximum plus one,
    ''' or 1 for an empty table. No check prevents the same pair from being inserted twice.
    ''' </summary>
    Public Function InserisciEntitaAutorizzate(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                                     ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, _
                                                     ByVal Utente As String, _
                                                     ByVal Elemento As String, _
                                                     ByVal TipoElemento As String) As Boolean

        Try
            Dim Chiave As Integer = 1
            Dim si As String = "SELECT MAX(CHIAVE) FROM an_provv_userele"
            Dim sc As New OdbcCommand(si, DBData, DBDataTran)
            Dim Ris As String = sc.ExecuteScalar & ""
            If Ris <> "" Then
                Chiave = Integer.Parse(Ris) + 1
            End If

            si = "INSERT INTO an_provv_userele (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,CHIAVE,CODICEUTENTE,ELEMENTO,TIPOELEMENTO) VALUES"
            si &= "(0,'','',CURRENT_TIMESTAMP,'','','',?," & Chiave & ",?,?,?)"

            sc = New OdbcCommand(si, DBData, DBDataTran)
            sc.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            sc.Parameters.AddWithValue("CODICEUTENTE", Utente & "")
            sc.Parameters.AddWithValue("ELEMENTO", Elemento & "")
            sc.Parameters.AddWithValue("TIPOELEMENTO", TipoElemento & "")
            If sc.ExecuteNonQuery <= 0 Then Throw New Exception("er_InserisciEntitaAutorizzate")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Self-contained version of the authorisation removal, committing only on success and rolling
    ''' back otherwise.
    ''' </summary>
    Public Function EliminaEntitaAutorizzate(ByVal Utente As String, _
                                                    ByVal TipoElemento As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not EliminaEntitaAutorizzate(DBData, DBDataTran, Utente, TipoElemento) Then Throw New Exception("er_EliminaEntitaAutorizzate")

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Removes every authorisation of the user for the given element type.
    ''' </summary>
    Public Function EliminaEntitaAutorizzate(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                                    ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, _
                                                    ByVal Utente As String, _
                                                    ByVal TipoElemento As String) As Boolean
        Try
            Dim si As String = "DELETE FROM an_provv_userele WHERE CODICEUTENTE=? AND TIPOELEMENTO=?"
            Dim sc As New OdbcCommand(si, DBData, DBDataTran)
            sc.Parameters.AddWithValue("CODICEUTENTE", Utente & "")
            sc.Parameters.AddWithValue("TIPOELEMENTO", TipoElemento & "")
            ' Only a negative row count counts as failure, so deleting zero rows, when the user
            ' had nothing authorised, still returns True.
            If sc.ExecuteNonQuery <= -1 Then Throw New Exception("er_EliminaEntitaAutorizzate")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection and transaction only to read the list. The read changes nothing and the
    ''' transaction is never committed; closing the connection ends it. Returns Nothing on error.
    ''' </summary>
    Public Function RecuperaEntitaAutorizzateDaUtenteTipoEntita(ByVal Utente As String, _
                        ByVal TipoEntita As String) As ArrayList

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            Dim Ris As ArrayList = RecuperaEntitaAutorizzateDaUtenteTipoEntita(DBData, DBDataTran, Utente, TipoEntita)

            DBData.Close()
            Return Ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the authorised element codes of a user for one element type as an ArrayList. The
    ''' list is empty when there are none, and the result is Nothing after an error. A Nothing
    ''' transaction is accepted, and the command then runs on the bare connection.
    ''' </summary>
    Public Function RecuperaEntitaAutorizzateDaUtenteTipoEntita(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                                                ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, _
                                                                ByVal Utente As String, _
                                                                ByVal TipoElemento As String) As ArrayList

        Try
            Dim si As String = "SELECT ELEMENTO FROM an_provv_userele WHERE CODICEUTENTE=? AND TIPOELEMENTO=?"
            Dim sc As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then sc = New OdbcCommand(si, DBData) Else sc = New OdbcCommand(si, DBData, DBDataTran)
            sc.Parameters.AddWithValue("CODICEUTENTE", Utente & "")
            sc.Parameters.AddWithValue("TIPOELEMENTO", TipoElemento & "")

            Dim da As OdbcDataAdapter = New OdbcDataAdapter(sc)
            Dim dt As DataTable = New DataTable
            da.Fill(dt)
            Dim ItDettaglio As IEnumerator = dt.Rows.GetEnumerator
            Dim Ris As New ArrayList
            While ItDettaglio.MoveNext
                Ris.Add(ItDettaglio.Current("ELEMENTO"))
            End While

            Return Ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
