' Computes debit and credit totals for a summary account by walking its tree of child summary
' groups and summing the balances of the ledger accounts found at each level. It also offers
' overloads that report whether an account appears in ledger rows. The tree walk reads account
' lists on a connection it opens itself, but reads balances through the caller's connection and
' transaction, adding each result into the caller's ByRef totals. The presence checks work in
' layers: overloads without a connection open one, overloads without a transaction pass Nothing,
' and each delegates to the overload with more parameters. Each overload logs any exception and
' returns stResult.Errore.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniContabilita


    '****************************
    '*                          *
    '*      CALCOLO  SALDI      *
    '*                          *
    '****************************

    Public Sub CalcolaSaldoContoRiepLiv0(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodConto As String, ByVal FiltroStampaValuta As String, ByVal FiltroSezReg As String, ByRef TotDare As Decimal, ByRef TotAvere As Decimal, ByVal DataCalcoloDa As Integer, ByVal DataCalcoloA As Integer, ByVal UltimoSaldo As Boolean, ByVal ColonnaData As String, ByVal SezConto As FunzioniAnagraficheCoge.SezConto, ByVal StrCausaliDaEscl As String, ByVal LivelloRiclassificato As Integer)

        ' CalcolaSaldoContoRiepLiv0 adds into TotDare and TotAvere without zeroing them first, so
        ' a caller must pass zeros unless it wants these totals stacked on earlier values. The
        ' connection is declared before Try so that Finally can see it and close it on every exit
        ' path.
        Dim DBaziendaLocal As New OdbcConnection

        Try
            'apro la connessione
            DBaziendaLocal.ConnectionString = Me.Login.DBAziendaString
            ' This connection serves only the configuration and chart-of-accounts lookups, each
            ' called with a Nothing transaction. Every balance is read through the caller's DBdata
            ' and DBdataTran, so the lookups run outside that transaction.
            DBaziendaLocal.Open()

            Dim objAnagCoge As New FunzioniAnagraficheCoge(Me.Login)
            Dim objFunzionePegasoWeb As New FunzioniPegasoWeb(Me.Login)

            'settaggio default configurazione contabilita
            Dim PianoRicl1 As Integer = CType(objFunzionePegasoWeb.RecuperaValoreDefConfConta(DBaziendaLocal, "PIANORICL1"), Integer)
            Dim PianoRicl2 As Integer = CType(objFunzionePegasoWeb.RecuperaValoreDefConfConta(DBaziendaLocal, "PIANORICL2"), Integer)
            Dim PianoRicl3 As Integer = CType(objFunzionePegasoWeb.RecuperaValoreDefConfConta(DBaziendaLocal, "PIANORICL3"), Integer)

            Dim TotaleDare As Decimal = 0
            Dim TotaleAvere As Decimal = 0
            Dim HashContiConSaldi As Hashtable = Nothing
            Dim ArrayChildsGruppiConti As ArrayList = Nothing
            Dim ArrayChildsConti As ArrayList = Nothing

            ''''CARICA TUTTI i conti che appartengono ALLA SEZIONE DEL CONTO di RIEPILOGO cercato e visualizzati i relativi saldi
            ArrayChildsConti = objAnagCoge.RecuperaContiDaContoRiepilogo(DBaziendaLocal, Nothing, (CodConto & "").Trim, SezConto, LivelloRiclassificato, PianoRicl1, PianoRicl2, PianoRicl3, False)
            ' A lookup that returns Nothing or an empty list simply adds nothing at that level;
            ' the same guard is repeated for every list below.
            If Not ArrayChildsConti Is Nothing AndAlso ArrayChildsConti.Count > 0 Then
                For Each oConto In ArrayChildsConti


                    ' The cast throws InvalidCastException if the list holds anything other than a
                    ' Conto, which ends the whole calculation through the Catch.
                    Dim ContoChildGrp As FunzioniAnagraficheCoge.Conto = CType(oConto, FunzioniAnagraficheCoge.Conto)

                    ' Zeroing the scratch totals before each call keeps one account's result from
                    ' leaking into the next, since only the caller's TotDare and TotAvere
                    ' accumulate across accounts.
                    TotaleDare = 0
                    TotaleAvere = 0

                    ' For Passivo and Ricavi accounts the two scratch totals are passed to
                    ' CalcolaSaldi in swapped order, so its figures land in the opposite columns.
                    ' Example: if CalcolaSaldi puts 30 in its first total and 80 in its second, an
                    ' Attivo account adds 30 to TotDare and 80 to TotAvere, while a Ricavi account
                    ' adds 80 to TotDare and 30 to TotAvere. Every level below repeats this
                    ' branch.
                    If ContoChildGrp.SezConto = FunzioniAnagraficheCoge.SezConto.Passivo OrElse ContoChildGrp.SezConto = FunzioniAnagraficheCoge.SezConto.Ricavi Then
                        If Not CalcolaSaldi(DBdata, DBdataTran, FiltroStampaValuta, "", (ContoChildGrp.Codice & "").Trim, FiltroSezReg, "", StrCausaliDaEscl, TotaleAvere, TotaleDare, DataCalcoloDa, DataCalcoloA, UltimoSaldo, ColonnaData) Then
                            ' A failed balance is thrown here, logged by the Catch below and
                            ' passed on to the caller, so a partial sum is never returned as a
                            ' full one.
                            Throw New Exception("er_CalcolaSaldi")
                        End If
                    Else
                        ' Any section value other than Passivo or Ricavi keeps the natural order,
                        ' dare first and avere second.
                        If Not CalcolaSaldi(DBdata, DBdataTran, FiltroStampaValuta, "", (ContoChildGrp.Codice & "").Trim, FiltroSezReg, "", StrCausaliDaEscl, TotaleDare, TotaleAvere, DataCalcoloDa, DataCalcoloA, UltimoSaldo, ColonnaData) Then
                            Throw New Exception("er_CalcolaSaldi")
                        End If
                    End If

                    ' The caller's totals grow account by account: two accounts yielding dare 100
                    ' and 50 raise TotDare by 150 in this loop, on top of whatever it held on
                    ' entry.
                    TotDare += TotaleDare
                    TotAvere += TotaleAvere
                Next
            End If

            '''''''' LIV 1
            ArrayChildsGruppiConti = objAnagCoge.RecuperaContiRiepFigliConSezConto(DBaziendaLocal, Nothing, (CodConto & "").Trim, True, SezConto, LivelloRiclassificato, PianoRicl1, PianoRicl2, PianoRicl3)
            If Not ArrayChildsGruppiConti Is Nothing AndAlso ArrayChildsGruppiConti.Count > 0 Then
                ' Each group contributes its own accounts first, then those of its sub-groups,
                ' depth first, before the next sibling group is processed.
                For Each oContoRiep As FunzioniAnagraficheCoge.ContoRiepilogo In ArrayChildsGruppiConti

                    ''''CARICA TUTTI i conti che appartengono al GRUPPO cercato e visualizzati i relativi saldi
                    ArrayChildsConti = objAnagCoge.RecuperaContiDaContoRiepilogo(DBaziendaLocal, Nothing, (oContoRiep.Codice & "").Trim, SezConto, LivelloRiclassificato, PianoRicl1, PianoRicl2, PianoRicl3, False)

                    If Not ArrayChildsConti Is Nothing AndAlso ArrayChildsConti.Count > 0 Then

                        For Each oConto In ArrayChildsConti

                            Dim ContoChildGrp As FunzioniAnagraficheCoge.Conto = CType(oConto, FunzioniAnagraficheCoge.Conto)

                            TotaleDare = 0
                            TotaleAvere = 0
                            'Controllo sulla sezione del conto figlio 
                            If ContoChildGrp.SezConto = FunzioniAnagraficheCoge.SezConto.Passivo OrElse ContoChildGrp.SezConto = FunzioniAnagraficheCoge.SezConto.Ricavi Then
                                If Not CalcolaSaldi(DBdata, DBdataTran, FiltroStampaValuta, "", (ContoChildGrp.Codice & "").Trim, FiltroSezReg, "", StrCausaliDaEscl, TotaleAvere, TotaleDare, DataCalcoloDa, DataCalcoloA, UltimoSaldo, ColonnaData) Then
                                    Throw New Exception("er_CalcolaSaldi")
                                End If
                            Else
                                'Leggo il saldo in valuta
                                If Not CalcolaSaldi(DBdata, DBdataTran, FiltroStampaValuta, "", (ContoChildGrp.Codice & "").Trim, FiltroSezReg, "", StrCausaliDaEscl, TotaleDare, TotaleAvere, DataCalcoloDa, DataCalcoloA, UltimoSaldo, ColonnaData) Then
                                    Throw New Exception("er_CalcolaSaldi")
                                End If
                            End If

                            TotDare += TotaleDare
                            TotAvere += TotaleAvere


                        Next
                    End If

                    ''''''
                    ''Vado sul livello successivo di gruppi figli
                    ''''''


                    'carico i gruppi del livello 2
                    ArrayChildsGruppiConti = objAnagCoge.RecuperaContiRiepFigliConSezConto(DBaziendaLocal, Nothing, (oContoRiep.Codice & "").Trim, True, SezConto, LivelloRiclassificato, PianoRicl1, PianoRicl2, PianoRicl3)

                    If Not ArrayChildsGruppiConti Is Nothing AndAlso ArrayChildsGruppiConti.Count > 0 Then

                        ' Level 2 repeats the level-1 pattern: accounts of the group, then its
                        ' child groups, with the same sign swap per account section.
                        For Each oContoRiep2 As FunzioniAnagraficheCoge.ContoRiepilogo In ArrayChildsGruppiConti

                            ''''CARICA TUTTI i conti che appartengono al GRUPPO cercato e visualizzati i relativi saldi
                            'carico tutti i conti del contoRiepilogo c'è un filtro che li estrae X codice e SezConto
                            ArrayChildsConti = objAnagCoge.RecuperaContiDaContoRiepilogo(DBaziendaLocal, Nothing, (oContoRiep2.Codice & "").Trim, SezConto, LivelloRiclassificato, PianoRicl1, PianoRicl2, PianoRicl3, False)

                            If Not ArrayChildsConti Is Nothing AndAlso ArrayChildsConti.Count > 0 Then

                                For Each oConto In ArrayChildsConti

                                    Dim ContoChildGrp As FunzioniAnagraficheCoge.Conto = CType(oConto, FunzioniAnagraficheCoge.Conto)

                                    TotaleDare = 0
                                    TotaleAvere = 0
                                    'Controllo sulla sezione del conto figlio 
                                    If ContoChildGrp.SezConto = FunzioniAnagraficheCoge.SezConto.Passivo OrElse ContoChildGrp.SezConto = FunzioniAnagraficheCoge.SezConto.Ricavi Then
                                        If Not CalcolaSaldi(DBdata, DBdataTran, FiltroStampaValuta, "", (ContoChildGrp.Codice & "").Trim, FiltroSezReg, "", StrCausaliDaEscl, TotaleAvere, TotaleDare, DataCalcoloDa, DataCalcoloA, UltimoSaldo, ColonnaData) Then
                                            Throw New Exception("er_CalcolaSaldi")
                                        End If
                                    Else
                                        'Leggo il saldo in valuta
                                        If Not CalcolaSaldi(DBdata, DBdataTran, FiltroStampaValuta, "", (ContoChildGrp.Codice & "").Trim, FiltroSezReg, "", StrCausaliDaEscl, TotaleDare, TotaleAvere, DataCalcoloDa, DataCalcoloA, UltimoSaldo, ColonnaData) Then
                                            Throw New Exception("er_CalcolaSaldi")
                                        End If
                                    End If

                                    TotDare += TotaleDare
                                    TotAvere += TotaleAvere


                                Next
                            End If

                            ''''''
                            ''Vado sul livello successivo di gruppi figli
                            ''''''


                            'carico i gruppi del livello 3
                            ArrayChildsGruppiConti = objAnagCoge.RecuperaContiRiepFigliConSezConto(DBaziendaLocal, Nothing, (oContoRiep2.Codice & "").Trim, True, SezConto, LivelloRiclassificato, PianoRicl1, PianoRicl2, PianoRicl3)

                            If Not ArrayChildsGruppiConti Is Nothing AndAlso ArrayChildsGruppiConti.Count > 0 Then

                                For Each oContoRiep3 As FunzioniAnagraficheCoge.ContoRiepilogo In ArrayChildsGruppiConti

                                    ''''CARICA TUTTI i conti che appartengono al GRUPPO cercato e visualizzati i relativi saldi
                                    'carico tutti i conti del contoRiepilogo c'è un filtro che li estrae X codice e SezConto
                                    ArrayChildsConti = objAnagCoge.RecuperaContiDaContoRiepilogo(DBaziendaLocal, Nothing, (oContoRiep3.Codice & "").Trim, SezConto, LivelloRiclassificato, PianoRicl1, PianoRicl2, PianoRicl3, False)

                                    If Not ArrayChildsConti Is Nothing AndAlso ArrayChildsConti.Count > 0 Then

                                        For Each oConto In ArrayChildsConti

                                            Dim ContoChildGrp As FunzioniAnagraficheCoge.Conto = CType(oConto, FunzioniAnagraficheCoge.Conto)

                                            TotaleDare = 0
                                            TotaleAvere = 0
                                            'Controllo sulla sezione del conto figlio 
                                            If ContoChildGrp.SezConto = FunzioniAnagraficheCoge.SezConto.Passivo OrElse ContoChildGrp.SezConto = FunzioniAnagraficheCoge.SezConto.Ricavi Then
                                                If Not CalcolaSaldi(DBdata, DBdataTran, FiltroStampaValuta, "", (ContoChildGrp.Codice & "").Trim, FiltroSezReg, "", StrCausaliDaEscl, TotaleAvere, TotaleDare, DataCalcoloDa, DataCalcoloA, UltimoSaldo, ColonnaData) Then
                                                    Throw New Exception("er_CalcolaSaldi")
                                                End If
                                            Else
                                                'Leggo il saldo in valuta
                                                If Not CalcolaSaldi(DBdata, DBdataTran, FiltroStampaValuta, "", (ContoChildGrp.Codice & "").Trim, FiltroSezReg, "", StrCausaliDaEscl, TotaleDare, TotaleAvere, DataCalcoloDa, DataCalcoloA, UltimoSaldo, ColonnaData) Then
                                                    Throw New Exception("er_CalcolaSaldi")
                                                End If
                                            End If

                                            TotDare += TotaleDare
                                            TotAvere += TotaleAvere


                                        Next
                                    End If

                                    ''''''
                                    ''Vado sul livello successivo di gruppi figli
                                    ''''''


                                    'carico i gruppi del livello 4
                                    ArrayChildsGruppiConti = objAnagCoge.RecuperaContiRiepFigliConSezConto(DBaziendaLocal, Nothing, (oContoRiep3.Codice & "").Trim, True, SezConto, LivelloRiclassificato, PianoRicl1, PianoRicl2, PianoRicl3)

                                    ' Level 4 follows the same structure; an empty or Nothing
                                    ' result skips straight to the next level-3 group.
                                    If Not ArrayChildsGruppiConti Is Nothing AndAlso ArrayChildsGruppiConti.Count > 0 Then

                                        For Each oContoRiep4 As FunzioniAnagraficheCoge.ContoRiepilogo In ArrayChildsGruppiConti

                                            ''''CARICA TUTTI i conti che appartengono al GRUPPO cercato e visualizzati i relativi saldi
                                            'carico tutti i conti del contoRiepilogo c'è un filtro che li estrae X codice e SezConto
                                            ArrayChildsConti = objAnagCoge.RecuperaContiDaContoRiepilogo(DBaziendaLocal, Nothing, (oContoRiep4.Codice & "").Trim, SezConto, LivelloRiclassificato, PianoRicl1, PianoRicl2, PianoRicl3, False)

                                            If Not ArrayChildsConti Is Nothing AndAlso ArrayChildsConti.Count > 0 Then

                                                For Each oConto In ArrayChildsConti

                                                    Dim ContoChildGrp As FunzioniAnagraficheCoge.Conto = CType(oConto, FunzioniAnagraficheCoge.Conto)

                                                    TotaleDare = 0
                                                    TotaleAvere = 0
                                                    'Controllo sulla sezione del conto figlio 
                                                    If ContoChildGrp.SezConto = FunzioniAnagraficheCoge.SezConto.Passivo OrElse ContoChildGrp.SezConto = FunzioniAnagraficheCoge.SezConto.Ricavi Then
                                                        If Not CalcolaSaldi(DBdata, DBdataTran, FiltroStampaValuta, "", (ContoChildGrp.Codice & "").Trim, FiltroSezReg, "", StrCausaliDaEscl, TotaleAvere, TotaleDare, DataCalcoloDa, DataCalcoloA, UltimoSaldo, ColonnaData) Then
                                                            Throw New Exception("er_CalcolaSaldi")
                                                        End If
                                                    Else
                                                        'Leggo il saldo in valuta
                                                        If Not CalcolaSaldi(DBdata, DBdataTran, FiltroStampaValuta, "", (ContoChildGrp.Codice & "").Trim, FiltroSezReg, "", StrCausaliDaEscl, TotaleDare, TotaleAvere, DataCalcoloDa, DataCalcoloA, UltimoSaldo, ColonnaData) Then
                                                            Throw New Exception("er_CalcolaSaldi")
                                                        End If
                                                    End If

                                                    TotDare += TotaleDare
                                                    TotAvere += TotaleAvere


                                                Next
                                            End If

                                            ''''''
                                            ''Vado sul livello successivo di gruppi figli
                                            ''''''


                                            'carico i gruppi del livello 5
                                            ArrayChildsGruppiConti = objAnagCoge.RecuperaContiRiepFigliConSezConto(DBaziendaLocal, Nothing, (oContoRiep4.Codice & "").Trim, True, SezConto, LivelloRiclassificato, PianoRicl1, PianoRicl2, PianoRicl3)

                                            If Not ArrayChildsGruppiConti Is Nothing AndAlso ArrayChildsGruppiConti.Count > 0 Then

                                                ' Level 5 is the deepest level visited: the accounts
                                                ' of these groups are summed, but no sub-groups are
                                                ' loaded beneath them. Accounts hanging deeper in
                                                ' the tree add nothing to the totals.
                                                For Each oContoRiep5 As FunzioniAnagraficheCoge.ContoRiepilogo In ArrayChildsGruppiConti

                                                    ''''CARICA TUTTI i conti che appartengono al GRUPPO cercato e visualizzati i relativi saldi
                                                    'carico tutti i conti del contoRiepilogo c'è un filtro che li estrae X codice e SezConto
                                                    ArrayChildsConti = objAnagCoge.RecuperaContiDaContoRiepilogo(DBaziendaLocal, Nothing, (oContoRiep5.Codice & "").Trim, SezConto, LivelloRiclassificato, PianoRicl1, PianoRicl2, PianoRicl3, False)

                                                    If Not ArrayChildsConti Is Nothing AndAlso ArrayChildsConti.Count > 0 Then
                                                        ' Here the loop variable is typed as Conto, so an
                                                        ' element of another type fails at the For Each
                                                        ' itself rather than at a later CType.
                                                        For Each oConto As FunzioniAnagraficheCoge.Conto In ArrayChildsConti
                                                            Dim ContoSaldoVal As FunzioniAnagraficheCoge.Conto = CType(oConto, FunzioniAnagraficheCoge.Conto)

                                                            TotaleDare = 0
                                                            TotaleAvere = 0
                                                            'Controllo sulla sezione del conto figlio 
                                                            If ContoSaldoVal.SezConto = FunzioniAnagraficheCoge.SezConto.Passivo OrElse ContoSaldoVal.SezConto = FunzioniAnagraficheCoge.SezConto.Ricavi Then
                                                                If Not CalcolaSaldi(DBdata, DBdataTran, FiltroStampaValuta, "", (ContoSaldoVal.Codice & "").Trim, FiltroSezReg, "", StrCausaliDaEscl, TotaleAvere, TotaleDare, DataCalcoloDa, DataCalcoloA, UltimoSaldo, ColonnaData) Then
                                                                    Throw New Exception("er_CalcolaSaldi")
                                                                End If
                                                            Else
                                                                'Leggo il saldo in valuta
                                                                If Not CalcolaSaldi(DBdata, DBdataTran, FiltroStampaValuta, "", (ContoSaldoVal.Codice & "").Trim, FiltroSezReg, "", StrCausaliDaEscl, TotaleDare, TotaleAvere, DataCalcoloDa, DataCalcoloA, UltimoSaldo, ColonnaData) Then
                                                                    Throw New Exception("er_CalcolaSaldi")
                                                                End If
                                                            End If

                                                            TotDare += TotaleDare
                                                            TotAvere += TotaleAvere
                                                        Next
                                                    End If

                                                Next
                                            End If

                                        Next
                                    End If

                                Next
                            End If

                        Next
                    End If

                Next
            End If

            ' Closing here on success leaves the Finally check with nothing to do; on any
            ' exception the Finally closes the connection instead.
            DBaziendaLocal.Close()

        Catch Exp As Exception
            'loggo l'errore
            Me.Utility.LogRecord(Exp, Me.Login.Utente)
            ' Throw without an argument rethrows the same exception with its original stack trace,
            ' after LogRecord has recorded it with the current user. Unlike the functions below,
            ' this method reports failure by exception, not by a result code.
            Throw
        Finally

            If DBaziendaLocal.State <> ConnectionState.Closed Then
                DBaziendaLocal.Close()
            End If

        End Try

    End Sub


    ''' <summary>
    ''' Opens its own connection from Login.DBAziendaString and delegates to the transaction
    ''' overload with Nothing. A failure to open, or any other exception, is logged and turned into
    ''' stResult.Errore.
    ''' </summary>
    Public Function VerificaPresenzaContoInRegistrazione(ByVal KregTestata As Integer, ByVal CodConto As String) As stResult

        'Apro la connessione locale con il database aziendale
        Dim DBaziendaLocal As New OdbcConnection
        Try
            DBaziendaLocal.ConnectionString = Me.Login.DBAziendaString
            DBaziendaLocal.Open()

            ' A Return inside Try still runs Finally, so the connection is closed after the inner
            ' query has produced its result.
            Return Me.VerificaPresenzaContoInRegistrazione(DBaziendaLocal, Nothing, KregTestata, CodConto)

        Catch Exp As Exception
            'loggo l'errore
            Me.Utility.LogRecord(Exp, Me.Login.Utente)
            Return stResult.Errore
        Finally
            'chiudo la connessione
            If DBaziendaLocal.State <> ConnectionState.Closed Then
                DBaziendaLocal.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' For a caller that owns an open connection but has no transaction. The connection is left
    ''' open for the caller to close.
    ''' </summary>
    Public Function VerificaPresenzaContoInRegistrazione(ByRef DBdata As OdbcConnection, ByVal KregTestata As Integer, ByVal CodConto As String) As stResult
        Try
            Return Me.VerificaPresenzaContoInRegistrazione(DBdata, Nothing, KregTestata, CodConto)
        Catch Exp As Exception
            Me.Utility.LogRecord(Exp, Me.Login.Utente)
            Return stResult.Errore
        End Try
    End Function

    ''' <summary>
    ''' Counts rows in dt_coge_lg for CodConto and maps the count to Trovato or NonTrovato. Errore
    ''' means the query itself failed, so callers must not read it as absence.
    ''' </summary>
    Public Function VerificaPresenzaContoInRegistrazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KregTestata As Integer, ByVal CodConto As String) As stResult
        Try
            Dim StrSql As String

            StrSql = "SELECT COUNT(*) FROM dt_coge_lg WHERE  "     'prelevo anche quelli movimentati in prima nota
            ' Rows with a NULL or empty DITTA match for every company. Only rows whose STATO is
            ' NULL or empty are counted.
            StrSql &= " (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            StrSql &= " AND CODCONTO=?"
            ' A KregTestata of zero or less drops the registration filter, so the check then spans
            ' all registrations. A positive value is concatenated as an integer literal rather
            ' than bound as a parameter.
            If KregTestata > 0 Then
                StrSql &= " AND KREGTESTATA=" & KregTestata
            End If
            ' When a transaction is given, the command is rebuilt with it because ADO.NET refuses
            ' to run a command without it on a connection that has a pending local transaction.
            Dim DbCmd As New OdbcCommand(StrSql, DBdata)
            If Not DBdataTran Is Nothing Then
                DbCmd = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If

            ' ODBC binds "?" markers by position and ignores the parameter names, so these two
            ' AddWithValue calls must stay in the order DITTA and CODCONTO appear in StrSql.
            ' Appending "" sends an empty string rather than Nothing when no company is set.
            DbCmd.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
            DbCmd.Parameters.AddWithValue("@CODCONTO", (CodConto & "").Trim)
            ' ExecuteScalar returns an Object, and the comparison is resolved at run time. A count
            ' of 0 gives NonTrovato, while any positive count, such as 3 matching rows, gives
            ' Trovato.
            If DbCmd.ExecuteScalar <= 0 Then
                Return stResult.NonTrovato
            End If

            Return stResult.Trovato


        Catch Exp As Exception
            Me.Utility.LogRecord(Exp, Me.Login.Utente)
            Return stResult.Errore
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and delegates to the overload that takes a transaction, passing
    ''' Nothing. Any exception is logged and returned as stResult.Errore. Finally closes the
    ''' connection on every path, including after a successful Return.
    ''' </summary>
    Public Function VerificaPresenzaGiroDaRiceDaEffettuare(ByVal FiltroConto As String, ByVal KRegDaEscl As Integer) As stResult
        'Apro la connessione locale con il database aziendale
        Dim DBaziendaLocal As New OdbcConnection
        Try
            DBaziendaLocal.ConnectionString = Me.Login.DBAziendaString
            DBaziendaLocal.Open()


            Return Me.VerificaPresenzaGiroDaRiceDaEffettuare(DBaziendaLocal, Nothing, FiltroConto, KRegDaEscl)

        Catch Exp As Exception
            'loggo l'errore
            Me.Utility.LogRecord(Exp, Me.Login.Utente)
            Return stResult.Errore
        Finally
            'chiudo la connessione
            If DBaziendaLocal.State <> ConnectionState.Closed Then
                DBaziendaLocal.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' The same delegation for a caller holding an open connection without a transaction. The
    ''' connection stays open, and an exception escaping the inner overload is logged here and
    ''' reported as stResult.Errore.
    ''' </summary>
    Public Function VerificaPresenzaGiroDaRiceDaEffettuare(ByRef DBdata As OdbcConnection, ByVal FiltroConto As String, ByVal KRegDaEscl As Integer) As stResult
        Try
            Return Me.VerificaPresenzaGiroDaRiceDaEffettuare(DBdata, Nothing, FiltroConto, KRegDaEscl)
        Catch Exp As Exception
            Me.Utility.LogRecord(Exp, Me.Login.Utente)
            Return stResult.Errore
        End Try
    End Function

End Class
