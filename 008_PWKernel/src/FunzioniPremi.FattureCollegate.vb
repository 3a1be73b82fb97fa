Imports System.Data.Odbc
Imports PWDataDefine
Imports TelnoVan.MailMessage
Imports TelnoVan.Extensions

Partial Public Class FunzioniPremi


    ''' <summary>
    ''' Restituisce la lista Chiave (int) delle fatture fornitore anche già utilizzata caricandola dei filtri
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="kPremio"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaFattureFornitoreCollegate(ByRef DBData As OdbcConnection, ByVal kPremio As Integer) As HashSet(Of Integer)
        Try
            ' Runs without a transaction, so each read uses the connection on its own.
            Return RecuperaListaFattureFornitoreCollegate(DBData, Nothing, kPremio)
        Catch ex As Exception
            ' Errors are logged and Nothing is returned. Callers must tell Nothing apart from an
            ' empty set.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Restituisce la lista Chiave (int) delle fatture fornitore anche già utilizzata caricandola dei filtri
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="kPremio"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaFattureFornitoreCollegate(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KPremio As Integer) As HashSet(Of Integer)
        Try
            Dim FunzioniLegami As New FunzioniLegami(Login)
            Dim ListaFatture As New HashSet(Of Integer)
            'recupero la/e fatture collegate al premio
            Dim Filtri As Hashtable = RecuperaFiltriPremio(DBData, DBDataTran, KPremio, "FATTUREFORNITORE")
            If Filtri.ContainsKey("FATTUREFORNITORE") Then
                ' Valore1 holds the comma-separated invoice keys of the filter.
                Dim Filtro As FiltroPremio = Filtri("FATTUREFORNITORE")
                Dim lista As String() = Filtro.Valore1.Split(",")
                For Each item In lista
                    ' The literal 0 is passed ByRef as a temporary, so only whether the item
                    ' parses is checked. Add then converts the text to Integer. Repeated keys
                    ' collapse in the HashSet.
                    If item.IsNotEmpty AndAlso Integer.TryParse(item, 0) Then
                        ListaFatture.Add(item)
                    End If
                Next
            End If
            ' An empty set means the premio has no FATTUREFORNITORE filter. Nothing means an error
            ' was logged.
            Return ListaFatture
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' restituisce l'elenco delle fatture fornitore in base ad un ente che lo include, alle date di validità e ai filtri
    ''' </summary>
    Public Function RecuperaListaFattureFornitoreCollegabili(ByRef DBData As OdbcConnection, ByVal KPremio As Integer, Optional ByVal Protocollo As String = "", Optional ByVal Numero As String = "", Optional ByVal DataDa As Integer = 0, Optional ByVal DataA As Integer = 0) As ArrayList
        Try
            Dim Lista As New ArrayList
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim FunzioniFatture As New FunzioniFattureFornitore(Login)
            Dim PremioMaster As Premio = RecuperaPremio(DBData, KPremio)
            ' A missing premio is reported through the exception path, so the method returns
            ' Nothing.
            If Not (PremioMaster.Chiave > 0) Then Throw New Exception("er_RecuperaPremio")
            Dim SQLCommand As String = ""
            Dim Comando As OdbcCommand = Nothing
            Dim Adattatore As OdbcDataAdapter = Nothing
            Dim result As DataTable = Nothing
            Dim Riga As System.Collections.IEnumerator = Nothing
            Dim ListaCodiciFornitori As New List(Of String)
            ' Any other reference type adds no supplier codes.
            Select Case PremioMaster.TipoEntitaRif
                Case "CLIENTE", "CONSORZIO"
                    Dim Elemento As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, PremioMaster.EntitaRif, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                    If Elemento.Codice = "" Then Throw New Exception("er_RecuperaElemento_" & PremioMaster.EntitaRif)
                    ' Only the customer's own supplier code (CodFornCorr) is used. Empty codes are
                    ' skipped.
                    If Not Elemento.AttributiFinanziari.CodFornCorr.IsEmpty Then ListaCodiciFornitori.Add(Elemento.AttributiFinanziari.CodFornCorr)
                Case "ASSOCIAZIONE"
                    'Carica la lista codici clienti (fatturazione) associata all'associazione
                    'in dt_enti il campo associazione replica i KCons/KCli a cui è stato aggiunto il suffisso _F quando sono...
                    'clienti di fatturazione (direttamente o collegati ad un consorzio)
                    '...quindi cerco tutti quelli che hanno in quel campo l'associazione di questo premio
                    SQLCommand = "SELECT CLIENTEFATTURAZIONE from an_enti WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO ='')"
                    SQLCommand += " AND ASSOCIAZIONE=?"
                    SQLCommand += " AND CODICE=CLIENTEFATTURAZIONE" 'selezionerà solo i record di elementi che sono a partita pagata
                    Comando = New OdbcCommand(SQLCommand, DBData)
                    Comando.Parameters.AddWithValue("?", Login.Azienda)
                    Comando.Parameters.AddWithValue("?", PremioMaster.EntitaRif)
                    Adattatore = New OdbcDataAdapter(Comando)
                    result = New DataTable
                    Adattatore.Fill(result)
                    Riga = result.Rows.GetEnumerator
                    While Riga.MoveNext
                        Dim Elemento As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, CStr(Riga.Current("CLIENTEFATTURAZIONE")), FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                        ' One billing customer that cannot be read aborts the whole list.
                        If Elemento.Codice = "" Then Throw New Exception("er_RecuperaElemento_" & Riga.Current("CLIENTEFATTURAZIONE"))
                        If Not Elemento.AttributiFinanziari.CodFornCorr.IsEmpty Then ListaCodiciFornitori.Add(Elemento.AttributiFinanziari.CodFornCorr)
                    End While
            End Select
            SQLCommand = "SELECT CHIAVE FROM dt_fatfor_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO ='')"
            ' The premio's ValiditaDa is always a lower bound. DataDa can only narrow the range
            ' further, because both conditions must hold.
            SQLCommand += " AND DATAFATTURA >= " & PremioMaster.ValiditaDa
            ' Several customers of one association can share a supplier code, so codes are made
            ' distinct before building the IN list.
            SQLCommand += " AND CODICEELEMENTO IN (" & ListaCodiciFornitori.Distinct.ToSqList(Login) & ")"

            Dim ParametriRicerca As New List(Of String)
            If Protocollo <> "" Then
                SQLCommand += " AND PROTOCOLLO LIKE ?"
                ' The search value is wrapped in "%" for a substring match. Any "%" or "_" typed
                ' by the user also acts as a wildcard.
                ParametriRicerca.Add("%" & Protocollo & "%")
            End If

            If Numero <> "" Then
                SQLCommand += " AND NUMEROFATTURA LIKE ?"
                ParametriRicerca.Add("%" & Numero & "%")
            End If

            ' Zero means no bound. Values that Utility.IsDate rejects are ignored rather than
            ' failing the search.
            If DataDa <> 0 AndAlso Utility.IsDate(DataDa) Then
                SQLCommand += " AND DATAFATTURA >= " & DataDa
            End If
            If DataA <> 0 AndAlso Utility.IsDate(DataA) Then
                SQLCommand += " AND DATAFATTURA <= " & DataA
            End If
            Comando = New OdbcCommand(SQLCommand, DBData)
            ' ODBC "?" placeholders bind by position. The company goes first, then the Protocollo
            ' and Numero patterns in the same order their conditions were appended. The date
            ' conditions are written inline and add no parameters.
            Comando.Parameters.AddWithValue("?", Login.Azienda)
            For Each ValoreRicerca As String In ParametriRicerca
                Comando.Parameters.AddWithValue("?", ValoreRicerca)
            Next
            Adattatore = New OdbcDataAdapter(Comando)
            result = New DataTable
            Adattatore.Fill(result)
            Riga = result.Rows.GetEnumerator
            While Riga.MoveNext
                Dim TestataFattura As FunzioniFattureFornitore.TestataFatturaFornitore = FunzioniFatture.RecuperaTestataFatturaFornitore(DBData, CInt(Riga.Current("CHIAVE")))
                ' One supplier invoice header that cannot be read makes the whole method return
                ' Nothing.
                If Not (TestataFattura.Chiave > 0) Then Throw New Exception("er_RecuperaFatturaFornitore_" & Riga.Current("CHIAVE"))
                Lista.Add(TestataFattura)
            End While
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Restituisce la lista delle chiavi dei premi legati a una fattura
    ''' </summary>
    ''' <param name="ChiaveFattura">Chiave della fattura</param>
    ''' <returns>ArrayList di Integer</returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaPremiDaFattura(ByVal ChiaveFattura As Integer, ByVal Ciclo As FunzioniAnagrafiche.TipoCausale) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ListaTemp As ArrayList = RecuperaListaPremiDaFattura(DBData, ChiaveFattura, Ciclo)
            DBData.Close()
            Return ListaTemp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' The wrapper owns this connection. Finally closes it when an exception skipped the
            ' Close above.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Restituisce la lista delle chiavi dei premi legati a una fattura
    ''' </summary>
    ''' <param name="ChiaveFattura">Chiave della fattura</param>
    ''' <returns>ArrayList di Integer</returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaPremiDaFattura(ByRef DBData As OdbcConnection, ByVal ChiaveFattura As Integer, ByVal Ciclo As FunzioniAnagrafiche.TipoCausale) As ArrayList
        Try
            Return RecuperaListaPremiDaFattura(DBData, Nothing, ChiaveFattura, Ciclo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Restituisce la lista delle chiavi dei premi legati a una fattura
    ''' </summary>
    ''' <param name="ChiaveFattura">Chiave della fattura</param>
    ''' <returns>ArrayList di Integer</returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaPremiDaFattura(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveFattura As Integer,
                                                ByVal Ciclo As FunzioniAnagrafiche.TipoCausale) As ArrayList
        Try
            Dim ListaPremi As New ArrayList
            Dim tipoFattura As String = ""
            ' Any other Ciclo leaves tipoFattura empty, and the CAMPO condition then compares
            ' against an empty name.
            Select Case Ciclo
                Case FunzioniAnagrafiche.TipoCausale.Acquisto
                    tipoFattura = "FATTUREFORNITORE"
                Case FunzioniAnagrafiche.TipoCausale.Vendita
                    tipoFattura = "NOTAACCREDITO"
            End Select
            ' DISTINCT lists a premio once even when several of its filter rows contain the key.
            Dim SQLCommand As String = "SELECT DISTINCT(KPREMIO) FROM dt_premi_filt"
            SQLCommand += " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            ' VALORE1 and the key are both wrapped in commas so a key matches only as a whole list
            ' element. For example, stored "12,345" becomes ",12,345,", which matches "%,345,%"
            ' but not "%,34,%".
            SQLCommand += " AND CONCAT(',', VALORE1, ',') LIKE '%," & ChiaveFattura & ",%'"
            SQLCommand += " AND CAMPO = '" + tipoFattura + "'"
            Dim Comando As New OdbcCommand(SQLCommand, DBData, DBDataTran)
            Comando.Parameters.AddWithValue("?", Login.Azienda)
            Dim Adattatore As New OdbcDataAdapter(Comando)
            Dim result As New DataTable
            Adattatore.Fill(result)
            Dim Riga As System.Collections.IEnumerator = result.Rows.GetEnumerator
            While Riga.MoveNext
                ' Concatenating with "" turns a DBNull KPREMIO into an empty string, so null rows
                ' are skipped before CInt.
                If (Riga.Current("KPREMIO") & "").trim() <> "" Then
                    Dim Premio As Premio = RecuperaPremio(DBData, DBDataTran, CInt(Riga.Current("KPREMIO")))
                    ' Keys in filter rows whose premio cannot be read, or comes back with Chiave
                    ' 0, are left out.
                    If Premio.Chiave > 0 Then ListaPremi.Add(Premio.Chiave)
                End If
            End While
            Return ListaPremi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Modifica i filtri del premio secondo la lista indicata e ne ricalcola lo stato, aggiornando i legami
    ''' </summary>
    ''' <param name="kPremio">Chiave del premio da rettificare</param>
    ''' <param name="listaChiavi">Lista coma separated delle chiavi documenti da includere/escludere</param>
    ''' <param name="Modalita">Include o esclude i documenti indicati</param>
    ''' <param name="Ciclo">Specifica se Acquisto: elabora solo le fatture di acquisti, se vendita selezione solo le note di accredito</param>
    ''' <returns>True se riesce a modificare la lista del premio</returns>
    ''' <remarks></remarks>
    Public Function ModificaListaFattureCollegate(ByVal kPremio As Integer, ByVal listaChiavi As String, ByVal Modalita As Modalita, ByVal Ciclo As FunzioniAnagrafiche.TipoCausale) As Boolean
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ListaTemp As Boolean = ModificaListaFattureCollegate(DBData, kPremio, listaChiavi, Modalita, Ciclo)
            DBData.Close()
            Return ListaTemp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' The wrapper owns this connection and closes it here when an exception skipped the
            ' Close above.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Modifica i filtri del premio secondo la lista indicata e ne ricalcola lo stato, aggiornando i legami
    ''' </summary>
    ''' <param name="DBData">riferimento al DB dati</param>
    ''' <param name="kPremio">Chiave del premio da rettificare</param>
    ''' <param name="listaChiavi">Lista coma separated delle chiavi documenti da includere/escludere</param>
    ''' <param name="Modalita">Include o esclude i documenti indicati</param>
    ''' <param name="Ciclo">Specifica se Acquisto: elabora solo le fatture di acquisti, se vendita selezione solo le note di accredito</param>
    ''' <returns>True se riesce a modificare la lista del premio</returns>
    ''' <remarks></remarks>
    Public Function ModificaListaFattureCollegate(ByRef DBData As OdbcConnection, ByVal kPremio As Integer, ByVal listaChiavi As String, ByVal Modalita As Modalita, ByVal Ciclo As FunzioniAnagrafiche.TipoCausale) As Boolean
        Try
            ' Without a transaction, each delete, insert and state change below takes effect on
            ' its own.
            Return ModificaListaFattureCollegate(DBData, Nothing, kPremio, listaChiavi, Modalita, Ciclo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Modifica i filtri del premio secondo la lista indicata e ne ricalcola lo stato, aggiornando i legami
    ''' </summary>
    ''' <param name="DBData">riferimento al DB dati</param>
    ''' <param name="kPremio">Chiave del premio da rettificare</param>
    ''' <param name="listaChiavi">Lista coma separated delle chiavi documenti da includere/escludere</param>
    ''' <param name="Modalita">Include o esclude i documenti indicati</param>
    ''' <param name="Ciclo">Specifica se Acquisto: elabora solo le fatture di acquisti, se vendita selezione solo le note di accredito</param>
    ''' <returns>True se riesce a modificare la lista del premio</returns>
    ''' <remarks></remarks>
    Public Function ModificaListaFattureCollegate(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal kPremio As Integer, ByVal listaChiavi As String,
                                                  ByVal Modalita As Modalita, ByVal Ciclo As FunzioniAnagrafiche.TipoCausale) As Boolean
        Try
            'recupero l'oggetto premio
            Dim Premio As Premio = RecuperaPremio(DBData, DBDataTran, kPremio)
            If Not (Premio.Chiave > 0) Then Throw New Exception("er_RecuperaPremio_" & kPremio)
            Dim tipoFattura As String = ""
            Dim filtro As String = ""
            Select Case Ciclo
                Case FunzioniAnagrafiche.TipoCausale.Acquisto
                    tipoFattura = "FATTUREFORNITORE"
                    filtro = "FATTURAFORNITORE"
                Case FunzioniAnagrafiche.TipoCausale.Vendita
                    tipoFattura = "NOTAACCREDITO"
                    filtro = "FATTURAVENDITA"
            End Select
            'recupero la lista delle fatture collegate al premio
            Dim Filtri As Hashtable = RecuperaFiltriPremio(DBData, DBDataTran, Premio.Chiave, tipoFattura)
            Dim listaFiltrataPerPremio As New HashSet(Of String)
            If Filtri.ContainsKey(tipoFattura) Then
                Dim FiltroTrovato As FiltroPremio = Filtri(tipoFattura)
                ' The stored list is split on commas as-is. Entries are not trimmed.
                Dim chiaviAttualiCollegate As String() = FiltroTrovato.Valore1.Split(",")
                For Each chiave In chiaviAttualiCollegate
                    listaFiltrataPerPremio.Add(chiave)
                Next
            End If
            ' Taken before the include/exclude step changes the set. It records whether a filter
            ' row and links existed before, and only then are they deleted below.
            Dim nessunFiltroPerPremio As Boolean = (listaFiltrataPerPremio.Count = 0)

            ' An empty listaChiavi changes nothing. The method returns True without touching
            ' filters, state or links.
            If listaChiavi <> "" Then
                Select Case Modalita
                    Case FunzioniPremi.Modalita.Includi
                        ' Keys are compared as text, not numbers. Callers must use the same format
                        ' as the stored list, because "5" and " 5" count as two different entries.
                        For Each chiave As String In listaChiavi.Split(",")
                            If Not listaFiltrataPerPremio.Contains(chiave) Then listaFiltrataPerPremio.Add(chiave)
                        Next
                    Case FunzioniPremi.Modalita.Escludi
                        For Each chiave As String In listaChiavi.Split(",")
                            ' Excluding a key that is not in the set is ignored.
                            If listaFiltrataPerPremio.Contains(chiave) Then listaFiltrataPerPremio.Remove(chiave)
                        Next
                End Select
                ' For example, stored "3,7" with Includi "7,9" gives 3, 7 and 9, each once. Stored
                ' "3,7" with Escludi "7" gives "3".
                Dim listaFinalePerPremio As String = String.Join(",", listaFiltrataPerPremio.ToArray)

                ''elimino tutti i filtri collegati al premio inserito
                If (Not nessunFiltroPerPremio) AndAlso (Not EliminaFiltriPremio(DBData, DBDataTran, Premio.Chiave, tipoFattura)) Then Throw New Exception("er_EliminaFiltriPremio_" & Premio.Chiave.ToString())
                'inserisce il filtro fatture fornitore nel premio
                If listaFinalePerPremio <> "" Then
                    InserisciFiltriPremio(DBData, DBDataTran, Premio.Chiave, tipoFattura, listaFinalePerPremio, "", "")
                    ' A non-empty list always leaves the premio Confermato. The state is changed
                    ' only when it differs.
                    If Premio.StatoPremio <> FunzioniPremi.StatoPremio.Confermato Then
                        If Not CambiaStatoPremio(DBData, DBDataTran, kPremio, FunzioniPremi.StatoPremio.Confermato) Then Throw New Exception("er_CambiaStatoPremio_" & kPremio.ToString())
                        'Non ricalcolo il premio perchè vado a ricaricare gli elementi
                    End If
                Else
                    ' An empty final list means no filter row is written, and the premio goes back
                    ' to Nuovo.
                    If Not CambiaStatoPremio(DBData, DBDataTran, kPremio, FunzioniPremi.StatoPremio.Nuovo) Then Throw New Exception("er_CambiaStatoPremio_" & kPremio.ToString)
                End If

                Dim FunzioniLegami As New FunzioniLegami(Login)
                'rinserisce i Legami EV - >dt_legamipass
                Dim FunzioniFatture As New FunzioniFattureFornitore(Login)


                'elimina tutti i legami che interpellano fatture a punto credito
                If Not nessunFiltroPerPremio Then
                    'Il premio deve essere collegato ad almeno una fattura
                    'Toglie i legami solo se ho già legato con una fattura
                    If FunzioniLegami.EliminaLegame(DBData, DBDataTran, "dt_legamipass", CStr(Premio.Chiave),
                                                "PREMIO", FunzioniLegami.TipiLegami.Padre, "", filtro, FunzioniLegami.FiltroLegame.Uguaglianza, False) < 0 Then
                        Throw New Exception("er_EliminaLegami dt_legamipass " & Premio.Chiave)
                    End If

                    'eliminiamo anche i legami diretti Premio -> Fatture nella tabella dt_legami
                    If Ciclo = FunzioniAnagrafiche.TipoCausale.Vendita Then
                        If FunzioniLegami.EliminaLegame(DBData, DBDataTran, "dt_legami", CStr(Premio.Chiave), "PREMIO",
                                                    FunzioniLegami.TipiLegami.Padre, "", filtro, FunzioniLegami.FiltroLegame.Uguaglianza, False) < 0 Then
                            Throw New Exception("er_EliminaLegami dt_legamipass " & Premio.Chiave)
                        End If
                    End If
                End If
                'lego svincolando le vecchie fatture eventualmente legate a this.premio
                For Each chiave As String In listaFiltrataPerPremio
                    Dim chiaveNumerica As Integer = 0
                    If Integer.TryParse(chiave, chiaveNumerica) AndAlso chiaveNumerica > 0 Then
                        If Not FunzioniLegami.InserisciLegame(DBData, DBDataTran, "dt_legamipass", CStr(Premio.Chiave),
                                                              CStr(chiaveNumerica), "PREMIO", filtro, False) Then
                            Throw New Exception("er_InserisciLegame dt_legamipass " & Premio.Chiave & " " & filtro & " " & chiaveNumerica)
                        End If
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the keys of the premio's NOTAACCREDITO documents that still exist in dt_fatven_head.
    ''' Returns Nothing on error.
    ''' </summary>
    Public Function RecuperaListaNoteCollegate(ByVal KPremio As Integer) As ArrayList

        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ListaNote As ArrayList = RecuperaListaNoteCollegate(DBData, KPremio)
            DBData.Close()
            Return ListaNote
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaListaNoteCollegate(ByRef DBData As OdbcConnection, ByVal KPremio As Integer) As ArrayList
        Try
            Return RecuperaListaNoteCollegate(DBData, Nothing, KPremio)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaListaNoteCollegate(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KPremio As Integer) As ArrayList
        Try
            'recupero la lista delle note collegate al premio
            Dim Filtri As Hashtable = RecuperaFiltriPremio(DBData, DBDataTran, KPremio, "NOTAACCREDITO")
            Dim listaNoteFiltrataPerPremio As New HashSet(Of String)
            If Filtri.ContainsKey("NOTAACCREDITO") Then
                Dim Filtro As FiltroPremio = Filtri("NOTAACCREDITO")
                Dim chiaviAttualiCollegate As String() = Filtro.Valore1.Split(",")
                For Each chiave In chiaviAttualiCollegate
                    ' Only numeric keys are kept, and duplicates collapse in the set.
                    If Integer.TryParse(chiave, 0) Then listaNoteFiltrataPerPremio.Add(chiave)
                Next
            End If
            Dim ListaKNote As New ArrayList
            ' The query is skipped when no keys remain, so no empty IN list is built.
            If listaNoteFiltrataPerPremio.Count > 0 Then
                'carico l'elenco delle fatture vendita inserite nel filtro dei premi, di quelle reali ci prendo la chiave
                Dim SQLCommand As String = "SELECT CHIAVE" _
                                            & " FROM dt_fatven_head" _
                                            & " WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "")
                ' Keys with no row in dt_fatven_head that passes the company/state condition are
                ' dropped. Keys of removed documents are therefore not returned.
                SQLCommand += " AND CHIAVE IN (" & listaNoteFiltrataPerPremio.Concat(",") & ")"
                Dim Comando As OdbcCommand = Nothing
                ' The transaction is attached only when the caller supplied one.
                If DBDataTran Is Nothing Then
                    Comando = New OdbcCommand(SQLCommand, DBData)
                Else
                    Comando = New OdbcCommand(SQLCommand, DBData, DBDataTran)
                End If
                Dim Adattatore As New OdbcDataAdapter(Comando)
                Dim result As New DataTable
                Adattatore.Fill(result)
                Dim Riga As System.Collections.IEnumerator = result.Rows.GetEnumerator
                While Riga.MoveNext
                    'Aggiungo tutto senza verificare il ciclo perchè un eventuale cambio di ciclo delle note non dovrebbe essere ammesso
                    ListaKNote.Add(Riga.Current("CHIAVE"))
                End While
            End If
            Return ListaKNote
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns the document keys stored in the premio's KFATT filter as strings. Returns Nothing on
    ''' error.
    ''' </summary>
    Public Function RecuperaListaKFattureCalcolo(ByVal KPremio As Integer) As ArrayList
        'recupera l'elenco delle fatture vendita inserite nel filtro dei premi, di quelle reali ci prendo la chiave
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ListaKFatture As New ArrayList
            ListaKFatture = RecuperaListaKFattureCalcolo(DBData, KPremio)
            DBData.Close()
            Return ListaKFatture
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaListaKFattureCalcolo(ByRef DBData As OdbcConnection, ByVal KPremio As Integer) As ArrayList
        Try
            Return RecuperaListaKFattureCalcolo(DBData, Nothing, KPremio)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaListaKFattureCalcolo(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KPremio As Integer) As ArrayList
        'recupera l'elenco delle fatture vendita inserite nel filtro dei premi, di quelle reali ci prendo la chiave
        Try
            Dim ListaKFatture As New ArrayList
            'carico l'elenco delle fatture vendita inserite nel filtro dei premi, di quelle reali ci prendo la chiave
            Dim SQLCommand As String = "SELECT VALORE1 FROM dt_premi_filt"
            SQLCommand += " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            SQLCommand += " AND KPREMIO = " & KPremio
            SQLCommand += " AND CAMPO = 'KFATT'"
            Dim Comando As OdbcCommand
            If DBDataTran IsNot Nothing Then
                Comando = New OdbcCommand(SQLCommand, DBData, DBDataTran)
            Else
                Comando = New OdbcCommand(SQLCommand, DBData)
            End If
            Comando.Parameters.AddWithValue("?", Login.Azienda)
            ' ExecuteScalar reads VALORE1 from the first matching row only. A NULL or missing
            ' value becomes "".
            Dim result As String = (Comando.ExecuteScalar & "").ToString.Trim
            If (result IsNot Nothing AndAlso result.Trim <> "") Then
                ' Keys are added as strings, without parsing or trimming. For example, "4,8"
                ' yields "4" and "8".
                For Each chiave In result.Split(",")
                    ListaKFatture.Add(chiave)
                Next
            End If
            Return ListaKFatture
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#Region "Obsoleto...da ricaricare gli elementi quando cambia stato del premio"
    ''' <summary>
    ''' Modifica i filtri del premio secondo la lista indicata e ne ricalcola lo stato aggiornando i legami
    ''' </summary>
    ''' <param name="kPremio">Chiave del premio da rettificare</param>
    ''' <param name="listaChiavi">Lista coma separated delle chiavi documenti da includere/escludere</param>
    ''' <param name="Modalita">Include o esclude i documenti indicati</param>
    ''' <returns>True se riesce a modificare la lista del premio</returns>
    ''' <remarks></remarks>
    Public Function ModificaListaFatture(ByVal kPremio As Integer, ByVal listaChiavi As String, ByVal Modalita As FunzioniPremi.Modalita) As Boolean
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ListaTemp As Boolean = ModificaListaFatture(DBData, kPremio, listaChiavi, Modalita)
            DBData.Close()
            Return ListaTemp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Modifica i filtri del premio secondo la lista indicata e ne ricalcola lo stato aggiornando i legami
    ''' </summary>
    ''' <param name="DBData">riferimento al DB dati</param>
    ''' <param name="kPremio">Chiave del premio da rettificare</param>
    ''' <param name="listaChiavi">Lista coma separated delle chiavi documenti da includere/escludere</param>
    ''' <param name="Modalita">Include o esclude i documenti indicati</param>
    ''' <returns>True se riesce a modificare la lista del premio</returns>
    ''' <remarks></remarks>
    Public Function ModificaListaFatture(ByRef DBData As OdbcConnection, ByVal kPremio As Integer, ByVal listaChiavi As String, ByVal Modalita As FunzioniPremi.Modalita) As Boolean
        Try
            Return ModificaListaFatture(DBData, Nothing, kPremio, listaChiavi, Modalita)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


#End Region
End Class
