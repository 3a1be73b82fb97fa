' Recomputes the invoicing progress code ('N' not started, 'P' partial, 'C' complete) of sales
' order rows and headers from the invoice rows that reference them, and returns keys of orders
' whose invoicing or delivery is still open. Most operations come as a pair: a public overload
' that opens its own ODBC connection (and a transaction for updates), and an overload that works
' on a connection and transaction supplied by the caller. Updating a row can cascade into
' recomputing its order header inside the same transaction, so the header reads the row status
' just written. Errors are logged and turned into False or Nothing instead of propagating, so
' callers must check the return value.
Imports System.Data.Odbc
Imports System.IO
Imports TelnoVan.TelnoVan
Imports Siberix.ReportDefinition
Imports Siberix.ReportGenerator
Imports System.Data.SqlClient
Partial Public Class FunzioniOrdiniVendita

    ''' <summary>
    ''' Runs the row update in its own transaction and commits only if the row (and, when requested,
    ''' its header) was updated; on any failure everything is rolled back and False is returned.
    ''' </summary>
    Public Function aggAvanzFattRigaOrdVen(ByVal kRigaOrdVen As Integer, ByVal aggAvanzFattOrdVen As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' The inner overload catches its own errors and returns False, so this throw is what
            ' sends control to the rollback in the Catch block.
            If Not aggAvanzFattRigaOrdVen(DBData, DBDataTran, kRigaOrdVen, aggAvanzFattOrdVen) Then
                Throw New Exception("er_aggAvanzFattRigaOrdVen_" & kRigaOrdVen)
            End If
            DBDataTran.Commit()

            DBData.Close()
            Return True
        Catch ex As Exception
            'questo return serve perche in alcuni punti del
            'programma in caso di errori non faccio errore (noto a posteriori)
            'e quindi riaggiorno tutti gli ordini in caso di errori stabiliti 
            'che prevedono uno o più aggiornamenti di ordini vendite o righe di esso
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            ' On success the connection is already closed; this closes it on the paths that left
            ' through an exception.
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Works entirely on the caller's connection and transaction and never commits or rolls back; a
    ''' False return leaves any partial work in the caller's transaction, which the caller must roll
    ''' back.
    ''' </summary>
    Public Function aggAvanzFattRigaOrdVen(ByRef dbData As OdbcConnection, ByRef dbDataTran As OdbcTransaction, ByVal kRigaOrdVen As Integer, ByVal aggAvanzFattOrdVen As Boolean) As Boolean
        Try

            ' The row is read through the same transaction, so changes made earlier in that
            ' transaction are visible.
            Dim oRigaOrdVen_Ori As RigaOrdine = RecuperaRigaOrdineVendita(dbData, dbDataTran, kRigaOrdVen, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A key that is not positive is taken to mean the row was not found.
            If Not oRigaOrdVen_Ori.Chiave > 0 Then
                Throw New Exception("er_oobjRigaOrdVen_Ori_" & kRigaOrdVen)
            End If
            ' Settled rows are not rewritten at all, but the header is still recomputed below when
            ' requested.
            If Not oRigaOrdVen_Ori.Saldato Then
                Dim QtaFattTot As Decimal = 0
                Dim VaFattTot As Decimal = 0
                Dim DataFatturazioneMax As Integer = 0
                Dim commandText As String
                ' COALESCE makes all three totals 0 when no invoice row references this order row,
                ' so the reader always yields exactly one row; MAXDATA is the latest invoice date
                ' stored as an integer.
                commandText = "SELECT COALESCE(SUM(QUANTITA),0) AS QTATOT, COALESCE(SUM(VATOT),0) AS VATOT,COALESCE(MAX(DATAFATTURA),0) AS MAXDATA FROM dt_fatven_rows where CHIAVERIGAORDINE=" & oRigaOrdVen_Ori.Chiave
                Dim cmd As OdbcCommand = New OdbcCommand(commandText, dbData, dbDataTran)
                Dim dr As OdbcDataReader = cmd.ExecuteReader()
                While dr.Read
                    QtaFattTot = CDec(dr("QTATOT"))
                    VaFattTot = CDec(dr("VATOT"))
                    DataFatturazioneMax = CInt(dr("MAXDATA"))
                End While
                dr.Close()

                ' Every SET fragment ends with a comma so the next one can be appended; the comma
                ' left by the last fragment is removed further down when no quantity is written.
                commandText = "UPDATE dt_ordven_rows"
                commandText = commandText & " SET PWDATA=CURRENT_TIMESTAMP,"
                commandText = commandText & " PWUTENTE='" & Login.Utente & "',"
                commandText = commandText & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
                ' A descriptive row with no invoice date gets 'N'; a descriptive row that does
                ' have an invoice date falls through to the quantity rules of the last branch
                ' below.
                If DataFatturazioneMax = 0 AndAlso oRigaOrdVen_Ori.TipoRiga = TipoRigaCicloAttivo.Descrittiva Then
                    commandText = commandText & " AVANZAMENTOFATTURAZIONE='N',"
                Else
                    ' For labour rows the delivery progress column is always set to the same code
                    ' as the invoicing progress.
                    If oRigaOrdVen_Ori.TipoRiga = TipoRigaCicloAttivo.ManodoperaPreventivata OrElse oRigaOrdVen_Ori.TipoRiga = TipoRigaCicloAttivo.ManodoperaNonPreventivata Then
                        ' Labour proportioned on the invoice takes its status from the other goods
                        ' and expense rows of the same order, as long as at least one active
                        ' invoice row points to it.
                        If oRigaOrdVen_Ori.ProporzionaValoreSuFatt > 0 Then
                            Dim commandText1 As String
                            ' Counts only invoice rows of the current company (or with no company)
                            ' and with an empty status.
                            commandText1 = "SELECT COUNT(*) FROM dt_fatven_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
                            commandText1 = commandText1 & " AND CHIAVERIGAORDINE=" & oRigaOrdVen_Ori.Chiave
                            If dbDataTran IsNot Nothing Then
                                cmd = New OdbcCommand(commandText1, dbData, dbDataTran)
                            Else
                                cmd = New OdbcCommand(commandText1, dbData)
                            End If
                            ' ExecuteScalar returns an Object, compared to 0 through late-bound
                            ' conversion; no matching invoice row means the labour is not yet
                            ' invoiced.
                            If cmd.ExecuteScalar = 0 Then
                                commandText = commandText & " AVANZAMENTOFATTURAZIONE='N',"
                                commandText = commandText & " AVANZAMENTOBOLLETTAZIONE='N',"
                            Else
                                ' Classifies the other goods and expense rows of the order: CHIUSE
                                ' are rows with nothing left to invoice or with a residue but
                                ' settled, APERTE are rows with a residue and not settled; a row
                                ' with a residue whose SALDATO is neither 'true' nor 'false' falls
                                ' in neither count.
                                commandText1 = "SELECT COUNT(*) as TOTALI,"
                                commandText1 = commandText1 & " COALESCE(SUM(case when (((QUANTITA-QUANTITAFATTURAZIONE)>0 AND SALDATO='true' )or (QUANTITA-QUANTITAFATTURAZIONE)<=0) then 1 else 0 end   ),0) as CHIUSE,"
                                commandText1 = commandText1 & " COALESCE(SUM(case when ((QUANTITA-QUANTITAFATTURAZIONE)>0 AND SALDATO='false') then 1 else 0 end   ),0) as APERTE"
                                commandText1 = commandText1 & " from dt_ordven_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
                                commandText1 = commandText1 & " AND CHIAVE<>" & oRigaOrdVen_Ori.Chiave & " AND CHIAVEORDINE=" & oRigaOrdVen_Ori.ChiaveOrdine
                                commandText1 = commandText1 & " AND TIPORIGA IN (" & TipoRigaCicloAttivo.Merce & "," & TipoRigaCicloAttivo.SpeseAccessorie & ")"
                                If dbDataTran IsNot Nothing Then
                                    cmd = New OdbcCommand(commandText1, dbData, dbDataTran)
                                Else
                                    cmd = New OdbcCommand(commandText1, dbData)
                                End If
                                dr = cmd.ExecuteReader()
                                While dr.Read
                                    ' Example: TOTALI=3 and CHIUSE=3 gives 'C'; CHIUSE=0 and
                                    ' APERTE=3 gives 'N'; CHIUSE=1 and APERTE=2 gives 'P'. With no
                                    ' other such rows TOTALI and CHIUSE are both 0, so the result
                                    ' is 'C'.
                                    If dr("TOTALI") - dr("CHIUSE") = 0 Then
                                        commandText = commandText & " AVANZAMENTOFATTURAZIONE='C',"
                                        commandText = commandText & " AVANZAMENTOBOLLETTAZIONE='C',"
                                    Else
                                        If dr("TOTALI") - dr("APERTE") = 0 Then
                                            commandText = commandText & " AVANZAMENTOFATTURAZIONE='N',"
                                            commandText = commandText & " AVANZAMENTOBOLLETTAZIONE='N',"
                                        Else
                                            commandText = commandText & " AVANZAMENTOFATTURAZIONE='P',"
                                            commandText = commandText & " AVANZAMENTOBOLLETTAZIONE='P',"
                                        End If
                                    End If
                                End While
                                dr.Close()
                            End If
                        Else
                            ' Unproportioned labour is judged on quantity alone: ordered 8,
                            ' invoiced 8 or more gives 'C'.
                            If QtaFattTot >= oRigaOrdVen_Ori.Quantita Then
                                commandText = commandText & " AVANZAMENTOFATTURAZIONE='C',"
                                commandText = commandText & " AVANZAMENTOBOLLETTAZIONE='C',"
                            Else
                                If oRigaOrdVen_Ori.Saldato Then
                                    commandText = commandText & " AVANZAMENTOFATTURAZIONE='C',"
                                    commandText = commandText & " AVANZAMENTOBOLLETTAZIONE='C',"
                                Else
                                    If QtaFattTot > 0 Then
                                        commandText = commandText & " AVANZAMENTOFATTURAZIONE='P',"
                                        commandText = commandText & " AVANZAMENTOBOLLETTAZIONE='P',"
                                    Else
                                        ' A negative invoiced total matches none of these tests,
                                        ' so no progress fragment is added and the stored code is
                                        ' left as it was.
                                        If QtaFattTot = 0 Then
                                            commandText = commandText & " AVANZAMENTOFATTURAZIONE='N',"
                                            commandText = commandText & " AVANZAMENTOBOLLETTAZIONE='N',"
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' Complete only when invoiced quantity reaches the ordered quantity and
                        ' also equals the delivered quantity: ordered 10, delivered 10, invoiced
                        ' 10 gives 'C'; ordered 10, delivered 12, invoiced 10 gives 'P'.
                        If QtaFattTot >= oRigaOrdVen_Ori.Quantita AndAlso QtaFattTot = oRigaOrdVen_Ori.QuantitaBollettazione Then
                            commandText = commandText & " AVANZAMENTOFATTURAZIONE='C',"
                        Else
                            If oRigaOrdVen_Ori.Saldato AndAlso QtaFattTot = oRigaOrdVen_Ori.QuantitaBollettazione Then
                                commandText = commandText & " AVANZAMENTOFATTURAZIONE='C',"
                            Else
                                If QtaFattTot > 0 Then
                                    commandText = commandText & " AVANZAMENTOFATTURAZIONE='P',"
                                Else
                                    If QtaFattTot = 0 Then
                                        commandText = commandText & " AVANZAMENTOFATTURAZIONE='N',"
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                ' Stores the latest invoice date, or 0 when the row has no invoice rows.
                commandText = commandText & " DATAFATTURAZIONE=" & DataFatturazioneMax & ","
                ' For proportioned rows the invoiced quantity is written only when nothing is
                ' invoiced (0) or when the invoiced value equals the row value; with a partial
                ' value the stored quantity is kept.
                If oRigaOrdVen_Ori.ProporzionaValoreSuFatt > 0 Then
                    If QtaFattTot = 0 Then
                        commandText = commandText & " QUANTITAFATTURAZIONE=0 "
                    Else
                        If VaFattTot = oRigaOrdVen_Ori.VaTot Then
                            If oRigaOrdVen_Ori.TipoRiga = TipoRigaCicloAttivo.ManodoperaPreventivata OrElse oRigaOrdVen_Ori.TipoRiga = TipoRigaCicloAttivo.ManodoperaNonPreventivata Then
                                ' Fully invoiced labour is recorded as quantity 1 whatever its
                                ' ordered quantity: row value 500 and invoiced value 500 store 1.
                                commandText = commandText & " QUANTITAFATTURAZIONE=1"
                            Else
                                ' ToString follows the current culture, so a comma decimal
                                ' separator is turned into the dot the SQL text needs: 2,5 becomes
                                ' 2.5.
                                commandText = commandText & " QUANTITAFATTURAZIONE=" & Math.Round(QtaFattTot, 4).ToString.Replace(",", ".")
                            End If
                        Else
                            ' With no quantity fragment the SET list would end in a comma right
                            ' before WHERE, which would make the statement invalid.
                            If commandText.Trim.EndsWith(",") Then
                                commandText = commandText.Trim.TrimEnd(",")
                            End If
                        End If
                    End If
                Else
                    commandText = commandText & " QUANTITAFATTURAZIONE=" & Math.Round(QtaFattTot, 4).ToString.Replace(",", ".")
                End If

                commandText = commandText & " WHERE CHIAVE=" & oRigaOrdVen_Ori.Chiave
                cmd = New OdbcCommand(commandText, dbData, dbDataTran)
                ' Exactly one row must be updated; zero or several make the method fail, so the
                ' caller's transaction can be rolled back.
                If cmd.ExecuteNonQuery <> 1 Then
                    Throw New Exception("er_AggiornaAvanzamentoFatturazioneRigaOrdineVendita")
                End If
            End If

            ' The header is recomputed after the row UPDATE and on the same transaction, so it
            ' reads the row status just written.
            If aggAvanzFattOrdVen Then
                If Not AggiornaAvanzamentoFatturazioneTestataOrdineVendita(dbData, dbDataTran, oRigaOrdVen_Ori.ChiaveOrdine) Then
                    Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataOrdineVendita")
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same own-transaction pattern as the row wrapper above: commit only on True, otherwise roll
    ''' back, log and return False.
    ''' </summary>
    Public Function AggiornaAvanzamentoFatturazioneTestataOrdineVendita(ByVal ChiaveOrdine As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not AggiornaAvanzamentoFatturazioneTestataOrdineVendita(DBdata, DBdataTran, ChiaveOrdine) Then
                Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataOrdineVendita")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Derives the header status from the goods, expense and labour rows of the order and writes it
    ''' with the latest invoice date and the total invoiced value; it does not commit.
    ''' </summary>
    Public Function AggiornaAvanzamentoFatturazioneTestataOrdineVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As Boolean
        Try
            ' Despite its name this holds the latest DataFatturazione among the rows, not a
            ' quantity.
            Dim QtaFatturateTot As Integer = 0
            Dim QtaParzialmenteFatturateTot As Integer = 0
            Dim QtaNonFatturateTot As Integer = 0
            Dim QtaCompletamenteFatturateTot As Integer = 0
            Dim TotaleConPrezzoScontatoNoIvaEsenteFatturato As Decimal = 0
            ' Descriptive rows are left out of the filter, so they never affect the header status
            ' or value.
            Dim FiltroTipoRiga As String = TipoRigaCicloAttivo.Merce & "," & TipoRigaCicloAttivo.SpeseAccessorie & "," & TipoRigaCicloAttivo.ManodoperaPreventivata & "," & TipoRigaCicloAttivo.ManodoperaNonPreventivata
            Dim ArrRigheOrdineV As ArrayList = RecuperaRigheOrdineVendita(DBdata, DBdataTran, ChiaveOrdine, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, FiltroTipoRiga, "", "", "", 0, 0)
            For Each dt As RigaOrdine In ArrRigheOrdineV
                If dt.DataFatturazione > QtaFatturateTot Then
                    QtaFatturateTot = dt.DataFatturazione
                End If
                ' Rows with a progress value other than these three are not counted in any bucket.
                Select Case dt.AvanzamentoFatturazione
                    Case Avanzamento.Completata
                        QtaCompletamenteFatturateTot = QtaCompletamenteFatturateTot + 1
                    Case Avanzamento.Parziale
                        QtaParzialmenteFatturateTot = QtaParzialmenteFatturateTot + 1
                    Case Avanzamento.NonIniziata
                        QtaNonFatturateTot = QtaNonFatturateTot + 1
                End Select
                ' Invoiced value is the discounted unit price times the invoiced quantity: price
                ' 12.50 with 4 invoiced adds 50.
                Dim PrezzoRigaOrdine As Decimal = CalcolaPrezzoScontatoRigaOrdine(dt)
                TotaleConPrezzoScontatoNoIvaEsenteFatturato = TotaleConPrezzoScontatoNoIvaEsenteFatturato + (PrezzoRigaOrdine * dt.QuantitaFatturazione)
            Next

            ' All counted rows complete gives 'C'; only not-started rows, or no rows at all, gives
            ' 'N'; any partial row or any mix gives 'P'. Example: 2 complete and 1 not started
            ' gives 'P'.
            Dim AvanzamentoFattura As Avanzamento = Avanzamento.Completata
            If QtaCompletamenteFatturateTot > 0 AndAlso QtaParzialmenteFatturateTot = 0 AndAlso QtaNonFatturateTot = 0 Then
                AvanzamentoFattura = Avanzamento.Completata
            ElseIf QtaCompletamenteFatturateTot = 0 AndAlso QtaParzialmenteFatturateTot = 0 AndAlso QtaNonFatturateTot > 0 Then
                AvanzamentoFattura = Avanzamento.NonIniziata
            ElseIf QtaCompletamenteFatturateTot = 0 AndAlso QtaParzialmenteFatturateTot = 0 AndAlso QtaNonFatturateTot = 0 Then
                AvanzamentoFattura = Avanzamento.NonIniziata
            Else
                AvanzamentoFattura = Avanzamento.Parziale
            End If

            Dim commandText As String
            commandText = "UPDATE dt_ordven_head"
            commandText = commandText & " SET PWDATA=CURRENT_TIMESTAMP,"
            commandText = commandText & " PWUTENTE='" & Login.Utente & "',"
            commandText = commandText & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Select Case AvanzamentoFattura
                Case Avanzamento.Completata
                    commandText = commandText & " AVANZAMENTOFATTURAZIONE='C',"
                Case Avanzamento.Parziale
                    commandText = commandText & " AVANZAMENTOFATTURAZIONE='P',"
                Case Avanzamento.NonIniziata
                    commandText = commandText & " AVANZAMENTOFATTURAZIONE='N',"
            End Select
            ' Writes the latest row invoice date, 0 when no row has one.
            commandText = commandText & " DATAFATTURAZIONE=" & QtaFatturateTot & " , "
            ' The value is written unrounded; the comma-to-dot replacement keeps the SQL literal
            ' valid under cultures that use a comma.
            commandText = commandText & " VALOREFATTURAZIONE=" & TotaleConPrezzoScontatoNoIvaEsenteFatturato.ToString.Replace(",", ".")
            commandText = commandText & " WHERE CHIAVE=" & ChiaveOrdine
            Dim cmd As OdbcCommand = New OdbcCommand(commandText, DBdata, DBdataTran)
            ' Exactly one header must be updated, otherwise the method returns False.
            If cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataOrdineVendita")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing on failure and an empty list when nothing matches, so callers must tell the
    ''' two apart.
    ''' </summary>
    Public Function RecuperaChiaviOrdiniNonBollettatiCompletamenteDaCodiceProdottoNiU(ByVal CodiceProdotto As String) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim arrChiaviOrdiniNonBollettatiDaCodiceProdotto As ArrayList = RecuperaChiaviOrdiniNonBollettatiCompletamenteDaCodiceProdottoNiU(DBData, CodiceProdotto)
            DBData.Close()
            Return arrChiaviOrdiniNonBollettatiDaCodiceProdotto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs without a transaction and returns the distinct order keys from the view vl_ordven that
    ''' have a row with this article code, delivery progress 'N' or 'P', and INUSE=0.
    ''' </summary>
    Public Function RecuperaChiaviOrdiniNonBollettatiCompletamenteDaCodiceProdottoNiU(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String) As ArrayList
        Try
            Dim arrChiaviOrdiniNonBollettatiDaCodiceProdotto As New ArrayList
            Dim commandText As String
            commandText = "SELECT DISTINCT CHIAVEORDINE FROM vl_ordven WHERE CODICEARTICOLO='" & Utility.ValidateString(CodiceProdotto, MatchType.UpperCase) & "'"
            commandText = commandText & " AND (AVANZAMENTOBOLLETTAZIONE='N' OR AVANZAMENTOBOLLETTAZIONE='P')"
            commandText = commandText & " AND INUSE=0"
            Dim da As OdbcDataAdapter = New OdbcDataAdapter(commandText, DBdata)
            Dim dt As DataTable = New DataTable
            da.Fill(dt)
            ' dr is late-bound here, so the CHIAVEORDINE value is added as whatever Object the
            ' provider returned.
            For Each dr In dt.Rows
                arrChiaviOrdiniNonBollettatiDaCodiceProdotto.Add(dr("CHIAVEORDINE"))
            Next
            Return arrChiaviOrdiniNonBollettatiDaCodiceProdotto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaChiaviOrdiniNonFatturatiCompletamenteNiU(ByVal ClieFatt As String, ByVal FiltroCausali As String, Optional ByVal DataDocDa As Integer = 0, Optional ByVal DataDocA As Integer = 0, Optional ByVal ModalitaPagamento As String = "", Optional ByVal NumeroOrdine As String = "") As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Opens a connection without a transaction and forwards all filters; the connection is
            ' closed in every case.
            Dim arrChiaviOrdini As ArrayList = RecuperaChiaviOrdiniNonFatturatiCompletamenteNiU(DBData, ClieFatt, FiltroCausali, DataDocDa, DataDocA, ModalitaPagamento, NumeroOrdine)
            DBData.Close()
            Return arrChiaviOrdini
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function RecuperaChiaviOrdiniNonFatturatiCompletamenteNiU(ByRef DBData As OdbcConnection, ByVal ClieFatt As String, ByVal FiltroCausali As String, Optional ByVal DataDocDa As Integer = 0, Optional ByVal DataDocA As Integer = 0, Optional ByVal ModalitaPagamento As String = "", Optional ByVal NumeroOrdine As String = "") As ArrayList
        Try
            ' Passing Nothing as the transaction makes the command below run outside any
            ' transaction.
            Return RecuperaChiaviOrdiniNonFatturatiCompletamenteNiU(DBData, Nothing, ClieFatt, FiltroCausali, DataDocDa, DataDocA, ModalitaPagamento, NumeroOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Selects headers of the billing customer that are not fully invoiced ('N' or 'P') and have
    ''' INUSE=0, narrowed by causal, order date range, payment method and order number.
    ''' </summary>
    Public Function RecuperaChiaviOrdiniNonFatturatiCompletamenteNiU(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ClieFatt As String, ByVal FiltroCausali As String, Optional ByVal DataDocDa As Integer = 0, Optional ByVal DataDocA As Integer = 0, Optional ByVal ModalitaPagamento As String = "", Optional ByVal NumeroOrdine As String = "") As ArrayList
        Try
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim CausaliVendita As String
            ' Sales causals of the sale type come back as a comma-separated string and are turned
            ' into an IN list below.
            CausaliVendita = FunzioniAnagrafiche.RecuperaCausaliVenditaDaTipo(DBdata, DBDataTran, FunzioniAnagrafiche.TipoCausaleVendita.Vendita)
            Dim arrChiaviOrdini As New ArrayList
            Dim parametri As New List(Of String)
            Dim commandText As String
            commandText = "SELECT CHIAVE FROM dt_ordven_head WHERE CLIENTEFATTURAZIONE='" & Utility.ValidateString(ClieFatt, MatchType.UpperCase) & "'"
            commandText = commandText & " AND (AVANZAMENTOFATTURAZIONE='N' OR AVANZAMENTOFATTURAZIONE='P')"
            If FiltroCausali <> "" Then
                ' A comma-separated filter becomes a quoted IN list: "A,B" gives CAUSALE IN
                ' ('A','B').
                commandText = commandText & " AND CAUSALE IN ('" & FiltroCausali.Replace("'", "''").Replace(",", "','") & "')"
            End If
            ' Both causal conditions are joined with AND, so only causals in both lists pass; when
            ' no sales causal exists, only headers with an empty causal match.
            If (CausaliVendita & "").Trim <> "" Then
                commandText = commandText & " AND CAUSALE IN('" & CausaliVendita.Replace(",", "','") & "')"
            Else
                commandText = commandText & " AND CAUSALE=''"
            End If
            commandText = commandText & " AND INUSE=0"
            ' Dates are integers and 0 means that bound is not applied.
            If DataDocDa > 0 Then commandText = commandText & " AND DATAORDINE>=" & DataDocDa
            If DataDocA > 0 Then commandText = commandText & " AND DATAORDINE<=" & DataDocA
            If ModalitaPagamento <> "" Then
                ' ODBC parameters are positional, so the ? markers are bound in the order values
                ' are added to parametri, which matches the order they appear in the SQL.
                commandText = commandText & " AND MODALITAPAGAMENTO=?"
                parametri.Add(ModalitaPagamento)
            End If
            If (NumeroOrdine & "").Trim <> "" Then
                commandText = commandText & " AND NUMEROORDINE=?"
                parametri.Add(NumeroOrdine)
            End If

            Dim cmd As OdbcCommand = New OdbcCommand(commandText, DBdata)
            If DBDataTran IsNot Nothing Then
                ' The command is rebuilt so it joins the caller's transaction when one is
                ' supplied.
                cmd = New OdbcCommand(commandText, DBdata, DBDataTran)
            End If
            For Each parametro As String In parametri
                cmd.Parameters.AddWithValue("?", parametro)
            Next
            Dim dr As OdbcDataReader = cmd.ExecuteReader()
            While dr.Read
                arrChiaviOrdini.Add(dr("CHIAVE"))
            End While
            dr.Close()
            Return arrChiaviOrdini
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens two connections, one passed as the working connection and one as the read connection,
    ''' and forwards with no transaction; ModalitaPagamento defaults to a double-quote character
    ''' rather than an empty string and is passed on unchanged.
    ''' </summary>
    Public Function RecuperaChiaviOrdiniNonFatturatiCompletamente_DaRigheNiU(ByVal ClieFatt As String, ByVal CausaleVendita As String, ByVal FatturazioneSingola As BooleanFilter, Optional ByVal DataDocDa As Integer = 0, Optional ByVal DataDocA As Integer = 0, Optional ByVal ModalitaPagamento As String = Chr(34), Optional ByVal FiltroTipoRiga As String = "", Optional ByVal FiltroIntestatario As String = "", Optional ByVal FiltroModSped As String = Nothing, Optional ByVal FiltroModCons As String = Nothing, Optional ByVal ApplicaFiltroSconto As Boolean = False, Optional ByVal FiltroScPag As Decimal = 0, Optional ByVal FiltroBancaApp As String = Nothing, Optional ByVal FiltroBancaClie As String = Nothing) As ArrayList
        Dim DBData As New OdbcConnection
        Dim DBDataRead As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()
            Dim arrDistintaChiaveOrdini As ArrayList
            arrDistintaChiaveOrdini = RecuperaChiaviOrdiniNonFatturatiCompletamente_DaRigheNiU(DBData, Nothing, DBDataRead, ClieFatt, CausaleVendita, FatturazioneSingola, DataDocDa, DataDocA, ModalitaPagamento, FiltroTipoRiga, FiltroIntestatario, FiltroModSped, FiltroModCons, ApplicaFiltroSconto, FiltroScPag, FiltroBancaApp, FiltroBancaClie)
            DBData.Close()
            DBDataRead.Close()
            Return arrDistintaChiaveOrdini
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
            If Not DBDataRead.State = ConnectionState.Closed Then
                DBDataRead.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's connection but opens and always closes its own read connection, forwarding
    ''' with no transaction.
    ''' </summary>
    Public Function RecuperaChiaviOrdiniNonFatturatiCompletamente_DaRigheNiU(ByRef DBData As OdbcConnection, ByVal ClieFatt As String, ByVal CausaleVendita As String, ByVal FatturazioneSingola As BooleanFilter, Optional ByVal DataDocDa As Integer = 0, Optional ByVal DataDocA As Integer = 0, Optional ByVal ModalitaPagamento As String = Chr(34), Optional ByVal FiltroTipoRiga As String = "", Optional ByVal FiltroIntestatario As String = "", Optional ByVal FiltroModSped As String = Nothing, Optional ByVal FiltroModCons As String = Nothing, Optional ByVal ApplicaFiltroSconto As Boolean = False, Optional ByVal FiltroScPag As Decimal = 0, Optional ByVal FiltroBancaApp As String = Nothing, Optional ByVal FiltroBancaClie As String = Nothing) As ArrayList
        Dim DBDataRead As New OdbcConnection

        Try
            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()
            Dim arrDistintaChiaveOrdini As ArrayList
            arrDistintaChiaveOrdini = RecuperaChiaviOrdiniNonFatturatiCompletamente_DaRigheNiU(DBData, Nothing, DBDataRead, ClieFatt, CausaleVendita, FatturazioneSingola, DataDocDa, DataDocA, ModalitaPagamento, FiltroTipoRiga, FiltroIntestatario, FiltroModSped, FiltroModCons, ApplicaFiltroSconto, FiltroScPag, FiltroBancaApp, FiltroBancaClie)
            DBDataRead.Close()
            Return arrDistintaChiaveOrdini
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBDataRead.State = ConnectionState.Closed Then
                DBDataRead.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Both connections come from the caller and are left open; the call is forwarded with Nothing
    ''' as the transaction.
    ''' </summary>
    Public Function RecuperaChiaviOrdiniNonFatturatiCompletamente_DaRigheNiU(ByRef DBData As OdbcConnection, ByRef DbDataRead As OdbcConnection, ByVal ClieFatt As String, ByVal CausaleVendita As String, ByVal FatturazioneSingola As BooleanFilter, Optional ByVal DataDocDa As Integer = 0, Optional ByVal DataDocA As Integer = 0, Optional ByVal ModalitaPagamento As String = Chr(34), Optional ByVal FiltroTipoRiga As String = "", Optional ByVal FiltroIntestatario As String = "", Optional ByVal FiltroModSped As String = Nothing, Optional ByVal FiltroModCons As String = Nothing, Optional ByVal ApplicaFiltroSconto As Boolean = False, Optional ByVal FiltroScPag As Decimal = 0, Optional ByVal FiltroBancaApp As String = Nothing, Optional ByVal FiltroBancaClie As String = Nothing) As ArrayList
        Try
            Return RecuperaChiaviOrdiniNonFatturatiCompletamente_DaRigheNiU(DBData, Nothing, DbDataRead, ClieFatt, CausaleVendita, FatturazioneSingola, DataDocDa, DataDocA, ModalitaPagamento, FiltroTipoRiga, FiltroIntestatario, FiltroModSped, FiltroModCons, ApplicaFiltroSconto, FiltroScPag, FiltroBancaApp, FiltroBancaClie)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
End Class
