Imports System.Web.HttpContext
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Collections.Generic
Imports System.Collections.Specialized

Partial Public Class FunzioniDDTVendita

    ''' <summary>
    ''' Funzione che serve per verificare le maleficenze delle solite referenze circolari
    ''' e determinare quali prodotti utilizzano ADR per una specifica testata del DDT
    ''' e. event. riempire la tabella "dt_ddtven_head_adr" che è stata creata apposta
    ''' </summary>
    ''' <param name="DBData">Connessione al DB</param>
    ''' <param name="DBDataTran">Transazione di interesse</param>
    ''' <param name="KDDT">Chiave DDT</param>
    ''' <returns>True Se tutto è andato a buon fine, False altrimenti </returns>
    Public Function RicalcolaAdrDDT(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KDDT As Integer) As Boolean
        Try
            Dim Prodotti As New FunzioniProdotti(Me.Login)
            ' Old summary rows are deleted first, so a recalculation replaces them instead of
            ' duplicating them. If no summary is built below, the note is left with no ADR rows.
            If Not EliminaRigheAdr(DBData, DBDataTran, KDDT) Then
                Throw New Exception("er_EliminaRigheAdr_" & KDDT)
            End If
            Dim sSql As String
            ' Reads each article code once, only from rows with a blank or matching company, a
            ' blank status and a non-empty code.
            sSql = "SELECT DISTINCT CODICEARTICOLO FROM dt_ddtven_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            sSql = sSql & " AND CHIAVEDDT=" & KDDT & " AND CODICEARTICOLO <> ''"
            Dim cmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(sSql, DBData)
            Else
                cmd = New OdbcCommand(sSql, DBData, DBDataTran)
            End If
            ' Binds the single ? placeholder to the logged company. An empty company is sent as
            ' "".
            cmd.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
            Dim rdr As OdbcDataReader = cmd.ExecuteReader
            Dim ProdottiDaFiltro As String = ""
            Do While rdr.Read
                If ((rdr("CODICEARTICOLO") & "").Trim) <> "" Then
                    ProdottiDaFiltro = ProdottiDaFiltro & (rdr("CODICEARTICOLO") & "").Trim & ","
                End If
            Loop
            rdr.Close()
            ' Leaves a comma-separated list such as "A,B,C" with no trailing comma.
            If ProdottiDaFiltro.EndsWith(",") Then
                ProdottiDaFiltro = (ProdottiDaFiltro & "").Trim.TrimEnd(","c)
            End If
            ' With no articles nothing is built, yet the call still returns True after the
            ' deletion.
            If (ProdottiDaFiltro & "").Trim() = "" Then
            Else
                Dim FiltroUtilizzoAdr As Integer = Prodotti.ControllaUtilizzoAdrProdotti(DBData, DBDataTran, ProdottiDaFiltro)
                ' A result of zero or less skips the build. The deleted rows are not restored.
                If FiltroUtilizzoAdr <= 0 Then
                Else
                    'FARE IL CONTROLLO DI ASSICURAMI CHE RESTITUISCE QUALCOSA DI AFFIDABILE
                    Dim ListaRigheDDT As ArrayList = RecuperaRigheDDTVendita(DBData, DBDataTran, KDDT, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", 0, "")
                    ' Nothing here is treated as a read failure. An empty list simply produces no
                    ' summary rows.
                    If ListaRigheDDT Is Nothing Then
                        Throw New Exception("er_RecuperaRigheDDTVendita_" & KDDT)
                    Else
                        'CI SONO DELLE RIGHE IN FORMATO BASE
                        'UNIRE LE RIGHE CON LO STESSO PRODOTTO IN FORMATO BASE
                        Dim RiempimentoProdotti As Hashtable = New Hashtable()
                        Dim RiempimentoSottogruppi As Hashtable = New Hashtable()
                        Dim RiempimentoCatAdr As Hashtable = New Hashtable()
                        Dim RiempimentoTuttoAlimentato As Hashtable = New Hashtable()
                        'CI SONO DELLE RIGHE IN FORMATO BASE
                        'DEVO FARE IL LOOP SULLE RIGHE DEL DOC
                        Dim RigaDDT As RigaDDT
                        Dim Prodotto As FunzioniProdotti.Prodotto = Nothing
                        Dim Sottogruppo As FunzioniProdotti.Sottogruppo = Nothing
                        Dim CatAdr As FunzioniProdotti.Adr = Nothing
                        Dim RigaAdrCorrente As RigaAdr = Nothing
                        Dim UsoAdr As FunzioniProdotti.UtilizzareAdr = FunzioniProdotti.UtilizzareAdr.NonImpostato
                        Dim CategoriaAdr As String = ""
                        Dim CodONU As String = ""
                        Dim UMTecnica As String = ""
                        For Each RigaDDT In ListaRigheDDT
                            ' Only rows with TipoRiga 1 are summed; all other rows are skipped.
                            If RigaDDT.TipoRiga <> 1 Then Continue For
                            ' Reset for every row so values from the previous row never carry into
                            ' this one. CatAdr matters most, because the risk calculation reads
                            ' it.
                            UsoAdr = FunzioniProdotti.UtilizzareAdr.NonImpostato
                            CategoriaAdr = "" : CodONU = "" : UMTecnica = ""
                            CatAdr = Nothing
                            'CERCO DI CAPIRE SE IL PRODOTTO CI INTERESSA
                            If RiempimentoProdotti.ContainsKey((RigaDDT.Prodotto & "").Trim()) Then
                                Prodotto = CType(RiempimentoProdotti((RigaDDT.Prodotto & "").Trim()), FunzioniProdotti.Prodotto)
                            Else
                                Prodotto = Prodotti.PrelevaProdotto(DBData, DBDataTran, (RigaDDT.Prodotto & "").Trim, False, False)
                                ' A product that cannot be read aborts the whole recalculation.
                                ' The rows deleted above are then undone only if the caller rolls
                                ' back the transaction.
                                If (Prodotto.Codice & "").Trim() = "" Then
                                    Throw New Exception("er_PrelevaProdotto_" & (RigaDDT.Prodotto & "").Trim)
                                End If
                                RiempimentoProdotti.Add((RigaDDT.Prodotto & "").Trim(), Prodotto)
                            End If
                            UMTecnica = (Prodotto.UnitaMisuraTecnica & "").Trim()
                            ' The product's own setting wins. The subgroup is read only when the
                            ' product's usage is NonImpostato. Any other product value leaves
                            ' UsoAdr unset, and the row is skipped.
                            If Prodotto.UsaAdr = FunzioniProdotti.UtilizzareAdr.Usare OrElse Prodotto.UsaAdr = FunzioniProdotti.UtilizzareAdr.LimitedQty Then
                                'PRELEVO ALTRO PEZZO
                                If Prodotto.UsaAdr = FunzioniProdotti.UtilizzareAdr.Usare AndAlso (Prodotto.CateAdr & "").Trim() = "" Then Throw New Exception("er_CategAdr_" & Prodotto.Codice)
                                UsoAdr = Prodotto.UsaAdr
                                CategoriaAdr = (Prodotto.CateAdr & "").Trim()
                                CodONU = (Prodotto.CodONU & "").Trim()
                            ElseIf Prodotto.UsaAdr = FunzioniProdotti.UtilizzareAdr.NonImpostato Then
                                'NON È STATO IMPOSTATO NEL OGGETTO PRODOTTO
                                If (Prodotto.SottoGruppo & "").Trim() <> "" Then
                                    If RiempimentoSottogruppi.ContainsKey((Prodotto.SottoGruppo & "").Trim()) Then
                                        Sottogruppo = CType(RiempimentoSottogruppi((Prodotto.SottoGruppo & "").Trim()), FunzioniProdotti.Sottogruppo)
                                    Else
                                        Sottogruppo = Prodotti.RecuperaSottoGruppo(DBData, DBDataTran, (Prodotto.SottoGruppo & "").Trim)
                                        If (Sottogruppo.Codice & "").Trim = "" Then
                                            Throw New Exception("er_RecuperaFamiglia_" & (Prodotto.SottoGruppo & "").Trim)
                                        End If
                                        RiempimentoSottogruppi.Add((Prodotto.SottoGruppo & "").Trim, Sottogruppo)
                                    End If
                                    'VERIFICO SE IL SOTTOGRUPPO IN QUESTIONE INTERESSA
                                    If Sottogruppo.UsaAdr = FunzioniProdotti.UtilizzareAdr.Usare OrElse Sottogruppo.UsaAdr = FunzioniProdotti.UtilizzareAdr.LimitedQty Then
                                        'PRELEVO ALTRO PEZZO
                                        If Sottogruppo.UsaAdr = FunzioniProdotti.UtilizzareAdr.Usare AndAlso (Sottogruppo.CategAdr & "").Trim = "" Then Throw New Exception("er_CategAdr_" & Sottogruppo.Codice)
                                        UsoAdr = Sottogruppo.UsaAdr
                                        CategoriaAdr = (Sottogruppo.CategAdr & "").Trim()
                                        CodONU = (Sottogruppo.CodONU & "").Trim()
                                    End If
                                End If
                            End If
                            'ORA HO COPERTO OGNI CASO E CONOSCO 
                            '1. USOADR e 2. CODCAT e 3. CODICEONU
                            'ORA DEVO VERIFICARE IL TIPO DI PRODOTTO CHE MI TROVO DI FRONTE
                            If (CategoriaAdr & "").Trim() <> "" Then
                                ' 1. DEVO TROVARE LA CATEGORIA ADR
                                If RiempimentoCatAdr.ContainsKey((CategoriaAdr & "").Trim()) Then
                                    CatAdr = CType(RiempimentoCatAdr((CategoriaAdr & "").Trim), FunzioniProdotti.Adr)
                                Else
                                    CatAdr = Prodotti.RecuperaAdr(DBData, DBDataTran, (CategoriaAdr & "").Trim())
                                    'SE NON LA TROVO BLUDERO'
                                    If (CatAdr.Codice & "").Trim() = "" Then
                                        Throw New Exception("er_RecuperaAdr_" & (CategoriaAdr & "").Trim())
                                    End If
                                    RiempimentoCatAdr.Add((CategoriaAdr & "").Trim, CatAdr)
                                End If
                            End If
                            If UsoAdr = FunzioniProdotti.UtilizzareAdr.Usare OrElse UsoAdr = FunzioniProdotti.UtilizzareAdr.LimitedQty Then
                                ' Weight takes priority. When the row weight is zero, the product
                                ' volume divided by 1000 is used instead. Example: volume 2500
                                ' adds 2.5.
                                If RigaDDT.Peso <> 0 Then
                                    'CERCO SE C'E GIA UNA RIGA ADR: ALLORA SOMMO AI VALORI PRESENTI
                                    If RiempimentoTuttoAlimentato.ContainsKey(CType(UsoAdr, String) + "-" & (CategoriaAdr & "").Trim() & "-" & (CodONU & "").Trim & "-" + UMTecnica) Then
                                        RigaAdrCorrente = CType(RiempimentoTuttoAlimentato(CType(UsoAdr, String) + "-" & (CategoriaAdr & "").Trim() & "-" & (CodONU & "").Trim & "-" + UMTecnica), RigaAdr)
                                        RigaAdrCorrente.QtaTot = RigaAdrCorrente.QtaTot + RigaDDT.Peso
                                        If UsoAdr = FunzioniProdotti.UtilizzareAdr.Usare Then
                                            ' Risk is recomputed from the running total rather
                                            ' than added to. All rows in a group share one
                                            ' category, so the result is the same. Example: 10 kg,
                                            ' then 5 kg, at risk 3 gives 45.
                                            RigaAdrCorrente.RiskTot = RigaAdrCorrente.QtaTot * CatAdr.Rischio
                                        Else
                                            RigaAdrCorrente.RiskTot = 0
                                        End If
                                        If Prodotto.RapportoUnitaMisura <> 0 Then
                                            ' Technical quantity is row quantity divided by the
                                            ' unit ratio, e.g. 12 / 4 = 3. A ratio of 0 leaves the
                                            ' total unchanged instead of dividing by zero.
                                            RigaAdrCorrente.QtaTecnica = RigaAdrCorrente.QtaTecnica + RigaDDT.Quantita / Prodotto.RapportoUnitaMisura
                                        End If
                                        ' Writes the entry back so the update is kept even if
                                        ' RigaAdr is a structure and the cast above returned a
                                        ' copy.
                                        RiempimentoTuttoAlimentato(CType(UsoAdr, String) + "-" & (CategoriaAdr & "").Trim() & "-" & (CodONU & "").Trim & "-" + UMTecnica) = RigaAdrCorrente
                                    Else
                                        'LA AGGIUNGO
                                        RigaAdrCorrente = New RigaAdr()
                                        RigaAdrCorrente.KDDT = KDDT
                                        RigaAdrCorrente.UtilizzoADR = UsoAdr
                                        RigaAdrCorrente.CategAdr = CategoriaAdr
                                        RigaAdrCorrente.CodONU = CodONU
                                        RigaAdrCorrente.UMTecnica = UMTecnica
                                        RigaAdrCorrente.QtaTot = RigaDDT.Peso
                                        If Prodotto.RapportoUnitaMisura <> 0 Then
                                            RigaAdrCorrente.QtaTecnica = RigaDDT.Quantita / Prodotto.RapportoUnitaMisura
                                        Else
                                            RigaAdrCorrente.QtaTecnica = 0
                                        End If
                                        If UsoAdr = FunzioniProdotti.UtilizzareAdr.Usare Then
                                            RigaAdrCorrente.RiskTot = RigaAdrCorrente.QtaTot * CatAdr.Rischio
                                        Else
                                            RigaAdrCorrente.RiskTot = 0
                                        End If
                                        RiempimentoTuttoAlimentato.Add(CType(UsoAdr, String) + "-" & (CategoriaAdr & "").Trim() & "-" & (CodONU & "").Trim & "-" + UMTecnica, RigaAdrCorrente)
                                    End If
                                Else
                                    'USO VOLUME DEL PRODOTTO
                                    If Prodotto.Volume <> 0 Then
                                        'CERCO SE C'E GIA UNA RIGA ADR: ALLORA SOMMO AI VALORI PRESENTI
                                        If RiempimentoTuttoAlimentato.ContainsKey(CType(UsoAdr, String) + "-" & (CategoriaAdr & "").Trim() & "-" & (CodONU & "").Trim & "-" + UMTecnica) Then
                                            RigaAdrCorrente = CType(RiempimentoTuttoAlimentato(CType(UsoAdr, String) + "-" & (CategoriaAdr & "").Trim() & "-" & (CodONU & "").Trim & "-" + UMTecnica), RigaAdr)
                                            RigaAdrCorrente.QtaTot = RigaAdrCorrente.QtaTot + Prodotto.Volume / 1000
                                            If Prodotto.RapportoUnitaMisura <> 0 Then
                                                RigaAdrCorrente.QtaTecnica = RigaAdrCorrente.QtaTecnica + RigaDDT.Quantita / Prodotto.RapportoUnitaMisura
                                            End If
                                            If UsoAdr = FunzioniProdotti.UtilizzareAdr.Usare Then
                                                RigaAdrCorrente.RiskTot = RigaAdrCorrente.QtaTot * CatAdr.Rischio
                                            Else
                                                RigaAdrCorrente.RiskTot = 0
                                            End If
                                            RiempimentoTuttoAlimentato(CType(UsoAdr, String) + "-" & (CategoriaAdr & "").Trim() & "-" & (CodONU & "").Trim & "-" + UMTecnica) = RigaAdrCorrente
                                        Else
                                            'LA AGGIUNGO
                                            RigaAdrCorrente = New RigaAdr()
                                            RigaAdrCorrente.KDDT = KDDT
                                            RigaAdrCorrente.UtilizzoADR = UsoAdr
                                            RigaAdrCorrente.CategAdr = CategoriaAdr
                                            RigaAdrCorrente.CodONU = CodONU
                                            RigaAdrCorrente.UMTecnica = UMTecnica
                                            RigaAdrCorrente.QtaTot = Prodotto.Volume / 1000
                                            If Prodotto.RapportoUnitaMisura <> 0 Then
                                                RigaAdrCorrente.QtaTecnica = RigaDDT.Quantita / Prodotto.RapportoUnitaMisura
                                            Else
                                                RigaAdrCorrente.QtaTecnica = 0
                                            End If
                                            If UsoAdr = FunzioniProdotti.UtilizzareAdr.Usare Then
                                                RigaAdrCorrente.RiskTot = RigaAdrCorrente.QtaTot * CatAdr.Rischio
                                            Else
                                                RigaAdrCorrente.RiskTot = 0
                                            End If
                                            RiempimentoTuttoAlimentato.Add(CType(UsoAdr, String) + "-" & (CategoriaAdr & "").Trim() & "-" & (CodONU & "").Trim & "-" + UMTecnica, RigaAdrCorrente)
                                        End If
                                    Else
                                        'PAZIENZA: NON CI RIESCO
                                        'NON SO NEMMENO QUANTI KILI MANCANO ALLA FINE
                                    End If
                                End If
                            End If
                        Next
                        ' Reused as the loop variable for the insert pass below.
                        Dim RigaAdr As RigaAdr = Nothing
                        'ORA HO ALIMENTATO LE COSE, E LE DEVO SBATTERE NEL DB
                        If RiempimentoTuttoAlimentato.Keys.Count > 0 Then
                            ' Hashtable order is not defined, so summary rows are inserted in no
                            ' fixed order. One failed insert makes the call return False, and any
                            ' rows already inserted remain until the caller rolls back.
                            For Each RigaAdr In RiempimentoTuttoAlimentato.Values
                                If Not Me.InserisciRigaAdr(DBData, DBDataTran, RigaAdr.KDDT, RigaAdr.CategAdr, RigaAdr.CodONU, RigaAdr.QtaTot, RigaAdr.RiskTot, RigaAdr.UtilizzoADR, RigaAdr.UMTecnica, RigaAdr.QtaTecnica) Then
                                    Throw New Exception("er_InserisciRigaAdr_" & RigaAdr.KDDT & "_" & RigaAdr.CategAdr & "_" & RigaAdr.QtaTot & "_" & RigaAdr.RiskTot)
                                End If
                            Next
                        End If
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            ' Every error is logged and turned into False. The caller must check the result and
            ' decide whether to roll back.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserisce l'ADr associata al DDT di vendita
    ''' </summary>
    ''' <param name="KDDT">Chiave DDT</param>
    ''' <param name="CategAdr">Categoria ADR interessata</param>
    ''' <param name="CodONU">Codice ONU interessata</param>
    ''' <param name="QtaTot">Quantità Totale in KG del DDT</param>
    ''' <param name="RiskTot">Prodotto (Usato solo per UtilizzoADR=1) tra il Rischio della catgoria Adr e la qtaTotale</param>
    ''' <param name="UtilizzoADR">Indica se la riga interessa uno dei seono</param>
    ''' <param name="UMTecnica">DEPRECATO NON PIÙ USATO</param>
    ''' <param name="QtaTecnica">DEPRECATO NON PIÙ USATO</param>
    ''' <returns>True se l'inserimento è andato a buon fine. False se cmq si sono verificate delle eccezioni</returns>
    Public Function InserisciRigaAdr(ByVal KDDT As Integer, _
                                     ByVal CategAdr As String, _
                                     ByVal CodONU As String, _
                                     ByVal QtaTot As Decimal, _
                                     ByVal RiskTot As Decimal, _
                                     ByVal UtilizzoADR As FunzioniProdotti.UtilizzareAdr, _
                                     ByVal UMTecnica As String, _
                                     ByVal QtaTecnica As Decimal) As Boolean

        ' Opens its own connection and transaction. It commits only when the insert succeeds and
        ' rolls back otherwise.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If Not InserisciRigaAdr(DBData, DBDataTran, KDDT, CategAdr, CodONU, QtaTot, RiskTot, UtilizzoADR, UMTecnica, QtaTecnica) Then
                Throw New Exception("er_InserisciRigaAdr_" & KDDT & "_" & CategAdr & "_" & QtaTot & "_" & RiskTot & "_" & UtilizzoADR & "_" & UMTecnica)
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserisce la riga Adr nell'apposita tabella
    ''' </summary>
    ''' <param name="DBData">Connessione al DB</param>
    ''' <param name="DBDataTran">Transazione di interesse</param>
    ''' <param name="KDDT">Chiave DDT</param>
    ''' <param name="CategAdr">Categoria ADR interessata</param>
    ''' <param name="CodONU">Codice ONU interessata</param>
    ''' <param name="QtaTot">Quantità Totale in KG del DDT</param>
    ''' <param name="RiskTot">Prodotto (Usato solo per UtilizzoADR=1) tra il Rischio della catgoria Adr e la qtaTotale</param>
    ''' <param name="UtilizzoADR">Indica se la riga interessa uno dei seono</param>
    ''' <param name="UMTecnica">DEPRECATO NON PIÙ USATO</param>
    ''' <param name="QtaTecnica">DEPRECATO NON PIÙ USATO</param>
    ''' <returns>True se l'inserimento è andato a buon fine. False se cmq si sono verificate delle eccezioni</returns>
    Public Function InserisciRigaAdr(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                     ByVal KDDT As Integer, _
                                     ByVal CategAdr As String, _
                                     ByVal CodONU As String, _
                                     ByVal QtaTot As Decimal, _
                                     ByVal RiskTot As Decimal, _
                                     ByVal UtilizzoADR As FunzioniProdotti.UtilizzareAdr, _
                                     ByVal UMTecnica As String, _
                                     ByVal QtaTecnica As Decimal) As Boolean
        Try
            Dim sSql As String

            ' User, program and company go in as the three ? placeholders in this order. ODBC
            ' binds parameters by position, not by name, so the AddWithValue calls must stay in
            ' the same order.
            sSql = "INSERT INTO dt_ddtven_head_adr(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, KDDT, CATEGADR,CODONU, QTATOT, RISKTOT,UTILIZZOADR,UMTECNICA,QTATECNICA) VALUES"
            sSql = sSql & "(0, '', '', CURRENT_TIMESTAMP, ?, ?, ?, '',"
            sSql = sSql & KDDT & ","
            sSql = sSql & "'" & Utility.ValidateString((CategAdr & "").Trim, TelnoVan.TelnoVan.MatchType.String) & "',"
            sSql = sSql & "'" & Utility.ValidateString((CodONU & "").Trim, TelnoVan.TelnoVan.MatchType.String) & "',"
            ' Rounds to 6 decimals, away from zero, and swaps any comma for a dot. This keeps the
            ' literal valid SQL when the culture uses a comma decimal separator. Example:
            ' 1.2345675 becomes "1.234568".
            sSql = sSql & Math.Round(QtaTot, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".") & ","
            sSql = sSql & Math.Round(RiskTot, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".") & ","
            sSql = sSql & CType(UtilizzoADR, Integer) & ","
            sSql = sSql & "'" & Utility.ValidateString((UMTecnica & "").Trim, TelnoVan.TelnoVan.MatchType.String) & "',"
            sSql = sSql & Math.Round(QtaTecnica, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".") & ")"

            Dim cmdWrite As New OdbcCommand(sSql, DBData, DBDataTran)
            cmdWrite.Parameters.AddWithValue("@PWUTENTE", Me.Login.Utente & "")
            cmdWrite.Parameters.AddWithValue("@PWPROGRAMMA", Me.Login.ApplicazioneDelTab & "")
            cmdWrite.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
            ' An insert that affects no rows is treated as a failure.
            If cmdWrite.ExecuteNonQuery() <= 0 Then
                Throw New Exception("er_InserisciRigaAdr")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Cancella le righe ADr associate ad un DDT di vendita
    ''' </summary>
    ''' <param name="KDDT">Chiave DDT</param>
    ''' <returns>True se è andato tutto bene. False altriemnti</returns>
    Public Function EliminaRigheAdr(ByVal KDDT As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If Not EliminaRigheAdr(DBData, DBDataTran, KDDT) Then
                Throw New Exception("er_EliminaRigheAdr_" & KDDT)
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Cancella le righe ADr associate ad un DDT di vendita
    ''' </summary>
    ''' <param name="DBData">Connessione al DB</param>
    ''' <param name="DBDataTran">Transazione di interesse</param>
    ''' <param name="KDDT">Chiave DDT</param>
    ''' <returns>True se è andato tutto bene. False altriemnti</returns>
    Public Function EliminaRigheAdr(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KDDT As Integer) As Boolean
        Try
            Dim strWhere As StringCollection = New StringCollection()
            strWhere.Add("KDDT=" & KDDT)
            Dim CanellaBene As Integer = Utility.DeleteRecord(DBData, DBDataTran, "dt_ddtven_head_adr", strWhere, True)
            ' Zero deleted rows is accepted, since a note may have no summary yet. Only a negative
            ' result is an error.
            If CanellaBene >= 0 Then
            Else
                Throw New ArgumentException("er_EliminaRigheAdr_" & KDDT)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Cerca se esiste almeno una riga ADR associata al DDT di vendita
    ''' </summary>
    ''' <param name="KDDT">Chiave DDT</param>
    ''' <returns>-1 Se si è verificata un'eccezione. innumero >= 0 che indica il numero di righe ADR presenti per il DDT</returns>
    Public Function ControllaPresenzaAdr(ByVal KDDT As Integer) As Integer
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Passing Nothing makes the command run with no transaction.
            Dim DBDataTran As OdbcTransaction = Nothing
            Dim TornoSubito As Integer = ControllaPresenzaAdr(DBData, DBDataTran, KDDT)
            DBData.Close()
            Return TornoSubito
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Cerca se esiste almeno una riga ADR associata al DDT di vendita
    ''' </summary>
    ''' <param name="DBData">Connessione al DB</param>
    ''' <param name="KDDT">Chiave DDT</param>
    ''' <returns>-1 Se si è verificata un'eccezione. innumero >= 0 che indica il numero di righe ADR presenti per il DDT</returns>
    Public Function ControllaPresenzaAdr(ByRef DBData As OdbcConnection, ByVal KDDT As Integer) As Integer
        Try
            Return ControllaPresenzaAdr(DBData, Nothing, KDDT)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Cerca se esiste almeno una riga ADR associata al DDT di vendita
    ''' </summary>
    ''' <param name="DBData">Connessione al DB</param>
    ''' <param name="DBDataTran">Transazione di interesse</param>
    ''' <param name="KDDT">Chiave DDT</param>
    ''' <returns>-1 Se si è verificata un'eccezione. innumero >= 0 che indica il numero di righe ADR presenti per il DDT</returns>
    Public Function ControllaPresenzaAdr(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KDDT As Integer) As Integer
        Try
            Dim sSql As String
            ' Only rows with UTILIZZOADR = 1 are counted, so rows with any other usage value never
            ' add to the result.
            sSql = "SELECT COUNT(*) FROM dt_ddtven_head_adr WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND KDDT = " & KDDT
            sSql = sSql & " AND UTILIZZOADR=" & 1
            Dim cmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(sSql, DBData)
            Else
                cmd = New OdbcCommand(sSql, DBData, DBDataTran)
            End If
            cmd.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
            ' Callers must tell -1 (error) apart from 0 (no rows).
            Return CType(cmd.ExecuteScalar, Integer)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Legge le righe ADR associate ad un DDT di vendita
    ''' </summary>
    ''' <param name="KDDT">Chiave DDT</param>
    ''' <returns>Un insieme di ArrayList (opportuno Generic chiave UtilizareADR) rappresentante le righe Adr associate</returns>
    Public Function RecuperaListaAdr(ByVal KDDT As Integer) As Dictionary(Of FunzioniProdotti.UtilizzareAdr, ArrayList)
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            Dim TornoSubito As Dictionary(Of FunzioniProdotti.UtilizzareAdr, ArrayList) = RecuperaListaAdr(DBData, DBDataTran, KDDT)
            DBData.Close()
            Return TornoSubito
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Legge le righe ADR associate ad un DDT di vendita
    ''' </summary>
    ''' <param name="DBData">Connessione al DB</param>
    ''' <param name="KDDT">Chiave DDT</param>
    ''' <returns>Un insieme di ArrayList (opportuno Generic chiave UtilizareADR) rappresentante le righe Adr associate</returns>
    Public Function RecuperaListaAdr(ByRef DBData As OdbcConnection, ByVal KDDT As Integer) As Dictionary(Of FunzioniProdotti.UtilizzareAdr, ArrayList)
        Try
            Return RecuperaListaAdr(DBData, Nothing, KDDT)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Legge le righe ADR associate ad un DDT di vendita
    ''' </summary>
    ''' <param name="DBData">Connessione al DB</param>
    ''' <param name="DBDataTran">Transazione di interesse</param>
    ''' <param name="KDDT">Chiave DDT</param>
    ''' <returns>Un insieme di ArrayList (opportuno Generic chiave UtilizareADR) rappresentante le righe Adr associate</returns>
    Public Function RecuperaListaAdr(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KDDT As Integer) As Dictionary(Of FunzioniProdotti.UtilizzareAdr, ArrayList)
        Try
            Dim sSql As String
            sSql = "SELECT * FROM dt_ddtven_head_adr WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND KDDT = " & KDDT
            Dim cmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(sSql, DBData)
            Else
                cmd = New OdbcCommand(sSql, DBData, DBDataTran)
            End If
            cmd.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
            Dim ODBCAdapt As New OdbcDataAdapter(cmd)
            Dim MyTable As New DataTable()
            ' All summary rows of the note are loaded into memory before grouping.
            ODBCAdapt.Fill(MyTable)
            Dim MyRows As IEnumerator = MyTable.Rows.GetEnumerator()
            Dim TornoSubito As New Dictionary(Of FunzioniProdotti.UtilizzareAdr, ArrayList)

            ' Rows are grouped by UTILIZZOADR. A usage with no rows has no key, so no rows gives
            ' an empty dictionary, while an error gives Nothing.
            Do While MyRows.MoveNext()
                Dim UtilizAdr As FunzioniProdotti.UtilizzareAdr = FunzioniProdotti.UtilizzareAdr.NonImpostato
                ' A NULL usage value makes this cast throw, and the whole read then returns
                ' Nothing.
                UtilizAdr = CType(MyRows.Current("UTILIZZOADR"), FunzioniProdotti.UtilizzareAdr)
                If Not TornoSubito.ContainsKey(UtilizAdr) Then
                    TornoSubito.Add(UtilizAdr, New ArrayList)
                End If
                ' The enumerator itself is passed, positioned on the current row.
                TornoSubito.Item(UtilizAdr).Add(RiempiStrutturaRigaAdr(MyRows))
            Loop
            Return TornoSubito
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class 'FunzioniDDTVendita
