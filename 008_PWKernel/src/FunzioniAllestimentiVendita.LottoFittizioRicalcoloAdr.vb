' Completes the picks (prelievi) of sale-preparation rows and rebuilds the ADR summary rows of a
' preparation. For picks, the key-only CompletaPrelieviConLottoFittizio opens one transactional
' connection and one independent connection. It then calls the connection overload, which loads
' the rows and hands each one to CompletaPrelieviRigaAllestimentoConLottoFittizio to cover any
' quantity not yet picked. RicalcolaAdrAllestimento first deletes the existing ADR rows, then
' groups product rows by ADR usage, category, ONU code and technical unit in a Hashtable, and
' writes one row per group through InserisciRigaAdr. Each Boolean method logs its errors and
' returns False instead of throwing, so a caller that holds a transaction must check the result
' and roll back itself.
Imports System.IO
Imports System

Partial Public Class FunzioniAllestimentiVendita

    '********************************************************************
    ' Creazione prelievi fittizi per le righe dell'allestimento
    '********************************************************************
    Public Function CompletaPrelieviRigaAllestimentoConLottoFittizio(ByRef DBdataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ObjRiga As RigaAllestimento) As Boolean
        ' Returns True both when the row's product is not traceable and when the missing pick was
        ' inserted, and False only after an exception has been logged. Product parameters are read
        ' through DBdataRead, while existing picks are read through DBdata inside DBdataTran, and
        ' that transaction is passed on to the insert, so the commit stays with the caller.
        Dim Ris As Boolean

        Try
            ' Creo l'oggetto per gestione controllo qualita'
            Dim ObjCQ As New FunzioniControlloQualita(Login)

            Dim ObjProdotti As New FunzioniProdotti(Login)

            ' Only products whose quality-control parameters flag traceability get picks; for any
            ' other product the method goes straight to Ris = True.
            If ObjProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBdataRead, ObjRiga.Prodotto).Tracciabilita Then

                Dim QtaImpegnataOlt As Decimal = 0
                ' Picks already recorded for this row key in the row's warehouse are summed to
                ' learn how much of the row is already covered.
                Dim ColPrel As ArrayList = ObjCQ.RecuperaPrelievi(DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaAllestimento, ObjRiga.Chiave, ObjRiga.Magazzino, 0)
                For Each Prel As FunzioniControlloQualita.Prelievo In ColPrel
                    QtaImpegnataOlt += Prel.Quantita
                Next

                Dim QtaNonImpegnata As Decimal
                ' Worked example: a row quantity of 10 with picks of 4 and 2 leaves 4 uncovered.
                ' If the picks already total 10 or more, the difference is zero or negative and no
                ' pick is added.
                QtaNonImpegnata = ObjRiga.Quantita - QtaImpegnataOlt

                If QtaNonImpegnata > 0 Then
                    ' Libero quantita' impegnata sul DT
                    If Not ObjCQ.InserisciPrelievo(DBdataRead, DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaAllestimento, ObjRiga.Chiave, True, 0, ObjRiga.Prodotto, QtaNonImpegnata, CInt(DateTime.Now.ToString("yyyyMMdd")), ObjRiga.Magazzino, 0, 0, 0) > 0 Then
                        Throw New Exception("er_InserisciPrelievo_DaRigaAllVen_" & ObjRiga.Chiave)
                    End If
                End If
            End If
            Ris = True

        Catch ex As Exception
            ' Nothing is rolled back here, because the transaction belongs to the caller, which
            ' sees only the False result.
            Utility.LogRecord(ex, Login.Utente)
            Ris = False
        End Try

        Return Ris
    End Function
    '********************************************************************
    ' Creazione prelievi fittizi per righe allestimento su accodamento
    '********************************************************************
    Public Function CompletaPrelieviConLottoFittizio(ByVal ChiaveAllestimento As Integer) As Boolean
        ' Self-contained entry point that opens its own transactional connection and a second
        ' connection on the same company database. It runs the connection overload for the whole
        ' preparation and commits only if every row succeeded.
        Dim Ris As Boolean

        Dim DBTran As Odbc.OdbcConnection = New Odbc.OdbcConnection
        Dim DBTran_TRAN As Odbc.OdbcTransaction = Nothing
        Dim DBDatabis As Odbc.OdbcConnection = New Odbc.OdbcConnection

        Try
            DBTran.ConnectionString = Login.DBAziendaString
            DBTran.Open()
            ' From this point a later failure finds DBTran_TRAN set, so the Catch rolls it back.
            DBTran_TRAN = DBTran.BeginTransaction()

            ' Queste connessioni sono indipendenti dalla transazione e servono per
            ' operazioni in lettura e/o inserimenti che non devono essere gestiti a
            ' transazione locale
            DBDatabis.ConnectionString = Login.DBAziendaString
            DBDatabis.Open()

            ' The overload returns False instead of throwing, so its result is turned into an
            ' exception here to reach the rollback path.
            If Not CompletaPrelieviConLottoFittizio(DBDatabis, DBTran, DBTran_TRAN, ChiaveAllestimento) Then
                Throw New Exception("er_CompletaPrelieviConLottoFittizio_" & ChiaveAllestimento)
            End If

            ' Commit happens only after every row succeeded, so the picks of a preparation on the
            ' transactional connection are written together or not at all.
            DBTran_TRAN.Commit()
            DBTran.Close()
            DBDatabis.Close()

            Ris = True
        Catch ex As Exception
            ' DBTran_TRAN is still Nothing if the failure came before BeginTransaction, for
            ' example while opening DBTran, and then there is nothing to roll back.
            If Not DBTran_TRAN Is Nothing Then DBTran_TRAN.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Ris = False
        Finally
            ' These closes act only after a failure, since on success both connections were
            ' already closed in the Try block.
            If Not DBTran.State = ConnectionState.Closed Then DBTran.Close()
            If Not DBDatabis.State = ConnectionState.Closed Then DBDatabis.Close()
        End Try

        Return Ris
    End Function
    '********************************************************************
    ' Creazione prelievi fittizi per righe allestimento su accodamento
    '********************************************************************
    Public Function CompletaPrelieviConLottoFittizio(ByRef dbDataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveAllestimento As Integer) As Boolean
        ' Walks every row of the preparation and completes its picks. The first row that fails
        ' stops the loop and makes the whole call return False, and any inserts made for earlier
        ' rows stay in the caller's transaction for it to commit or roll back.
        Dim Ris As Boolean
        Try


            ' The row list is read through the transactional connection. A Nothing result is
            ' treated as a read failure, while an empty list just means no work and a True result.
            Dim Col As ArrayList = RecuperaRigheAllestimentoVendita(DBdata, DBdataTran, ChiaveAllestimento, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, 0, 1, False)

            If Col Is Nothing Then Throw New Exception("er_RecuperaRigheAllestimentoVendita_" & ChiaveAllestimento)

            For Each Obj As RigaAllestimento In Col
                ' COMPLETAMENTO PRELIEVI
                If Not CompletaPrelieviRigaAllestimentoConLottoFittizio(dbDataRead, DBdata, DBdataTran, Obj) Then Throw New Exception("er_CompletaPrelieviRigaAllestimentoConLottoFittizio_" & Obj.Chiave)
            Next
            Ris = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Ris = False
        End Try

        Return Ris
    End Function

    ' Struttura riga dati per allestimento 
    Private Function RiempiStrutturaRigaAdr(ByVal RigheDati As IEnumerator) As RigaAdr
        ' Copies one record's columns into a RigaAdr, using the same column names that
        ' InserisciRigaAdr writes to dt_allven_head_adr. RigheDati must already be positioned on a
        ' record, since only Current is read. A conversion failure, such as a DBNull in a numeric
        ' column, is logged and Obj is set to Nothing and returned instead of throwing.
        Dim Obj As RigaAdr

        Try
            Obj.KAll = CInt(RigheDati.Current.Item("KALL"))
            Obj.CategAdr = CType(RigheDati.Current.Item("CATEGADR"), String)
            Obj.CodOnu = CType(RigheDati.Current.Item("CODONU"), String)
            Obj.QtaTot = CDec(RigheDati.Current.Item("QTATOT"))
            Obj.RiskTot = CDec(RigheDati.Current.Item("RISKTOT"))
            Obj.UtilizzoADR = CInt(RigheDati.Current.Item("UTILIZZOADR"))
            Obj.UMTecnica = CType(RigheDati.Current.Item("UMTECNICA"), String)
            Obj.QtaTecnica = CDec(RigheDati.Current.Item("QTATECNICA"))

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Obj = Nothing
        End Try

        Return Obj
    End Function
    Public Function RicalcolaAdrAllestimento(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal KAll As Integer) As Boolean
        ' Rebuilds the ADR summary of preparation KAll on the caller's connection and transaction
        ' in four steps: delete the old rows, list the distinct product codes, check whether any
        ' product uses ADR, then aggregate the product rows and insert one row per group. On
        ' failure it returns False after logging, and undoing the deletion made in the first step
        ' is left to the caller's rollback.
        Dim Ris As Boolean

        Try
            Dim ObjProdotti As New FunzioniProdotti(Login)

            ' CANCELLO ADR PRECEDENTI
            If Not EliminaRigheAdr(DBData, DBDataTran, KAll) Then Throw New Exception("er_EliminaRigheAdr_" & KAll)

            ' RECUPERO I PRODOTTI UTILIZZATI NELL'ALLESTIMENTO
            Dim CommandText As String
            ' Keeps only rows of this preparation whose DITTA is empty or matches the current
            ' company and whose STATO is empty, skipping empty article codes. DISTINCT returns
            ' each code once.
            CommandText = "SELECT DISTINCT CODICEARTICOLO FROM dt_allven_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            CommandText += " AND CHIAVEALLESTIMENTO=" & KAll & " AND CODICEARTICOLO <> ''"

            Dim Command As Odbc.OdbcCommand = Nothing
            ' When the caller passes no transaction, the command runs without one. When a
            ' transaction is open on the connection, an ODBC command must be enlisted in it or it
            ' is refused.
            If DBDataTran Is Nothing Then
                Command = New Odbc.OdbcCommand(CommandText, DBData)
            Else
                Command = New Odbc.OdbcCommand(CommandText, DBData, DBDataTran)
            End If
            ' ODBC placeholders are positional, so the parameter name is ignored and this single
            ' value fills the single ? in the DITTA test. Appending "" turns a Nothing company
            ' into an empty string.
            Command.Parameters.AddWithValue("@Ditta", Login.Azienda & "")
            Dim Temp As Odbc.OdbcDataReader = Command.ExecuteReader
            Dim ElencoProdotti As String = ""
            ' Builds a comma-separated list such as A1,B2, from the trimmed codes, skipping any
            ' code that trims to empty.
            While Temp.Read
                If (Temp("CODICEARTICOLO") & "").Trim <> "" Then
                    ElencoProdotti &= (Temp("CODICEARTICOLO") & "").Trim & ","
                End If
            End While
            ' The reader is closed here because DBData is reused for every later query and insert
            ' in this method.
            Temp.Close()
            ' Example: A1,B2, becomes A1,B2. With no rows the list stays empty and the method ends
            ' with True after doing only the deletion.
            If ElencoProdotti.EndsWith(",") Then
                ElencoProdotti = ElencoProdotti.Trim.TrimEnd(CChar(","))
            End If

            ' RECUPERO GLI ADR PER I PRODOTTI INDIVIDIATI
            If ElencoProdotti.Trim <> "" Then

                ' Controllo quali prodotti utilizzano l'ADR
                Dim NumProdottiADR As Integer
                ' Only the size of the result matters. Above zero starts the detailed pass over
                ' the rows, while zero or less leaves the preparation with no ADR rows.
                NumProdottiADR = ObjProdotti.ControllaUtilizzoAdrProdotti(DBData, DBDataTran, ElencoProdotti)

                ' Se ho prodotti che utilizzano l'ADR
                If NumProdottiADR > 0 Then
                    ' Recupero i prodotti ADR nell'allestimento
                    Dim Col As ArrayList = RecuperaRigheAllestimentoVendita(DBData, DBDataTran, KAll, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, 0, "", False)
                    ' A Nothing result is a read failure and aborts the recalculation; the full
                    ' rows are needed because the grouping uses row type, weight and quantity,
                    ' which the code list does not carry.
                    If Col Is Nothing Then Throw New Exception("er_RecuperaRigheAllestimentoVendita_" & KAll)

                    ' Creo variabili di Memoria - HashTable
                    Dim MemProdottiPerRiga As New Hashtable
                    Dim MemSottogruppiPerRiga As New Hashtable
                    Dim MemAdrPerRiga As New Hashtable
                    Dim MemAdrTotALL As New Hashtable

                    ' Dichiarazione valori per gestione allestimento ADR

                    ' Oggetto prodotto - compilato dalla funzione PrelevaProdotto - presente in FunzioniProdotti
                    Dim ObjProdotto As FunzioniProdotti.Prodotto = Nothing

                    ' Oggetto sotto gruppo - compilato dalla funzione RecuperaSottoGruppo - presente in FunzioniProdotti
                    Dim ObjSottoGruppo As FunzioniProdotti.Sottogruppo = Nothing

                    ' oggetto Adr - compilato dalla funzione RecuperaAdr - presente in FunzioniProdotti
                    Dim ObjADR As FunzioniProdotti.Adr = Nothing

                    ' riga del file adr della testata di allestimento
                    Dim RigaADRAlles As FunzioniAllestimentiVendita.RigaAdr = Nothing

                    'indica se il prodotto usa le adr il sottogruppo non le usa 
                    Dim UtilizzaADR As FunzioniProdotti.UtilizzareAdr = FunzioniProdotti.UtilizzareAdr.NonImpostato

                    ' Indica la categoria adr in testata di allestimento
                    Dim CategoriaAdrTestata As String = ""
                    ' indica il codice ONU 
                    Dim CodONUTestata As String = ""
                    ' indica l'unita' di misura tecnica usanto il rapporto UM tecnica = UM principale * rapporto
                    Dim UnitaDiMisura As String = ""

                    ' Per ogni riga adr dell'allestimento, vedo se devo caricare una categoria adr per il prodotto
                    For Each RecRiga As RigaAllestimento In Col
                        'req per ogni riga di ognuno prodotti dell'allestimento

                        'reset String LetturaADR
                        UtilizzaADR = FunzioniProdotti.UtilizzareAdr.NonImpostato
                        ' The per-row values are reset so that a row without ADR never inherits
                        ' the usage, category, ONU code or unit of the previous row.
                        CategoriaAdrTestata = ""
                        CodONUTestata = ""
                        UnitaDiMisura = ""

                        ' Only product rows take part; every other row type leaves the totals
                        ' untouched.
                        If RecRiga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaProdotto Then
                            ' dichiaro oggetto adr e lo controllo
                            ObjADR = Nothing

                            'Recupero PRODOTTO - AGGIUNGO ALLA VARIABILE
                            If Not MemProdottiPerRiga.ContainsKey(RecRiga.Prodotto.Trim) Then
                                ' An empty Codice from PrelevaProdotto is taken as product not
                                ' found and aborts the whole recalculation.
                                ObjProdotto = ObjProdotti.PrelevaProdotto(DBData, DBDataTran, RecRiga.Prodotto.Trim, False, False)
                                If ObjProdotto.Codice.Trim = "" Then
                                    Throw New Exception("er_PrelevaProdotto_" & RecRiga.Prodotto.Trim)
                                End If
                                MemProdottiPerRiga.Add(RecRiga.Prodotto.Trim, ObjProdotto)
                            Else
                                ObjProdotto = MemProdottiPerRiga.Item(RecRiga.Prodotto.Trim)
                            End If

                            ' The technical unit always comes from the product, even when the ADR
                            ' data below come from its subgroup, and it is part of the grouping
                            ' key.
                            UnitaDiMisura = ObjProdotto.UnitaMisuraTecnica.Trim

                            ' The product's own setting wins. The subgroup is consulted only when
                            ' the product's UsaAdr is NonImpostato, and any other value means the
                            ' row carries no ADR.
                            If ObjProdotto.UsaAdr = FunzioniProdotti.UtilizzareAdr.Usare OrElse ObjProdotto.UsaAdr = FunzioniProdotti.UtilizzareAdr.LimitedQty Then

                                'controllo se ho associato al prodotto una categoria anche nel caso di quantita' Limitata
                                If ObjProdotto.UsaAdr = FunzioniProdotti.UtilizzareAdr.Usare Then
                                    ' Usare needs a category because its risk is computed from
                                    ' that category's ADR record. LimitedQty may have no category,
                                    ' since no risk is computed for it.
                                    If ObjProdotto.CateAdr.Trim = "" Then
                                        Throw New Exception("er_CategAdr_" & ObjProdotto.Codice)
                                    End If
                                End If

                                UtilizzaADR = ObjProdotto.UsaAdr
                                CategoriaAdrTestata = ObjProdotto.CateAdr.Trim
                                CodONUTestata = ObjProdotto.CodONU.Trim

                            ElseIf ObjProdotto.UsaAdr = FunzioniProdotti.UtilizzareAdr.NonImpostato Then

                                ' nel caso di sottogruppo nullo il prodotto non gestisce Adr
                                If ObjProdotto.SottoGruppo.Trim <> "" Then

                                    ' Recupero Sottogruppo Adr
                                    If Not MemSottogruppiPerRiga.ContainsKey(ObjProdotto.SottoGruppo.Trim) Then
                                        ' The same not-found rule applies as for products: an
                                        ' empty subgroup Codice aborts the run. A product with an
                                        ' empty SottoGruppo is simply treated as not using ADR.
                                        ObjSottoGruppo = ObjProdotti.RecuperaSottoGruppo(DBData, DBDataTran, ObjProdotto.SottoGruppo.Trim)
                                        If ObjSottoGruppo.Codice.Trim = "" Then
                                            Throw New Exception("er_RecuperaSottogruppo_" & ObjProdotto.SottoGruppo.Trim)
                                        End If
                                        MemSottogruppiPerRiga.Add(ObjProdotto.SottoGruppo.Trim, ObjSottoGruppo)
                                    Else
                                        ObjSottoGruppo = MemSottogruppiPerRiga.Item(ObjProdotto.SottoGruppo.Trim)
                                    End If

                                    ' Subgroup values are adopted only for Usare or LimitedQty,
                                    ' with the same category requirement for Usare as at product
                                    ' level.
                                    If ObjSottoGruppo.UsaAdr = FunzioniProdotti.UtilizzareAdr.Usare _
                                    OrElse ObjSottoGruppo.UsaAdr = FunzioniProdotti.UtilizzareAdr.LimitedQty Then

                                        If ObjSottoGruppo.UsaAdr = FunzioniProdotti.UtilizzareAdr.Usare Then
                                            If ObjSottoGruppo.CategAdr.Trim = "" Then
                                                Throw New Exception("er_CategAdr_" & ObjSottoGruppo.Codice)
                                            End If
                                        End If

                                        UtilizzaADR = ObjSottoGruppo.UsaAdr
                                        CategoriaAdrTestata = ObjSottoGruppo.CategAdr.Trim
                                        CodONUTestata = ObjSottoGruppo.CodONU.Trim

                                    End If

                                End If
                            End If

                            ' cerco gli adr solo se il prodotto adr o la categoria 
                            ' gestisce adr
                            If CategoriaAdrTestata.Trim <> "" Then

                                ' Recupero oggetto Adr
                                If Not MemAdrPerRiga.ContainsKey(CategoriaAdrTestata.Trim) Then
                                    ' ObjADR is loaded whenever a category is known. Because Usare
                                    ' always has a non-empty category, ObjADR is set wherever the
                                    ' Usare branches below read ObjADR.Rischio. With LimitedQty
                                    ' and no category it stays Nothing but is not read.
                                    ObjADR = ObjProdotti.RecuperaAdr(DBData, DBDataTran, CategoriaAdrTestata.Trim)
                                    If ObjADR.Codice.Trim = "" Then
                                        Throw New Exception("er_RecuperaAdr_" & CategoriaAdrTestata.Trim)
                                    End If
                                    MemAdrPerRiga.Add(CategoriaAdrTestata.Trim, ObjADR)
                                Else
                                    ObjADR = MemAdrPerRiga.Item(CategoriaAdrTestata.Trim)
                                End If

                            End If

                            'controllo se per l'allestimento ho degli adr della categoria adr prodotto
                            ' che utilizza ADR o Quantita' Limitata 
                            If UtilizzaADR = FunzioniProdotti.UtilizzareAdr.Usare OrElse UtilizzaADR = FunzioniProdotti.UtilizzareAdr.LimitedQty Then

                                ' gestione all'ADR col peso
                                If RecRiga.Peso <> 0 Then


                                    ' Rows are grouped by usage value, category, ONU code and
                                    ' technical unit joined with dashes, for example the usage
                                    ' number followed by -C1-U1-KG, so rows that differ in any
                                    ' part produce separate ADR rows. Weight takes precedence: the
                                    ' volume branch runs only when Peso is zero, and a row with
                                    ' neither weight nor volume adds nothing.
                                    If MemAdrTotALL.ContainsKey(CStr(UtilizzaADR) & "-" & CategoriaAdrTestata.Trim & "-" & CodONUTestata.Trim & "-" & UnitaDiMisura) Then

                                        ' Se esiste riga adr carico la categoria adr, ne sommo quantita e risk
                                        RigaADRAlles = CType(MemAdrTotALL.Item(CStr(UtilizzaADR) & "-" & CategoriaAdrTestata.Trim & "-" & CodONUTestata.Trim & "-" & UnitaDiMisura), RigaAdr)
                                        ' Sommo alla riga adr la quantita e il risk 
                                        RigaADRAlles.QtaTot += RecRiga.Peso
                                        ' Per Utilizzo adr LimitedQty non si calcola rischio
                                        If UtilizzaADR = FunzioniProdotti.UtilizzareAdr.Usare Then
                                            ' Ricalcolo risk full generale
                                            RigaADRAlles.RiskTot = RigaADRAlles.QtaTot * CDec(ObjADR.Rischio)
                                        Else
                                            RigaADRAlles.RiskTot = 0
                                        End If
                                        ' sommatoria della quantita' tecnica 
                                        If ObjProdotto.RapportoUnitaMisura <> 0 Then
                                            ' sommo la quantita in qta tecnica
                                            RigaADRAlles.QtaTecnica += CDbl(RecRiga.Quantita) / ObjProdotto.RapportoUnitaMisura
                                        End If

                                        ' The risk is recomputed from the running total rather
                                        ' than added row by row. Since the category is part of the
                                        ' key, every row in a group shares the same Rischio.
                                        ' Example: weights 10 then 5 with Rischio 3 give QtaTot 15
                                        ' and RiskTot 45. The updated row is then stored back
                                        ' under the same key.
                                        MemAdrTotALL.Item(CStr(UtilizzaADR) & "-" & CategoriaAdrTestata.Trim & "-" & CodONUTestata.Trim & "-" & UnitaDiMisura) = RigaADRAlles

                                    Else
                                        ' Se non esiste riga adr la creo e carico la categoria adr, la quantita e risk 
                                        RigaADRAlles = New RigaAdr
                                        ' A new group starts from this row's values, and KAll is
                                        ' copied into it so the insert loop needs no other
                                        ' context.
                                        RigaADRAlles.KAll = KAll
                                        RigaADRAlles.CategAdr = CategoriaAdrTestata
                                        RigaADRAlles.CodOnu = CodONUTestata
                                        RigaADRAlles.QtaTot = RecRiga.Peso
                                        RigaADRAlles.UtilizzoADR = UtilizzaADR
                                        RigaADRAlles.UMTecnica = UnitaDiMisura
                                        ' sommatoria della quantita' tecnica 
                                        If ObjProdotto.RapportoUnitaMisura <> 0 Then
                                            ' sommo la quantita in qta tecnica
                                            RigaADRAlles.QtaTecnica = CDec(CDbl(RecRiga.Quantita) / ObjProdotto.RapportoUnitaMisura)
                                        Else
                                            ' With a zero unit ratio, the technical quantity
                                            ' starts at 0 instead of dividing by zero. Otherwise a
                                            ' Quantita of 12 with a ratio of 4 gives 3, and later
                                            ' rows in the group add their own share.
                                            RigaADRAlles.QtaTecnica = 0
                                        End If
                                        ' Per Utilizzo adr LimitedQty non si calcola rischio
                                        If UtilizzaADR = FunzioniProdotti.UtilizzareAdr.Usare Then
                                            ' Same risk rule as for an existing group: Usare gets
                                            ' weight times Rischio, for example 10 × 3 = 30, while
                                            ' LimitedQty gets 0.
                                            RigaADRAlles.RiskTot = RigaADRAlles.QtaTot * CDec(ObjADR.Rischio)
                                        Else
                                            RigaADRAlles.RiskTot = 0
                                        End If
                                        ' Add cannot meet a duplicate key here because ContainsKey
                                        ' has just returned False for this exact key.
                                        MemAdrTotALL.Add(CStr(UtilizzaADR) & "-" & CategoriaAdrTestata.Trim & "-" & CodONUTestata.Trim & "-" & UnitaDiMisura, RigaADRAlles)
                                    End If


                                ElseIf ObjProdotto.Volume <> 0 Then

                                    ' In the volume branch each row contributes ObjProdotto.Volume
                                    ' / 1000 once, for example a Volume of 1500 adds 1.5 to
                                    ' QtaTot, while the technical quantity still follows the row's
                                    ' Quantita.
                                    If MemAdrTotALL.ContainsKey(CStr(UtilizzaADR) & "-" & CategoriaAdrTestata.Trim & "-" & CodONUTestata.Trim & "-" & UnitaDiMisura) Then
                                        ' Se esiste riga adr carico la categoria adr, ne sommo quantita e risk
                                        RigaADRAlles = CType(MemAdrTotALL.Item(CStr(UtilizzaADR) & "-" & CategoriaAdrTestata.Trim & "-" & CodONUTestata.Trim & "-" & UnitaDiMisura), RigaAdr)
                                        ' Sommo alla riga adr la quantita e il risk 
                                        RigaADRAlles.QtaTot += ObjProdotto.Volume / 1000 'peso della confezione in litri
                                        'sommatoria della quantita' tecnica 
                                        If ObjProdotto.RapportoUnitaMisura <> 0 Then
                                            'sommo la quantita in qta tecnica
                                            RigaADRAlles.QtaTecnica += CDbl(RecRiga.Quantita) / ObjProdotto.RapportoUnitaMisura
                                        End If
                                        ' Per Utilizzo adr LimitedQty non si calcola rischio
                                        If UtilizzaADR = FunzioniProdotti.UtilizzareAdr.Usare Then
                                            ' Ricalcolo risk full generale
                                            RigaADRAlles.RiskTot = RigaADRAlles.QtaTot * CDec(ObjADR.Rischio)
                                        Else
                                            RigaADRAlles.RiskTot = 0
                                        End If

                                        ' Written back under the same key, as in the weight
                                        ' branch, so the next row of the group sees the new
                                        ' totals.
                                        MemAdrTotALL.Item(CStr(UtilizzaADR) & "-" & CategoriaAdrTestata.Trim & "-" & CodONUTestata.Trim & "-" & UnitaDiMisura) = RigaADRAlles
                                    Else
                                        ' Se non esiste riga adr la creo e carico la categoria adr, la quantita e risk 
                                        RigaADRAlles = New RigaAdr
                                        RigaADRAlles.KAll = KAll
                                        RigaADRAlles.CategAdr = CategoriaAdrTestata
                                        RigaADRAlles.CodOnu = CodONUTestata
                                        ' A new volume group starts from one Volume / 1000 value
                                        ' and, for Usare, that value times Rischio as its risk.
                                        RigaADRAlles.QtaTot = ObjProdotto.Volume / 1000 'peso della confezione in litri
                                        RigaADRAlles.UtilizzoADR = UtilizzaADR
                                        RigaADRAlles.UMTecnica = UnitaDiMisura
                                        ' sommatoria della quantita' tecnica 
                                        If ObjProdotto.RapportoUnitaMisura <> 0 Then
                                            ' sommo la quantita in qta tecnica
                                            RigaADRAlles.QtaTecnica = CDec(CDbl(RecRiga.Quantita) / ObjProdotto.RapportoUnitaMisura)
                                        Else
                                            RigaADRAlles.QtaTecnica = 0
                                        End If
                                        ' Per Utilizzo adr LimitedQty non si calcola rischio
                                        If UtilizzaADR = FunzioniProdotti.UtilizzareAdr.Usare Then
                                            ' Ricalcolo risk full generale
                                            RigaADRAlles.RiskTot = RigaADRAlles.QtaTot * CDec(ObjADR.Rischio)
                                        Else
                                            RigaADRAlles.RiskTot = 0
                                        End If

                                        ' The key is built exactly as in the ContainsKey test
                                        ' above, so later rows with the same usage, category, ONU
                                        ' code and unit find this group.
                                        MemAdrTotALL.Add(CStr(UtilizzaADR) & "-" & CategoriaAdrTestata.Trim & "-" & CodONUTestata.Trim & "-" & UnitaDiMisura, RigaADRAlles)
                                    End If

                                End If

                            End If
                        End If
                    Next

                    ' inserisco le righe adr calcolate
                    If MemAdrTotALL.Keys.Count > 0 Then
                        Dim ElReg As RigaAdr = Nothing
                        Dim eniAdr As System.Collections.IEnumerator = MemAdrTotALL.Values.GetEnumerator()
                        While eniAdr.MoveNext
                            ' recupero la request dati
                            ElReg = CType(eniAdr.Current, FunzioniAllestimentiVendita.RigaAdr)
                            ' inserisco
                            If Not InserisciRigaAdr(DBData, DBDataTran, ElReg.KAll, ElReg.CategAdr, ElReg.CodOnu, ElReg.QtaTot, ElReg.RiskTot, ElReg.UtilizzoADR, ElReg.UMTecnica, ElReg.QtaTecnica) Then
                                ' The message carries preparation, category, quantity and risk, so
                                ' the log identifies the failing group.
                                Throw New Exception("er_InserisciRigaAdr_" & ElReg.KAll & "_" & ElReg.CategAdr & "_" & ElReg.QtaTot & "_" & ElReg.RiskTot)
                            End If
                        End While
                    End If

                End If
            End If

            ' Also reached when the preparation has no products or none uses ADR; in that case the
            ' old rows have been deleted and no new ones written.
            Ris = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Ris = False
        End Try

        Return Ris
    End Function

    Public Function InserisciRigaAdr(ByVal KAll As Integer, ByVal CategAdr As String, ByVal CodOnu As String, ByVal QtaTot As Decimal, ByVal RiskTot As Decimal, ByVal UtilizzoADR As FunzioniProdotti.UtilizzareAdr, ByVal UMTecnica As String, ByVal QtaTecnica As Decimal) As Boolean
        ' Inserts one ADR row on its own: it opens a connection and transaction on the company
        ' database, delegates to the connection overload, and commits only if that call succeeded.
        Dim Ris As Boolean

        Dim DBData As Odbc.OdbcConnection = New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not InserisciRigaAdr(DBData, DBDataTran, KAll, CategAdr, CodOnu, QtaTot, RiskTot, UtilizzoADR, UMTecnica, QtaTecnica) Then Throw New Exception("er_InserisciRigaAdr_" & KAll & "_" & CategAdr & "_" & QtaTot & "_" & RiskTot & "_" & UtilizzoADR & "_" & UMTecnica)

            DBDataTran.Commit()
            DBData.Close()
            Ris = True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' The rollback happens only if the transaction had been started; a failure before
            ' BeginTransaction leaves DBDataTran as Nothing.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Ris = False

        Finally
            ' Acts only after a failure, since the success path has already closed the connection.
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try

        Return Ris

    End Function

    Public Function InserisciRigaAdr(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal KAll As Integer, ByVal CategAdr As String, ByVal CodOnu As String, ByVal QtaTot As Decimal, ByVal RiskTot As Decimal, ByVal UtilizzoADR As FunzioniProdotti.UtilizzareAdr, ByVal UMTecnica As String, ByVal QtaTecnica As Decimal) As Boolean

        ' Builds the INSERT with literal values for the data columns and three positional ?
        ' parameters for user, program and company, which must be added in that order.
        ' Housekeeping columns get fixed values: INUSE 0, empty USERINUSE, PRGINUSE and STATO, and
        ' the database's CURRENT_TIMESTAMP for PWDATA.
        Dim Ris As Boolean
        Try


            Dim CommandString As String
            CommandString = "INSERT INTO dt_allven_head_adr(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, KALL, CATEGADR,CODONU, QTATOT, RISKTOT,UTILIZZOADR,UMTECNICA,QTATECNICA) VALUES"
            CommandString += "(0, '', '', CURRENT_TIMESTAMP, ?, ?, ?, '',"
            CommandString += KAll & ","
            ' String values pass through Utility.ValidateString before being quoted into the SQL,
            ' and appending "" turns a Nothing value into an empty string.
            CommandString += "'" & Utility.ValidateString((CategAdr & "").Trim, TelnoVan.TelnoVan.MatchType.String) & "',"
            CommandString += "'" & Utility.ValidateString((CodOnu & "").Trim, TelnoVan.TelnoVan.MatchType.String) & "',"
            ' Decimals are rounded to six places with halves away from zero, and any comma then
            ' becomes a dot so a culture with a comma decimal separator still produces an SQL
            ' number. For example, 2.0000005 becomes 2.000001, and a value printed as 1,5 is
            ' written as 1.5.
            CommandString += Math.Round(QtaTot, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            CommandString += Math.Round(RiskTot, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            ' CStr of the enum writes its underlying number, which matches the integer that
            ' RiempiStrutturaRigaAdr reads back from UTILIZZOADR with CInt.
            CommandString += CStr(UtilizzoADR) & ","
            CommandString += "'" & Utility.ValidateString((UMTecnica & "").Trim, TelnoVan.TelnoVan.MatchType.String) & "',"
            CommandString += Math.Round(QtaTecnica, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ")"

            ' The command uses the caller's connection and transaction as given, so committing or
            ' rolling back stays with the caller.
            Dim Command As New Odbc.OdbcCommand(CommandString, DBData, DBDataTran)
            Command.Parameters.AddWithValue("@Utente", Login.Utente & "")
            Command.Parameters.AddWithValue("@Programma", Login.ApplicazioneDelTab & "")
            Command.Parameters.AddWithValue("@Ditta", Login.Azienda & "")

            ' An insert that reports no affected rows is treated as a failure, so True means the
            ' statement reported at least one written row.
            If Command.ExecuteNonQuery <= 0 Then Throw New Exception("er_InserisciRigaAdr")
            Ris = True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Ris = False

        End Try

        Return Ris

    End Function

    Public Function EliminaRigheAdr(ByVal KAll As Integer) As Boolean
        ' Deletes the ADR rows of KAll in its own transaction, which is committed only when the
        ' connection overload reports success. Errors are logged, the transaction is rolled back
        ' and False is returned.
        Dim Ris As Boolean

        Dim DBData As Odbc.OdbcConnection = New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not EliminaRigheAdr(DBData, DBDataTran, KAll) Then Throw New Exception("er_EliminaRigheAdr_" & KAll)

            DBDataTran.Commit()
            DBData.Close()
            Ris = True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' The rollback happens only when BeginTransaction was reached; an earlier failure,
            ' such as opening the connection, leaves DBDataTran as Nothing.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Ris = False

        Finally
            ' Acts only after a failure, since the success path has already closed DBData.
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try

        Return Ris

    End Function

End Class
