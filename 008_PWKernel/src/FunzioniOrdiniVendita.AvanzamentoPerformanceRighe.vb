' Keeps sales order data in step through ODBC commands whose "?" placeholders are bound by
' position, so every parameter list must follow its SQL text. The procurement update recomputes a
' header's status and date from its rows. The key query gathers orders that still have uninvoiced
' quantity under optional filters. The two row writers rewrite a pricing row and insert a
' performance row. Every write stamps user and program from Login and must touch exactly one row,
' otherwise it throws. Errors are logged and answered with False or Nothing, while commit and
' rollback stay with the caller's transaction.
Partial Public Class FunzioniOrdiniVendita

    'Stato di approvvigionamento della testata dalle righe (come AggiornaAvanzamentoAllestimentoTestataOrdineVendita): C tutte complete, N nessuna iniziata, P altrimenti; data = la più recente.
    Public Function AggiornaAvanzamentoApprovigionamentoTestataOrdineVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As Boolean
        Try
            ' MaxData starts at 0, so when no row is counted the header gets date 0.
            Dim MaxData As Integer = 0, NumC As Integer = 0, NumP As Integer = 0, NumN As Integer = 0
            For Each R As RigaOrdine In RecuperaRigheOrdineVendita(DBdata, DBdataTran, ChiaveOrdine)
                ' Only rows of type RigaMateriale, DescrizioneGenerica or RigaDDP are counted;
                ' other rows change neither the date nor the counters.
                If Not (R.TipoRiga <> TipoRigaCicloAttivo.RigaMateriale AndAlso R.TipoRiga <> TipoRigaCicloAttivo.DescrizioneGenerica) OrElse R.TipoRiga = TipoRigaCicloAttivo.RigaDDP Then
                    If R.DataApprovigionamento > MaxData Then MaxData = R.DataApprovigionamento
                    Select Case R.AvanzamentoApprovigionamento
                        Case Avanzamento.Completata : NumC += 1
                        Case Avanzamento.NonIniziata : NumN += 1
                        Case Else : NumP += 1
                    End Select
                End If
            Next
            ' Examples: C=2, P=0, N=0 gives "C"; C=2, N=1 gives "P"; no counted rows gives "N",
            ' since all counters are zero.
            Dim Stato As String = If(NumC > 0 AndAlso NumP = 0 AndAlso NumN = 0, "C", If(NumC = 0 AndAlso NumP = 0, "N", "P"))
            Dim Cmd As New OdbcCommand("UPDATE dt_ordven_head SET PWDATA=CURRENT_TIMESTAMP,PWUTENTE=?,PWPROGRAMMA=?,AVANZAMENTOAPPROVIGIONAMENTO=?,DATAAPPROVIGIONAMENTO=? WHERE CHIAVE=?", DBdata, DBdataTran)
            ' The order must match the placeholders: user, program, status, date, then the key in
            ' WHERE.
            For Each V As Object In New Object() {If(Login.Utente, ""), If(Login.ApplicazioneDelTab, ""), Stato, MaxData, ChiaveOrdine}
                Cmd.Parameters.AddWithValue("@P" & Cmd.Parameters.Count, V)
            Next
            ' A missing key affects 0 rows and also throws, so the caller sees False instead of a
            ' silent no-op.
            If Cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_AggiornaAvanzamentoApprovigionamentoTestataOrdineVendita_" & ChiaveOrdine)
            Return True
        Catch ex As Exception
            ' No rollback here, so the caller decides what to do with its transaction after a
            ' False.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    'Chiavi degli ordini (non in uso) del cliente di fatturazione con righe non completamente fatturate dei tipi in FiltroTipoRiga; filtri come RecuperaChiaviDDTNonEvaseCompletamenteNiU. Nothing su errore.
    Public Function RecuperaChiaviOrdiniNonFatturatiCompletamente_DaRigheNiU(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DbDataRead As OdbcConnection, ByVal ClieFatt As String, ByVal CausaleVendita As String,
            ByVal FatturazioneSingola As BooleanFilter, ByVal DataDocDa As Integer, ByVal DataDocA As Integer, ByVal ModalitaPagamento As String, ByVal FiltroTipoRiga As String, ByVal FiltroIntestatario As String,
            ByVal FiltroModSped As String, ByVal FiltroModCons As String, ByVal ApplicaFiltroSconto As Boolean, ByVal FiltroScPag As Decimal, ByVal FiltroBancaApp As String, ByVal FiltroBancaClie As String) As ArrayList
        Try
            Dim P As New List(Of Object)
            ' DISTINCT is needed because an order with several matching rows would otherwise
            ' return its key once per row.
            Dim Sql As String = "SELECT DISTINCT H.CHIAVE FROM dt_ordven_head H INNER JOIN dt_ordven_rows R ON R.CHIAVEORDINE=H.CHIAVE WHERE (H.STATO='' OR H.STATO IS NULL) AND (R.STATO='' OR R.STATO IS NULL)" &
                " AND (H.DITTA IS NULL OR H.DITTA='' OR H.DITTA=?) AND H.CLIENTEFATTURAZIONE=? AND H.INUSE=0 AND R.INUSE=0 AND H.AVANZAMENTOFATTURAZIONE IN ('N','P')" &
                " AND (R.QUANTITA-R.QUANTITAFATTURAZIONE)>0 AND R.SALDATO='false'"
            ' Company and customer fill the first two placeholders; each optional filter below
            ' appends its value in the same order as its SQL fragment. A header with an empty or
            ' null DITTA matches any company.
            P.Add(If(Login.Azienda, "")) : P.Add(If(ClieFatt, ""))
            If If(CausaleVendita, "") <> "" Then Sql &= " AND H.CAUSALE=?" : P.Add(CausaleVendita)
            ' The list is written into the SQL, not bound; CInt normalises each item, so " 1, 5"
            ' becomes "1,5", and a non-numeric item throws, giving Nothing.
            If If(FiltroTipoRiga, "").Trim <> "" Then Sql &= " AND R.TIPORIGA IN (" & String.Join(",", FiltroTipoRiga.Split(","c).Select(Function(x) CStr(CInt(x.Trim)))) & ")"
            ' SI and SI_Filtro both match BLKDDTINFAT 1 or 2; any other value except Tutti matches
            ' 0.
            If FatturazioneSingola <> BooleanFilter.Tutti Then Sql &= If(FatturazioneSingola = BooleanFilter.SI OrElse FatturazioneSingola = BooleanFilter.SI_Filtro, " AND H.BLKDDTINFAT IN (1,2)", " AND H.BLKDDTINFAT=0")
            ' A bound of 0 or less disables that side of the date range.
            If DataDocDa > 0 Then Sql &= " AND H.DATAORDINE>=?" : P.Add(DataDocDa)
            If DataDocA > 0 Then Sql &= " AND H.DATAORDINE<=?" : P.Add(DataDocA)
            ' A double quote disables this filter just like Nothing; an empty string still filters
            ' for an empty payment mode.
            If ModalitaPagamento IsNot Nothing AndAlso ModalitaPagamento <> Chr(34) Then Sql &= " AND H.MODALITAPAGAMENTO=?" : P.Add(ModalitaPagamento)
            If If(FiltroIntestatario, "") <> "" Then Sql &= " AND H.INTESTATARIO=?" : P.Add(FiltroIntestatario)
            ' These filters are skipped only for Nothing, so "" selects headers whose column is
            ' empty.
            If FiltroModSped IsNot Nothing Then Sql &= " AND H.MODALITASPEDIZIONE=?" : P.Add(FiltroModSped)
            If FiltroModCons IsNot Nothing Then Sql &= " AND H.MODALITACONSEGNA=?" : P.Add(FiltroModCons)
            ' Rounding to 6 decimals keeps the bound value consistent with the rounding used when
            ' discounts are written.
            If ApplicaFiltroSconto Then Sql &= " AND H.SCONTOPAGAMENTO=?" : P.Add(Math.Round(FiltroScPag, 6))
            If FiltroBancaApp IsNot Nothing Then Sql &= " AND H.BANCAAPPOGGIO=?" : P.Add(FiltroBancaApp)
            If FiltroBancaClie IsNot Nothing Then Sql &= " AND H.BANCACLIENTE=?" : P.Add(FiltroBancaClie)
            ' With a Nothing transaction the query runs outside any transaction; keys come back in
            ' ascending order.
            Dim Cmd As OdbcCommand = If(DBDataTran Is Nothing, New OdbcCommand(Sql & " ORDER BY H.CHIAVE", DBData), New OdbcCommand(Sql & " ORDER BY H.CHIAVE", DBData, DBDataTran))
            For Each V As Object In P
                Cmd.Parameters.AddWithValue("@P" & Cmd.Parameters.Count, V)
            Next
            Dim Ris As New ArrayList
            Using Rd As OdbcDataReader = Cmd.ExecuteReader()
                While Rd.Read() : Ris.Add(Rd("CHIAVE")) : End While
            End Using
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing tells a failure apart from an empty list, which means no matching orders.
            Return Nothing
        End Try
    End Function

    'Come FunzioniOfferteVendita.ModificaRigaRicalcoloPrzNetto, su dt_ordven_rows_rp.
    Public Function ModificaRigaRicalcoloPrzNetto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As String, ByVal Promozione As Integer, ByVal UM As String, ByVal Quantita As Decimal, ByVal Prezzo As Decimal,
            ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal,
            ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal) As Boolean
        Try
            Dim Cmd As New OdbcCommand("UPDATE dt_ordven_rows_rp SET PWDATA=CURRENT_TIMESTAMP,PWUTENTE=?,PWPROGRAMMA=?,PROMOZIONE=?,UM=?,QUANTITA=?,PREZZO=?,SCONTO1=?,SCONTO2=?,SCONTO3=?,SCONTO4=?," &
                                       "SCONTO5=?,SCONTO6=?,SCONTO7=?,SCONTO8=?,SCONTO9=?,SCONTONC=? WHERE CHIAVE=?", DBdata, DBdataTran)
            ' CInt on Chiave throws for non-numeric text, which ends in False before anything is
            ' written.
            For Each V As Object In New Object() {If(Login.Utente, ""), If(Login.ApplicazioneDelTab, ""), Promozione, If(UM, ""), Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, CInt(Chiave)}
                ' Each Decimal is rounded to 6 places, for example 1.23456789 becomes 1.234568;
                ' integers and strings pass unchanged.
                Cmd.Parameters.AddWithValue("@P" & Cmd.Parameters.Count, If(TypeOf V Is Decimal, Math.Round(CDec(V), 6), V))
            Next
            If Cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ModificaRigaRicalcoloPrzNetto_" & Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    'Scrive la riga di dt_ordven_rows_perf (colonne lette da RiempiStrutturaperformanceOrdVenRow).
    Public Function inserisciPerformanceOrdVenRow(ByRef DBData As OdbcConnection, ByRef DbDataTrans As OdbcTransaction, ByVal chiaveRigaOrd As Integer, ByVal chiaveOrdine As Integer, ByVal dtSAro As Integer, ByVal dtSAov As Integer,
            ByVal qtSAit As Decimal, ByVal qtSAl1 As Decimal, ByVal qtSAl2 As Decimal, ByVal qtRKit As Decimal, ByVal qtRKl1 As Decimal, ByVal qtRKl2 As Decimal, ByVal noRKit As Integer, ByVal noRKl1 As Integer, ByVal noRKl2 As Integer,
            ByVal qtPKit As Decimal, ByVal qtPKl1 As Decimal, ByVal qtPKl2 As Decimal, ByVal noPKit As Integer, ByVal noPKl1 As Integer, ByVal noPKl2 As Integer, ByVal noRKit_Ord As Integer, ByVal noRKl1_Ord As Integer,
            ByVal noRKl2_Ord As Integer, ByVal noPKit_Ord As Integer, ByVal noPKl1_Ord As Integer, ByVal noPKl2_Ord As Integer, ByVal CostoCons As Decimal, ByVal GGSped As Integer, ByVal DTS1RO As Integer, ByVal DTS1SI As Integer) As Boolean
        Try
            ' Campi and Valori must stay aligned one to one; a column added to one list must be
            ' added to the other in the same position.
            Dim Campi As String = "CHIAVERIGAORD,CHIAVEORDINE,DTSARO,DTSAOV,QTSAIT,QTSAL1,QTSAL2,QTRKIT,QTRKL1,QTRKL2,NORKIT,NORKL1,NORKL2,QTPKIT,QTPKL1,QTPKL2,NOPKIT,NOPKL1,NOPKL2," &
                "NORKIT_ORD,NORKL1_ORD,NORKL2_ORD,NOPKIT_ORD,NOPKL1_ORD,NOPKL2_ORD,COSTOCONS,GGSPED,DTS1RO,DTS1SI"
            Dim Valori() As Object = {chiaveRigaOrd, chiaveOrdine, dtSAro, dtSAov, qtSAit, qtSAl1, qtSAl2, qtRKit, qtRKl1, qtRKl2, noRKit, noRKl1, noRKl2, qtPKit, qtPKl1, qtPKl2, noPKit, noPKl1, noPKl2,
                noRKit_Ord, noRKl1_Ord, noRKl2_Ord, noPKit_Ord, noPKl1_Ord, noPKl2_Ord, CostoCons, GGSped, DTS1RO, DTS1SI}
            ' The VALUES list has three fixed placeholders for user, program and company, followed
            ' by one "?" per element of Valori, 29 in all, so the count follows the array.
            Dim Cmd As New OdbcCommand("INSERT INTO dt_ordven_rows_perf (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO," & Campi & ") VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,''" &
                String.Concat(Enumerable.Repeat(",?", Valori.Length)) & ")", DBData, DbDataTrans)
            ' Login values go first because their placeholders come before the Campi columns.
            For Each V As Object In New Object() {If(Login.Utente, ""), If(Login.ApplicazioneDelTab, ""), If(Login.Azienda, "")}.Concat(Valori)
                Cmd.Parameters.AddWithValue("@P" & Cmd.Parameters.Count, V)
            Next
            If Cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_inserisciPerformanceOrdVenRow_" & chiaveRigaOrd)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class

Partial Public Class FunzioniOrdiniVendita

    'Tipi riga (TIPORIGA) delle righe articolo, per filtrare le righe ordine nella notifica delle evasioni parziali.
    Public Enum TipoRiga
        ''' <summary>
        ''' Members take their values from TipoRigaCicloAttivo, so they compare directly with stored
        ''' TIPORIGA values.
        ''' </summary>
        Codice = TipoRigaCicloAttivo.Prodotto
        CicloAttivo = TipoRigaCicloAttivo.RigaProdotto
    End Enum

End Class

Partial Public Class FunzioniOrdiniVendita

    'Tipo di registrazione passato ai listini come TipoOrdine.
    Public Enum TipoRegistrazione
        Ordine = TipoOrdine.Vendita
    End Enum

    'Tipi riga ordine usati come filtro TIPORIGA: righe di spesa.
    Public Enum TipoRigaOrdine
        RigaSpese = TipoRigaCicloAttivo.SpeseAccessorie
    End Enum

End Class
