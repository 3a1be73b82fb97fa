' Decides whether a summary account of the balance-sheet layout is in use. It is in use when some
' ledger account mapped to it in vl_contiriepge, or to one of its descendant summary accounts, has
' a non-zero balance between DataDa and DataA. VerificaUtilizzoContoRiepilogoDaPadre answers yes
' or no and stops at the first hit. The VerificaUtilizzoContoRiepilogoDaPadreArray overloads walk
' the whole subtree and collect every used code, plus the ancestors leading to it, into a
' caller-owned list. The shorter overloads of the Array family and of
' RecuperaContiDaContoRiepilogo chain in one direction: open a connection from
' Login.DBAziendaString if none is given, pass a Nothing transaction if none is given, read the
' plan numbers PIANORICL1 to PIANORICL3, then call the full overload. Errors are logged with
' Utility.LogRecord and never rethrown.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAnagraficheCoge

    ''' <summary>
    ''' Returns True as soon as one mapped ledger account has a non-zero balance, or as soon as any
    ''' mapping exists when StampaContiCogeVuoti is True. When no row or child qualifies, execution
    ''' reaches the end of the function and VB returns the default False. Unlike the Array worker,
    ''' children are searched only when the account has no direct ledger mapping at all.
    ''' </summary>
    Public Function VerificaUtilizzoContoRiepilogoDaPadre(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodContoRiep As String, ByVal DataDa As Integer, ByVal DataA As Integer, ByVal HashFiltri As Hashtable, ByVal ColonnaData As String, ByVal SezConto As SezConto, ByVal StrCausaliDaEscl As String, ByVal LivelloRiclassificato As Integer, ByVal PianoRicl1 As Integer, ByVal PianoRicl2 As Integer, ByVal PianoRicl3 As Integer, Optional ByVal StampaContiCogeVuoti As Boolean = False) As Boolean
        Try
            Dim FunzioniContabilita As New FunzioniContabilita(Login)
            Dim arrayContiRipPadre As New ArrayList
            Dim StrStampaValuta As String = ""
            Dim StrSezReg As String = ""

            'carico le righe per la query uq_portale_contoriepilogomovsaldo_new
            If HashFiltri.ContainsKey("stampavaluta") AndAlso (HashFiltri.Item("stampavaluta") & "").trim <> "" Then
                StrStampaValuta = (HashFiltri.Item("stampavaluta") & "").trim
            Else
                StrStampaValuta = ""
            End If
            If HashFiltri.ContainsKey("sezreg") AndAlso (HashFiltri.Item("sezreg") & "").trim <> "" Then
                StrSezReg = (HashFiltri.Item("sezreg") & "").trim
            Else
                StrSezReg = ""
            End If

            ' Stays 0 when the layout is not reclassified or when the level matches none of the
            ' three cases, and 0 is then treated as no plan configured for the level.
            Dim PianoRicl As Integer = 0
            ' DITTA null or empty matches rows shared by every company; otherwise the row must
            ' belong to Login.Azienda. ODBC binds the ? markers by position, so the AddWithValue
            ' calls below must follow the marker order (DITTA, CODICE, then PIANO), whatever their
            ' names.
            Dim strsql As String = "SELECT DISTINCT CODCONTOGE FROM vl_contiriepge WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            strsql &= " AND CODICE=?"
            strsql &= " AND CODCONTOGE<>''" 'joker
            ' SezConto is an enum and is concatenated as its numeric value rather than bound as a
            ' parameter.
            strsql &= " AND SEZCONTO=" & SezConto
            If LivelloRiclassificato = FunzioniAnagraficheCoge.Ricl_Bilancio.nonRiclassificato_NoRicl Then
                strsql &= " AND LIVELLORICL=0"
            Else
                Select Case LivelloRiclassificato
                    Case FunzioniAnagraficheCoge.Ricl_Bilancio.Primo_Ricl
                        PianoRicl = PianoRicl1
                    Case FunzioniAnagraficheCoge.Ricl_Bilancio.Secondo_Ricl
                        PianoRicl = PianoRicl2
                    Case FunzioniAnagraficheCoge.Ricl_Bilancio.Terzo_Ricl
                        PianoRicl = PianoRicl3
                End Select
                ' With no plan for the chosen level, PIANO=0 rows qualify in two cases: rows at
                ' that level with a target in the matching CONTORIEPILOGOA column, or base-level
                ' rows whose column for that level is empty. For a level value of 2 the column
                ' tested is CONTORIEPILOGOA2.
                If PianoRicl = 0 Then
                    strsql &= " AND PIANO=0"
                    'aggiunte apici dopo CONTORIEPILOGOA... anche per PianoRicl2 e 3 (mancavano ed i dati non venivano stampati nei pdf)
                    strsql &= " AND ((LIVELLORICL=" & LivelloRiclassificato & " AND CONTORIEPILOGOA" & LivelloRiclassificato & "<>'')" & " OR (LIVELLORICL=0" & " AND CONTORIEPILOGOA" & LivelloRiclassificato & "=''))"
                Else
                    ' This third marker exists only when PianoRicl is non-zero, which is why
                    ' @PIANO is added under the same condition below.
                    strsql &= " AND PIANO=?"
                    strsql &= " AND LIVELLORICL=" & LivelloRiclassificato
                End If
            End If

            Dim cmdLeggi As Odbc.OdbcCommand = Nothing
            ' ADO.NET requires a command on a connection with a pending transaction to carry that
            ' transaction, so the caller's transaction is attached when one is passed.
            If DBdataTran Is Nothing Then
                cmdLeggi = New Odbc.OdbcCommand(strsql, DBdata)
            Else
                cmdLeggi = New Odbc.OdbcCommand(strsql, DBdata, DBdataTran)
            End If
            cmdLeggi.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            cmdLeggi.Parameters.AddWithValue("@CODICE", CodContoRiep & "")
            If PianoRicl <> 0 Then cmdLeggi.Parameters.AddWithValue("@PIANO", PianoRicl)
            Dim localDA As New Odbc.OdbcDataAdapter(cmdLeggi)
            Dim localDT As New DataTable
            localDA.Fill(localDT)

            ' A summary account with direct ledger rows is judged only on those rows; its child
            ' summary accounts are consulted only in the Else branch.
            If localDT.Rows.Count > 0 Then
                Dim ValoreDare As Decimal = 0
                Dim ValoreAvere As Decimal = 0
                For Each RowCont As DataRow In localDT.Rows
                    ' When empty accounts are to be printed, the first mapped ledger account is
                    ' enough and no balance is computed.
                    If StampaContiCogeVuoti = False Then
                        ' Reset for each row so one ledger account's totals are never judged as
                        ' the next one's.
                        ValoreDare = 0
                        ValoreAvere = 0
                        'in Saldo non legge i movimenti provvisori, quindi non ha senso che li consideriamo in questa verifica 
                        If FunzioniContabilita.CalcolaSaldi(DBdata, DBdataTran, StrStampaValuta, "", (RowCont.Item("CODCONTOGE") & "").Trim, StrSezReg, "", StrCausaliDaEscl, ValoreDare, ValoreAvere, DataDa, DataA, True, ColonnaData) = False Then
                            ' Thrown to reach the Catch below, which logs it and returns False, so
                            ' a balance failure reads as not used.
                            Throw New Exception("er_CalcolaSaldi")
                        End If
                        ' Debit minus credit: 150 and 100 give 50, so the account is used. 100 and
                        ' 100 give 0, and the loop moves on to the next ledger account.
                        If ValoreDare - ValoreAvere <> 0 Then
                            Return True
                        End If
                    Else
                        Return True
                    End If
                Next
            Else
                'Eseguo la ricerca ricorsiva dei contiRiepilogo figli (se esistono)
                Dim arrayContiRipFiglio As ArrayList = RecuperaContiRiepFigli(DBdata, DBdataTran, CodContoRiep, PianoRicl, False)
                ' Children are fetched with the plan chosen for the level, as in the array
                ' version.
                If arrayContiRipFiglio IsNot Nothing AndAlso arrayContiRipFiglio.Count > 0 Then
                    'ciclo gli array dei figli
                    Dim TrovatoContoRiep As Boolean = False
                    ' Depth-first: each child is checked with the same filters and plan numbers.
                    ' The first child or descendant found in use ends the whole search with True,
                    ' and the children after it are not visited.
                    For Each tmpConto As ContoRiepilogo In arrayContiRipFiglio
                        TrovatoContoRiep = Me.VerificaUtilizzoContoRiepilogoDaPadre(DBdata, DBdataTran, tmpConto.Codice, DataDa, DataA, HashFiltri, ColonnaData, SezConto, StrCausaliDaEscl, LivelloRiclassificato, PianoRicl1, PianoRicl2, PianoRicl3, StampaContiCogeVuoti)
                        If TrovatoContoRiep = True Then
                            Return True
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection: opens it from Login.DBAziendaString, runs the check with no
    ''' transaction, and closes it in Finally even when the call fails. Exceptions are only logged,
    ''' so ArrayContiRiepToPrint keeps whatever was added before the failure.
    ''' </summary>
    Public Sub VerificaUtilizzoContoRiepilogoDaPadreArray(ByRef ArrayContiRiepToPrint As ArrayList, ByVal CodContoRiep As String, ByVal DataDa As Integer, ByVal DataA As Integer, ByVal HashFiltri As Hashtable, ByVal ColonnaData As String, ByVal SezConto As SezConto, ByVal StrCausaliDaEscl As String, ByVal LivelloRiclassificato As Integer, ByVal HashContiValoreSimAmmo As Dictionary(Of String, Decimal), ByVal HashContiValoreSimRatRis As Dictionary(Of String, Decimal), Optional ByVal StampaContiCogeVuoti As Boolean = False, Optional ByRef TrovatoContoRiep As Boolean = False)
        Dim DBDati As New Odbc.OdbcConnection
        Try
            DBDati.ConnectionString = Me.Login.DBAziendaString
            DBDati.Open()

            Dim DBdataTran As Odbc.OdbcTransaction = Nothing

            Me.VerificaUtilizzoContoRiepilogoDaPadreArray(DBDati, DBdataTran, ArrayContiRiepToPrint, CodContoRiep, DataDa, DataA, HashFiltri, ColonnaData, SezConto, StrCausaliDaEscl, LivelloRiclassificato, HashContiValoreSimAmmo, HashContiValoreSimRatRis, StampaContiCogeVuoti, TrovatoContoRiep)
            DBDati.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBDati.State <> ConnectionState.Closed Then DBDati.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Uses the caller's already open connection and runs the check outside any transaction.
    ''' </summary>
    Public Sub VerificaUtilizzoContoRiepilogoDaPadreArray(ByRef DBdata As Odbc.OdbcConnection, ByRef ArrayContiRiepToPrint As ArrayList, ByVal CodContoRiep As String, ByVal DataDa As Integer, ByVal DataA As Integer, ByVal HashFiltri As Hashtable, ByVal ColonnaData As String, ByVal SezConto As SezConto, ByVal StrCausaliDaEscl As String, ByVal LivelloRiclassificato As Integer, ByVal HashContiValoreSimAmmo As Dictionary(Of String, Decimal), ByVal HashContiValoreSimRatRis As Dictionary(Of String, Decimal), Optional ByVal StampaContiCogeVuoti As Boolean = False, Optional ByRef TrovatoContoRiep As Boolean = False)
        Try
            Me.VerificaUtilizzoContoRiepilogoDaPadreArray(DBdata, Nothing, ArrayContiRiepToPrint, CodContoRiep, DataDa, DataA, HashFiltri, ColonnaData, SezConto, StrCausaliDaEscl, LivelloRiclassificato, HashContiValoreSimAmmo, HashContiValoreSimRatRis, StampaContiCogeVuoti, TrovatoContoRiep)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the three plan numbers from the accounting configuration on the same connection and
    ''' transaction, then calls the worker. A configuration value that CInt cannot convert raises an
    ''' exception that is logged here; the worker then never runs and the list is left unchanged.
    ''' </summary>
    Public Sub VerificaUtilizzoContoRiepilogoDaPadreArray(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef ArrayContiRiepToPrint As ArrayList, ByVal CodContoRiep As String, ByVal DataDa As Integer, ByVal DataA As Integer, ByVal HashFiltri As Hashtable, ByVal ColonnaData As String, ByVal SezConto As SezConto, ByVal StrCausaliDaEscl As String, ByVal LivelloRiclassificato As Integer, ByVal HashContiValoreSimAmmo As Dictionary(Of String, Decimal), ByVal HashContiValoreSimRatRis As Dictionary(Of String, Decimal), Optional ByVal StampaContiCogeVuoti As Boolean = False, Optional ByRef TrovatoContoRiep As Boolean = False)
        Try
            Dim FunzPegasoWEB As New FunzioniPegasoWeb(Login)
            Dim PianoRicl1 As Integer = CInt(FunzPegasoWEB.RecuperaValoreDefConfConta(DBdata, DBdataTran, "PIANORICL1"))
            Dim PianoRicl2 As Integer = CInt(FunzPegasoWEB.RecuperaValoreDefConfConta(DBdata, DBdataTran, "PIANORICL2"))
            Dim PianoRicl3 As Integer = CInt(FunzPegasoWEB.RecuperaValoreDefConfConta(DBdata, DBdataTran, "PIANORICL3"))

            Me.VerificaUtilizzoContoRiepilogoDaPadreArray(DBdata, DBdataTran, ArrayContiRiepToPrint, CodContoRiep, DataDa, DataA, HashFiltri, ColonnaData, SezConto, StrCausaliDaEscl, LivelloRiclassificato, PianoRicl1, PianoRicl2, PianoRicl3, HashContiValoreSimAmmo, HashContiValoreSimRatRis, StampaContiCogeVuoti, TrovatoContoRiep)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds CodContoRiep to ArrayContiRiepToPrint when one of its mapped ledger accounts has a
    ''' non-zero balance, simulated amounts included. It then walks every child summary account
    ''' and adds the parent again if that child or one of its descendants was found. The Contains checks
    ''' keep the list free of duplicates.
    ''' </summary>
    Public Sub VerificaUtilizzoContoRiepilogoDaPadreArray(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef ArrayContiRiepToPrint As ArrayList, ByVal CodContoRiep As String, ByVal DataDa As Integer, ByVal DataA As Integer, ByVal HashFiltri As Hashtable, ByVal ColonnaData As String, ByVal SezConto As SezConto, ByVal StrCausaliDaEscl As String, ByVal LivelloRiclassificato As Integer, ByVal PianoRicl1 As Integer, ByVal PianoRicl2 As Integer, ByVal PianoRicl3 As Integer, ByVal HashContiValoreSimAmmo As Dictionary(Of String, Decimal), ByVal HashContiValoreSimRatRis As Dictionary(Of String, Decimal), Optional ByVal StampaContiCogeVuoti As Boolean = False, Optional ByRef TrovatoContoRiep As Boolean = False)
        ' TrovatoContoRiep is only ever set to True in this method, never cleared, so a caller
        ' that passes True gets True back whatever is found.
        Try
            Dim FunzioniContabilita As New FunzioniContabilita(Login)
            Dim StrStampaValuta As String = ""
            Dim StrSezReg As String = ""

            'carico le righe per la query uq_portale_contoriepilogomovsaldo_new
            If HashFiltri.ContainsKey("stampavaluta") AndAlso (HashFiltri.Item("stampavaluta") & "").trim <> "" Then
                StrStampaValuta = (HashFiltri.Item("stampavaluta") & "").trim
            Else
                StrStampaValuta = ""
            End If
            If HashFiltri.ContainsKey("sezreg") AndAlso (HashFiltri.Item("sezreg") & "").trim <> "" Then
                StrSezReg = (HashFiltri.Item("sezreg") & "").trim
            Else
                StrSezReg = ""
            End If

            ' Left at 0 when the layout is not reclassified; this value also selects which
            ' children are fetched after the ledger check.
            Dim PianoRicl As Integer = 0
            If LivelloRiclassificato = FunzioniAnagraficheCoge.Ricl_Bilancio.nonRiclassificato_NoRicl Then
                'nulla
            Else
                Select Case LivelloRiclassificato
                    Case FunzioniAnagraficheCoge.Ricl_Bilancio.Primo_Ricl
                        PianoRicl = PianoRicl1

                    Case FunzioniAnagraficheCoge.Ricl_Bilancio.Secondo_Ricl
                        PianoRicl = PianoRicl2

                    Case FunzioniAnagraficheCoge.Ricl_Bilancio.Terzo_Ricl
                        PianoRicl = PianoRicl3
                End Select
            End If

            ' With empty accounts allowed, the account is added without querying its ledger
            ' accounts. Children are still walked below, so the whole subtree ends up in the list.
            If StampaContiCogeVuoti = True Then
                'devo includere i conti cogee vuoti
                If ArrayContiRiepToPrint.Contains(CodContoRiep) = False Then
                    ArrayContiRiepToPrint.Add(CodContoRiep)
                End If
                TrovatoContoRiep = True 'con questa istruzione dico che ho trovato il conto
            Else
                Dim strsql As String = "SELECT DISTINCT CODCONTOGE FROM vl_contiriepge WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                strsql &= " AND CODICE=?"
                strsql &= " AND SEZCONTO=" & SezConto
                strsql &= " AND CODCONTOGE<>''" 'joker
                If LivelloRiclassificato = FunzioniAnagraficheCoge.Ricl_Bilancio.nonRiclassificato_NoRicl Then
                    strsql &= " AND LIVELLORICL=0"
                Else
                    ' The plan is concatenated rather than bound, so only the DITTA and CODICE
                    ' markers take parameters here. With no plan for the level this writes
                    ' PIANO=0, the same filter the yes-or-no function uses.
                    strsql &= " AND PIANO=" & PianoRicl
                    If PianoRicl = 0 Then
                        'aggiunte apici dopo CONTORIEPILOGOA... anche per PianoRicl2 e 3 (mancavano ed i dati non venivano stampati nei pdf)
                        strsql &= " AND ((LIVELLORICL=" & LivelloRiclassificato & " AND CONTORIEPILOGOA" & LivelloRiclassificato & "<>'')" & " OR (LIVELLORICL=0" & " AND CONTORIEPILOGOA" & LivelloRiclassificato & "=''))"
                    Else
                        strsql &= " AND LIVELLORICL=" & LivelloRiclassificato
                    End If
                End If

                Dim cmdLeggi As Odbc.OdbcCommand = Nothing
                If DBdataTran Is Nothing Then
                    cmdLeggi = New Odbc.OdbcCommand(strsql, DBdata)
                Else
                    cmdLeggi = New Odbc.OdbcCommand(strsql, DBdata, DBdataTran)
                End If
                cmdLeggi.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                cmdLeggi.Parameters.AddWithValue("@CODICE", CodContoRiep & "")
                Dim localDA As New Odbc.OdbcDataAdapter(cmdLeggi)
                Dim localDT As New DataTable
                localDA.Fill(localDT)

                If localDT.Rows.Count > 0 Then

                    Dim ValoreDare As Decimal = 0
                    Dim ValoreAvere As Decimal = 0
                    Dim ValoreSimDare As Decimal = 0
                    Dim ValoreSimAvere As Decimal = 0
                    For Each RowCont As DataRow In localDT.Rows
                        ValoreDare = 0
                        ValoreAvere = 0
                        ValoreSimDare = 0
                        ValoreSimAvere = 0
                        'in Saldo non legge i movimenti provvisori, quindi non ha senso che li consideriamo in questa verifica 
                        If FunzioniContabilita.CalcolaSaldi(DBdata, DBdataTran, StrStampaValuta, "", (RowCont.Item("CODCONTOGE") & "").Trim, StrSezReg, "", StrCausaliDaEscl, ValoreDare, ValoreAvere, DataDa, DataA, True, ColonnaData) = False Then
                            Throw New Exception("er_CalcolaSaldi")
                        End If
                        ' Simulated amounts are looked up by the same trimmed ledger code; a
                        ' Nothing dictionary or a missing key leaves the amount at 0.
                        If HashContiValoreSimAmmo IsNot Nothing AndAlso HashContiValoreSimAmmo.ContainsKey((RowCont.Item("CODCONTOGE") & "").Trim) Then
                            ValoreSimDare = HashContiValoreSimAmmo((RowCont.Item("CODCONTOGE") & "").Trim)
                        End If
                        If HashContiValoreSimRatRis IsNot Nothing AndAlso HashContiValoreSimRatRis.ContainsKey((RowCont.Item("CODCONTOGE") & "").Trim) Then
                            ValoreSimAvere = HashContiValoreSimRatRis((RowCont.Item("CODCONTOGE") & "").Trim)
                        End If
                        ' Both simulated amounts are added with their own sign to debit minus
                        ' credit. Debit 100, credit 100 and a simulated amount of -20 give -20, so
                        ' the account counts as used although its posted balance is zero.
                        If ValoreDare - ValoreAvere + ValoreSimDare + ValoreSimAvere <> 0 Then
                            If ArrayContiRiepToPrint.Contains(CodContoRiep) = False Then
                                ArrayContiRiepToPrint.Add(CodContoRiep)
                            End If
                            TrovatoContoRiep = True 'con questa istruzione dico che ho trovato il conto
                            ' One non-zero ledger account is enough for this summary account, so
                            ' the remaining rows are skipped, but the children below are still
                            ' walked.
                            Exit For
                        End If
                    Next
                End If
            End If

            'Eseguo la ricerca ricorsiva dei contiRiepilogo figli (se esistono)
            Dim arrayContiRipFiglio As ArrayList = RecuperaContiRiepFigli(DBdata, DBdataTran, CodContoRiep, PianoRicl, False)
            ' Children are walked in every case, even when this account was already added, because
            ' each used descendant must be added to the list itself. Each recursive call has its
            ' own Try, so a failing child is logged and the loop goes on with its siblings.
            If arrayContiRipFiglio IsNot Nothing AndAlso arrayContiRipFiglio.Count > 0 Then
                'ciclo gli array dei figli
                For Each tmpConto As ContoRiepilogo In arrayContiRipFiglio
                    Dim TrovatoFiglio As Boolean = False
                    VerificaUtilizzoContoRiepilogoDaPadreArray(DBdata, DBdataTran, ArrayContiRiepToPrint, tmpConto.Codice, DataDa, DataA, HashFiltri, ColonnaData, SezConto, StrCausaliDaEscl, LivelloRiclassificato, PianoRicl1, PianoRicl2, PianoRicl3, HashContiValoreSimAmmo, HashContiValoreSimRatRis, StampaContiCogeVuoti, TrovatoFiglio)
                    'aggiuno il conto padre all'array dei conti (solo se è stato aggiunto qualche conto figlio!!!)
                    If TrovatoFiglio = True Then
                        ' Each child gets its own flag; a found child also sets
                        ' TrovatoContoRiep so the caller's parent is added in turn.
                        TrovatoContoRiep = True
                        ' A parent with no balance of its own is added after its descendants. If A
                        ' has no non-zero ledger account but its child B does, the list receives B
                        ' and then A. Contains keeps a parent reached through several used
                        ' children from appearing twice.
                        If ArrayContiRiepToPrint.Contains(CodContoRiep) = False Then
                            ArrayContiRiepToPrint.Add(CodContoRiep)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' Logged and swallowed; entries added to ArrayContiRiepToPrint before the failure stay
            ' in the list.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Owns its connection like the Array overload above. Returns Nothing when anything fails, so
    ''' callers must test for Nothing before using the list.
    ''' </summary>
    Public Function RecuperaContiDaContoRiepilogo(ByVal CodContoRiep As String, ByVal SezConto As SezConto, ByVal LivelloRiclassificato As Integer, Optional ByVal SoloAttivi As Boolean = False) As ArrayList
        Dim DBdati As New Odbc.OdbcConnection
        Try
            DBdati.ConnectionString = Login.DBAziendaString
            DBdati.Open()

            Dim DBdataTran As Odbc.OdbcTransaction = Nothing

            Dim ArrayObjectContiRipGe As ArrayList = Me.RecuperaContiDaContoRiepilogo(DBdati, DBdataTran, CodContoRiep, SezConto, LivelloRiclassificato, SoloAttivi)
            DBdati.Close()
            Return ArrayObjectContiRipGe
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdati.State <> ConnectionState.Closed Then DBdati.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same as the transaction-aware overload run with no transaction; returns Nothing on error.
    ''' </summary>
    Public Function RecuperaContiDaContoRiepilogo(ByRef DBdata As Odbc.OdbcConnection, ByVal CodContoRiep As String, ByVal SezConto As SezConto, ByVal LivelloRiclassificato As Integer, Optional ByVal SoloAttivi As Boolean = False) As ArrayList
        Try
            Return Me.RecuperaContiDaContoRiepilogo(DBdata, Nothing, CodContoRiep, SezConto, LivelloRiclassificato, SoloAttivi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads PIANORICL1 to PIANORICL3 and forwards them, with the other arguments, to the overload
    ''' that takes explicit plan numbers. A read or conversion failure is logged and yields Nothing.
    ''' </summary>
    Public Function RecuperaContiDaContoRiepilogo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodContoRiep As String, ByVal SezConto As SezConto, ByVal LivelloRiclassificato As Integer, Optional ByVal SoloAttivi As Boolean = False) As ArrayList
        Try
            Dim FunzPegasoWEB As New FunzioniPegasoWeb(Login)
            Dim PianoRicl1 As Integer = CInt(FunzPegasoWEB.RecuperaValoreDefConfConta(DBdata, DBdataTran, "PIANORICL1"))
            Dim PianoRicl2 As Integer = CInt(FunzPegasoWEB.RecuperaValoreDefConfConta(DBdata, DBdataTran, "PIANORICL2"))
            Dim PianoRicl3 As Integer = CInt(FunzPegasoWEB.RecuperaValoreDefConfConta(DBdata, DBdataTran, "PIANORICL3"))

            Return Me.RecuperaContiDaContoRiepilogo(DBdata, DBdataTran, CodContoRiep, SezConto, LivelloRiclassificato, PianoRicl1, PianoRicl2, PianoRicl3, SoloAttivi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
