' Works out how a bonus's taxable base splits across the customer, association, consortium, agent,
' area head and area manager groupings of the invoices it covers, and also provides row mappers
' and a lookup for contract costs. The calculation overloads chain together: the one without a
' connection opens its own, the one without a transaction passes Nothing, and the full one loads
' the invoice keys, queries vl_fatven_prod with CreaSQLWhere's filters, sums each row's net amount
' per grouping key and turns each key into a RisultatoSuddiviso. Every layer logs failures and
' returns Nothing, so Nothing signals an error while an empty list signals no matching data.
Imports System.Data.Odbc

Partial Public Class FunzioniPremi

#Region "Calcolo Premio"
    ''' <summary>
    ''' Opens a connection from Login.DBAziendaString only for this call and delegates to the
    ''' connection overload; the Finally block closes it even when the inner call or Open throws.
    ''' </summary>
    Public Function CalcolaImponibilePremiSuddivisi(ByVal ObjPremio As Premio, ByVal ObjCompetenza As CompetenzaPremio, ByVal HashFiltri As Hashtable, ByVal ImponibileTotale As Decimal, ByVal ConsideraScontiPag As Boolean) As ArrayList
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            CalcolaImponibilePremiSuddivisi = CalcolaImponibilePremiSuddivisi(DBData, ObjPremio, ObjCompetenza, HashFiltri, ImponibileTotale, ConsideraScontiPag)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            CalcolaImponibilePremiSuddivisi = Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Runs the calculation with no transaction, so the command executes directly on the
    ''' connection.
    ''' </summary>
    Public Function CalcolaImponibilePremiSuddivisi(ByRef DBData As Odbc.OdbcConnection, ByVal ObjPremio As Premio, ByVal ObjCompetenza As CompetenzaPremio, ByVal HashFiltri As Hashtable, ByVal ImponibileTotale As Decimal, ByVal ConsideraScontiPag As Boolean) As ArrayList
        Try
            CalcolaImponibilePremiSuddivisi = CalcolaImponibilePremiSuddivisi(DBData, Nothing, ObjPremio, ObjCompetenza, HashFiltri, ImponibileTotale, ConsideraScontiPag)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            CalcolaImponibilePremiSuddivisi = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns one RisultatoSuddiviso per distinct grouping key, where Importo is the summed net
    ''' amount and Risultato is that amount divided by ImponibileTotale; for example 250 over a
    ''' total of 1000 gives 0.25.
    ''' </summary>
    Public Function CalcolaImponibilePremiSuddivisi(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, _
                                                    ByVal ObjPremio As Premio, ByVal ObjCompetenza As CompetenzaPremio, ByVal HashFiltri As Hashtable, ByVal ImponibileTotale As Decimal, ByVal ConsideraScontiPag As Boolean) As ArrayList
        Try
            Dim HAImponibili As New Hashtable
            Dim ARRisultati As New ArrayList
            Dim FunzioniAna As New FunzioniAnagrafiche(Login)
            ' Caches each causale already fetched in this call, keyed by code, so
            ' RecuperaCausaleVendita runs once per distinct causale rather than once per row.
            Dim HACausaliEsclusePremi As New Hashtable

            'Recupera le Causali incluse nel Premio
            Dim SQLCausaliInclude As String = "SELECT CODICE FROM an_causaliven WHERE " & _
                                              "(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND " & _
                                              "(STATO IS NULL OR STATO = '') AND " & _
                                              "ESCLUDIDAPREMI = 0"
            ' Used as a subquery so that article rows count only when their article code is an
            ' expense item flagged for statistics.
            Dim SQLVDInclude As String = "SELECT DISTINCT CODICE FROM an_vocidispesa WHERE " & _
                                      "(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND " & _
                                      "(STATO IS NULL OR STATO = '') AND " & _
                                      "CONSIDERAINSTATISTICHE='true'"

            'Recupero della lista delle Fatture che possiedono Costi Contrattuali su cui è Sorto il Premio
            Dim ListaFatture As ArrayList = RecuperaListaKFattureCalcolo(DBData, DBDataTran, ObjPremio.Chiave)

            ' With no invoice keys the query is skipped, HAImponibili stays empty and the method
            ' returns an empty list rather than Nothing.
            If (ListaFatture IsNot Nothing) AndAlso (ListaFatture.Count > 0) Then
                'Calcolo dell'Imponibile delle Fatture suddiviso per Associaz/Consorz/Agente/Capozona/AreaManager del Cliente
                Dim SQL As String = " SELECT CHIAVEFATTURA, CAUSALE, VATOT, CLIENTEFATTURAZIONE, CLIENTESPEDIZIONE, ASSOCIAZIONE, CONSORZIO, AGENTE, CAPOZONA, AREAMANAGER"
                ' The payment-discount column is selected only when it will be read at the
                ' matching step in the row loop.
                If ConsideraScontiPag Then
                    SQL &= ", VASCONTOPAG"
                End If
                SQL &= " FROM vl_fatven_prod"
                SQL &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND " & _
                        "(STATO IS NULL OR STATO = '')"
                ' The bonus validity range filters either the competence date or the invoice date;
                ' any other DataCalcolo value adds no date filter at all.
                Select Case ObjCompetenza.DataCalcolo
                    Case DataCalcoloPremio.DataCompetenza
                        SQL &= " AND DATACOMPETENZA >= " & ObjPremio.ValiditaDa
                        SQL &= " AND DATACOMPETENZA <= " & ObjPremio.ValiditaA
                    Case DataCalcoloPremio.DataFattura
                        SQL &= " AND DATAFATTURA >= " & ObjPremio.ValiditaDa
                        SQL &= " AND DATAFATTURA <= " & ObjPremio.ValiditaA
                End Select
                'nessun articolo omaggio
                SQL &= " AND OMAGGIO = 0"
                'Solo Causali conteggiate nei premi
                SQL &= " AND CAUSALE IN (" & SQLCausaliInclude & ")"
                'Inserisco l'ultima condizione solo in caso di variabili in statistica
                SQL &= " AND ("
                ' TIPORIGA is compared as a quoted string holding the integer value of each
                ' CausaleRiga member; descriptive, balance-sheet and income-statement rows pass
                ' unconditionally, article rows only through the expense-item subquery.
                SQL &= "    (TIPORIGA = '" & CInt(CausaleRiga.Descrittiva) & "')"
                SQL &= " OR (TIPORIGA = '" & CInt(CausaleRiga.Articolo) & "' AND CODICEARTICOLO IN(" & SQLVDInclude & "))"
                SQL &= " OR (TIPORIGA = '" & CInt(CausaleRiga.ContoPatrimoniale) & "')"
                SQL &= " OR (TIPORIGA = '" & CInt(CausaleRiga.ContoEconomico) & "')"
                SQL &= ")"
                ' The invoice keys are joined with commas into an unquoted IN list, restricting
                ' the sum to invoices returned for this bonus.
                SQL &= " AND CHIAVEFATTURA IN (" & String.Join(",", ListaFatture.ToArray) & ")"
                'filtri sul cliente ed inserimento dei filtri inseriti dall'utente
                Dim SQLWhere As String = CreaSQLWhere(ObjPremio, HashFiltri)
                ' A successful CreaSQLWhere always appends at least the entity filter, so an empty
                ' string can only mean it failed and logged; throwing here sends control to the
                ' outer Catch, which returns Nothing.
                If If(SQLWhere, "").Trim = "" Then
                    Throw New Exception("er_CreaSQLWhere")
                End If
                SQL &= SQLWhere
                Dim SQLCommand As Odbc.OdbcCommand = Nothing
                ' When a transaction is supplied the command must be bound to it, since a command
                ' on a connection with a pending transaction cannot run outside it.
                If DBDataTran Is Nothing Then
                    SQLCommand = New Odbc.OdbcCommand(SQL, DBData)
                Else
                    SQLCommand = New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
                End If
                Dim SQLDataAdapter As New Odbc.OdbcDataAdapter(SQLCommand)
                Dim DTB As New DataTable
                SQLDataAdapter.Fill(DTB)
                Dim RigheDati As IEnumerator(Of DataRow) = DTB.Rows.GetEnumerator
                Dim stringaAccumulo As String = ""
                Dim rigafattura As New FunzioniFattureVendita.RigaFattura
                Dim Causale As New FunzioniAnagrafiche.CausaleVendita
                While RigheDati.MoveNext
                    ' Builds the grouping key from seven trimmed fields joined by "-": invoicing
                    ' customer C01, shipping customer C02, empty association and consortium, agent
                    ' A7, empty area head and manager M1 give "C01-C02---A7--M1", which the result
                    ' loop splits back into its seven parts by position.
                    stringaAccumulo = (RigheDati.Current.Item("CLIENTEFATTURAZIONE") & "").Trim & "-"
                    stringaAccumulo &= (RigheDati.Current.Item("CLIENTESPEDIZIONE") & "").Trim & "-"
                    stringaAccumulo &= (RigheDati.Current.Item("ASSOCIAZIONE") & "").Trim & "-"
                    stringaAccumulo &= (RigheDati.Current.Item("CONSORZIO") & "").Trim & "-"
                    stringaAccumulo &= (RigheDati.Current.Item("AGENTE") & "").Trim & "-"
                    stringaAccumulo &= (RigheDati.Current.Item("CAPOZONA") & "").Trim & "-"
                    stringaAccumulo &= (RigheDati.Current.Item("AREAMANAGER") & "").Trim
                    'Recupera i Valori della Riga
                    rigafattura = New FunzioniFattureVendita.RigaFattura()
                    rigafattura.ChiaveFattura = RigheDati.Current.Item("CHIAVEFATTURA")
                    rigafattura.VaTot = RigheDati.Current.Item("VATOT")
                    If ConsideraScontiPag Then
                        rigafattura.VaScontoPag = RigheDati.Current.Item("VASCONTOPAG")
                    End If

                    'Se è NtAccredito/NdCredito/A/S inverte i segni dei valori monetari
                    If HACausaliEsclusePremi.ContainsKey(RigheDati.Current.Item("CAUSALE")) Then
                        Causale = HACausaliEsclusePremi(RigheDati.Current.Item("CAUSALE"))
                        If Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                            rigafattura.VaTot *= (-1)
                            rigafattura.VaScontoPag *= (-1)
                        End If
                    Else
                        Causale = FunzioniAna.RecuperaCausaleVendita(DBData, DBDataTran, RigheDati.Current.Item("CAUSALE") & "")
                        ' A causale that resolves to an empty code aborts the whole calculation
                        ' with an error naming that causale.
                        If If(Causale.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & RigheDati.Current.Item("CAUSALE"))
                        If Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                            rigafattura.VaTot *= (-1)
                            rigafattura.VaScontoPag *= (-1)
                        End If
                        ' Only the first occurrence of a causale reaches this branch, so Add never
                        ' meets a duplicate key.
                        HACausaliEsclusePremi.Add(RigheDati.Current.Item("CAUSALE"), Causale)
                    End If

                    'Caso speciale: 'HAImponibili.ContainsKey' fallisce poichè la stringaAccumulo non esiste
                    '               allora somme in un unico oggetto
                    If HAImponibili.ContainsKey(stringaAccumulo) Then
                        ' Each row adds VaTot minus VaScontoPag rounded to six decimals, so rows
                        ' sharing a grouping key accumulate into a single total.
                        HAImponibili(stringaAccumulo) += Math.Round((rigafattura.VaTot - rigafattura.VaScontoPag), 6, MidpointRounding.AwayFromZero)
                    Else
                        HAImponibili.Add(stringaAccumulo, Math.Round((rigafattura.VaTot - rigafattura.VaScontoPag), 6, MidpointRounding.AwayFromZero))
                    End If

                End While
            End If

            Dim FattureSuddivise As New RisultatoSuddiviso
            ' Enumeration order of the Hashtable is not defined, so the order of the returned list
            ' carries no meaning.
            If (HAImponibili IsNot Nothing) AndAlso (HAImponibili.Count > 0) Then
                'Memorizzazione dell'Imponibile suddiviso nell'ARRAY
                Dim RisultatiImponibili As IDictionaryEnumerator = HAImponibili.GetEnumerator()
                Dim RisultatiImponibiliValue As DictionaryEntry
                While RisultatiImponibili.MoveNext
                    RisultatiImponibiliValue = RisultatiImponibili.Current
                    FattureSuddivise = New RisultatoSuddiviso
                    'Recupero Cliente di fatturazione, Associazione, Consorzio, Agente e Capozona
                    FattureSuddivise.ClieFatt = (RisultatiImponibiliValue.Key.ToString.Split("-")(0) & "").Trim
                    FattureSuddivise.ClieSped = (RisultatiImponibiliValue.Key.ToString.Split("-")(1) & "").Trim
                    FattureSuddivise.Associazione = (RisultatiImponibiliValue.Key.ToString.Split("-")(2) & "").Trim
                    FattureSuddivise.Consorzio = (RisultatiImponibiliValue.Key.ToString.Split("-")(3) & "").Trim
                    FattureSuddivise.Agente = (RisultatiImponibiliValue.Key.ToString.Split("-")(4) & "").Trim
                    FattureSuddivise.Capozona = (RisultatiImponibiliValue.Key.ToString.Split("-")(5) & "").Trim
                    FattureSuddivise.AreaManager = (RisultatiImponibiliValue.Key.ToString.Split("-")(6) & "").Trim
                    FattureSuddivise.Importo = Math.Round(RisultatiImponibiliValue.Value, 6, MidpointRounding.AwayFromZero)
                    ' The share is computed from the unrounded group sum and then rounded to six
                    ' decimals away from zero.
                    FattureSuddivise.Risultato = Math.Round(RisultatiImponibiliValue.Value / ImponibileTotale, 6, MidpointRounding.AwayFromZero)

                    ARRisultati.Add(FattureSuddivise)
                End While
            End If
            CalcolaImponibilePremiSuddivisi = ARRisultati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            CalcolaImponibilePremiSuddivisi = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Turns each FiltroPremio into an SQL fragment that begins with AND or OR, doubling
    ''' apostrophes in values, then appends the bonus entity filter; on any exception it logs and
    ''' returns an empty string, which the caller treats as failure.
    ''' </summary>
    Private Function CreaSQLWhere(ByVal ObjPremio As Premio, ByVal HashFiltri As Hashtable) As String
        Try
            Dim result As String = ""
            For Each value As FiltroPremio In HashFiltri.Values
                ' Fragments follow the Hashtable's value order, which matters for AGGIUNGI because
                ' AND binds tighter than OR.
                Select Case value.Modalita.ToUpper
                    Case "UGUALE"
                        result &= " AND (" & value.Campo & " ='" & (value.Valore1 & "").Replace("'", "''") & "')"
                    Case "DAA"
                        ' DAA cases: only Valore1 gives equality; both set give a range where
                        ' Valore2 "*" drops the upper bound, so C001 with * gives CAMPO >= 'C001';
                        ' only Valore2 gives an upper bound; both empty add nothing.
                        If value.Valore1 <> "" And value.Valore2 = "" Then
                            'Se il primo argomento è valorizzato e il secondo no, considera solo il primo per cercare la Chiave corrispondente
                            result &= " AND (" & value.Campo & " ='" & (value.Valore1 & "").Replace("'", "''") & "')"
                        ElseIf value.Valore1 <> "" Then
                            result &= " AND (" & value.Campo & " >='" & (value.Valore1 & "").Replace("'", "''") & "')"
                            If value.Valore2 <> "*" Then
                                result &= " AND (" & value.Campo & " <='" & (value.Valore2 & "").Replace("'", "''") & "')"
                            End If
                        ElseIf value.Valore2 <> "*" AndAlso value.Valore2 <> "" Then
                            result &= " AND (" & value.Campo & " <='" & (value.Valore2 & "").Replace("'", "''") & "')"
                        End If
                    Case "ESCLUDI"
                        ' Valore1 is a comma-separated list; after doubling apostrophes, each
                        ' comma becomes a quote-comma-quote pair, so A,B becomes NOT IN('A','B').
                        result &= " AND (" & value.Campo & " NOT IN('" & value.Valore1.Replace("'", "''").Replace(",", "','") & "'))"
                    Case "AGGIUNGI"
                        ' Joined with OR, so rows in this list can satisfy the WHERE through this
                        ' branch together with whatever fragments follow it.
                        result &= " OR (" & value.Campo & " IN('" & value.Valore1.Replace("'", "''").Replace(",", "','") & "'))"
                    Case "LIKE"
                        result &= " AND (" & value.Campo & " LIKE '%" & (value.Valore1 & "").Replace("'", "''") & "%')"
                    Case "MULTI"
                        result &= " AND (" & value.Campo & " IN('" & value.Valore1.Replace("'", "''").Replace(",", "','") & "'))"
                End Select
            Next
            'inserisco il filtro sul cliente
            If ObjPremio.TipoEntitaRif = "CLIENTE" Then
                'filtro sulla fattura
                result &= " AND (CLIENTEFATTURAZIONE ='" & (ObjPremio.EntitaRif & "").Replace("'", "''") & "')"
            Else
                result &= " AND (" & ObjPremio.TipoEntitaRif & " ='" & (ObjPremio.EntitaRif & "").Replace("'", "''") & "')"
            End If
            'Restituzione del Risultato
            CreaSQLWhere = result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            CreaSQLWhere = ""
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Copies the current row of an already advanced enumerator into a CostiContrClie by column
    ''' name; a missing column or incompatible value is logged and yields Nothing.
    ''' </summary>
    Private Function RiempiStrutturaCostiContrClie(ByVal RigheDati As IEnumerator) As CostiContrClie
        Try
            Dim CostiContratto As New CostiContrClie()
            CostiContratto.Chiave = RigheDati.Current("CHIAVE")
            CostiContratto.Entita = RigheDati.Current("ENTITA")
            CostiContratto.TipoEntita = RigheDati.Current("TIPOENTITA")
            CostiContratto.Causale = RigheDati.Current("CAUSALE")
            CostiContratto.Giustificazione = RigheDati.Current("GIUSTIFICAZIONE")
            CostiContratto.NumeroFattura = RigheDati.Current("NUMEROFATTURA")
            CostiContratto.DataFattura = RigheDati.Current("DATAFATTURA")
            CostiContratto.AnnoConsegna = RigheDati.Current("ANNOCONSEGNA")
            CostiContratto.ImportoNetto = RigheDati.Current("IMPORTONETTO")
            CostiContratto.MeseDa = RigheDati.Current("MESEDA")
            CostiContratto.MeseA = RigheDati.Current("MESEA")
            CostiContratto.Suddiviso = RigheDati.Current("SUDDIVISO")

            RiempiStrutturaCostiContrClie = CostiContratto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RiempiStrutturaCostiContrClie = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same mapping as RiempiStrutturaCostiContrClie but for a split cost row, including its budget
    ''' key, percentage and split amount.
    ''' </summary>
    Private Function RiempiStrutturaCostiContrClie_Sudd(ByVal RigheDati As IEnumerator) As CostiContrClie_Sudd
        Try
            Dim CostiSuddivisi As New CostiContrClie_Sudd()
            CostiSuddivisi.Chiave = RigheDati.Current("CHIAVE")
            CostiSuddivisi.ChiaveBudget = RigheDati.Current("CHIAVEBUDGET")
            CostiSuddivisi.Entita = RigheDati.Current("ENTITA")
            CostiSuddivisi.TipoEntita = RigheDati.Current("TIPOENTITA")
            CostiSuddivisi.ClieFatt = RigheDati.Current("CLIEFATT")
            CostiSuddivisi.ClieSped = RigheDati.Current("CLIESPED")
            CostiSuddivisi.ImportoNetto = RigheDati.Current("IMPORTONETTO")
            CostiSuddivisi.Percentuale = RigheDati.Current("PERCENTUALE")
            CostiSuddivisi.ImportoSuddiviso = RigheDati.Current("IMPORTOSUDDIVISO")
            CostiSuddivisi.Agente = RigheDati.Current("AGENTE")
            CostiSuddivisi.Capozona = RigheDati.Current("CAPOZONA")

            RiempiStrutturaCostiContrClie_Sudd = CostiSuddivisi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RiempiStrutturaCostiContrClie_Sudd = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens a dedicated connection for a single lookup by key and guarantees it is closed in
    ''' Finally when the lookup or Open fails.
    ''' </summary>
    Public Function RecuperaCostiContrClie(ByVal Chiave As Integer) As CostiContrClie
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim OBJCostiContratto As CostiContrClie = RecuperaCostiContrClie(DBData, Chiave)

            DBData.Close()
            RecuperaCostiContrClie = OBJCostiContratto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaCostiContrClie = Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Delegates with no transaction, so the lookup runs directly on the given connection.
    ''' </summary>
    Public Function RecuperaCostiContrClie(ByRef DBData As Odbc.OdbcConnection, ByVal Chiave As Integer) As CostiContrClie
        Try
            RecuperaCostiContrClie = RecuperaCostiContrClie(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaCostiContrClie = Nothing
        End Try
    End Function

End Class
