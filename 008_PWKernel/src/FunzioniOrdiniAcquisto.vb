Imports System.Data.Odbc

Partial Public Class FunzioniOrdiniAcquisto
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    Dim Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' Every method uses Login for the connection string, the company filter and the user recorded
    ''' by Utility.LogRecord, so it must be set here before any call.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

#Region "Recupero ordini"

    ''' <summary>
    ''' Restituisce un ArrayList con le chiavi degli ordini di acquisto aperti (cioè non ancora bollettati/caricati
    ''' a magazzino) in cui è presente una certa tipologia di prodotto
    ''' </summary>
    ''' <param name="CodiceProdotto">Codice del prodotto che deve risultare associato all'ordine di acquisto</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaChiaviOrdiniNonBollettatiCompletamenteDaCodiceProdotto(ByVal CodiceProdotto As String) As ArrayList
        ' Wrapper that opens its own connection from Login.DBAziendaString for a single call.
        ' Callers that already hold a connection use the overload that takes DBdata.
        Dim DBDatiLocal As New Odbc.OdbcConnection

        Try
            DBDatiLocal.ConnectionString = Login.DBAziendaString
            DBDatiLocal.Open()
            Dim Risultato As ArrayList
            Risultato = RecuperaChiaviOrdiniNonBollettatiCompletamenteDaCodiceProdotto(DBDatiLocal, CodiceProdotto)
            DBDatiLocal.Close()
            Return Risultato
        Catch ex As Exception
            ' Errors are logged with the current user and reported as Nothing, so callers must
            ' test for Nothing before using the list.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Closes the connection on the exception path as well. After a normal return it is
            ' already closed, so the State check skips a second Close.
            If DBDatiLocal.State <> ConnectionState.Closed Then DBDatiLocal.Close()
        End Try
    End Function
    ''' <summary>
    ''' Restituisce un ArrayList con le chiavi degli ordini di acquisto aperti (cioè non ancora bollettati/caricati
    ''' a magazzino) in cui è presente una certa tipologia di prodotto
    ''' </summary>
    ''' <param name="DBdata">Connessione al database aziendale</param>
    ''' <param name="CodiceProdotto">Codice del prodotto che deve risultare associato all'ordine di acquisto</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaChiaviOrdiniNonBollettatiCompletamenteDaCodiceProdotto(ByRef DBdata As Odbc.OdbcConnection, ByVal CodiceProdotto As String) As ArrayList
        Try
            ' Rows with NULL or empty DITTA count as belonging to every company. STATO must be
            ' empty, and progress 'N' or 'P' keeps only orders not yet fully delivered. DISTINCT
            ' returns each order key once, even when the product appears on several of its rows.
            Dim ListaChiavi As New ArrayList
            'Creo la query command di testata
            Dim CmdSelect As String = "SELECT DISTINCT CHIAVEORDINE FROM dt_ordacq_rows " &
            "WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')" &
            " AND (STATO IS NULL OR STATO='')" &
            " AND CODICEPRODOTTO=?"
            'Prendo solo gli ordini non conclusi
            CmdSelect &= " AND (AVANZAMETOBOLLETTAZIONE='N' OR AVANZAMETOBOLLETTAZIONE='P')"
            'Eseguo la query
            Dim MyDbCommand As New OdbcCommand(CmdSelect, DBdata)
            ' A Nothing product code is sent as an empty string, so the marker is always bound.
            MyDbCommand.Parameters.AddWithValue("@CodiceProdotto", If(CodiceProdotto, ""))
            Dim MyDataAdapterTestata As New Odbc.OdbcDataAdapter(MyDbCommand)
            Dim MyDataTableTestata As New DataTable
            MyDataAdapterTestata.Fill(MyDataTableTestata)
            For Each MyDataRowTestata In MyDataTableTestata.Rows
                ' Keys are added as the raw column values, without conversion.
                ListaChiavi.Add(MyDataRowTestata("CHIAVEORDINE"))
            Next
            ' An order with no matches returns an empty list. Nothing from this function means
            ' only that an error occurred.
            Return ListaChiavi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce una lista di ordini di acquisto con Fornitore=<paramref name="Fornitore"/> 
    ''' che rispettano <paramref name="TipoCausale"/> e rientrano tra <paramref name="FiltroDataDa"/>
    ''' e <paramref name="FiltroDataA"/> e non sono ancora stati completamente fatturati
    ''' </summary>
    ''' <param name="Fornitore"></param>
    ''' <param name="FiltroDataDa"></param>
    ''' <param name="FiltroDataA"></param>
    ''' <param name="TipoCausale"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaOrdiniNonFatturatiCompletamente(ByVal Fornitore As String, ByVal FiltroDataDa As String, ByVal FiltroDataA As String, ByVal TipoCausale As FunzioniAnagrafiche.TipoCausaleAcquisto) As List(Of TestataOrdineAcquisto)
        Dim DBDatiLocal As New Odbc.OdbcConnection

        Try
            DBDatiLocal.ConnectionString = Login.DBAziendaString
            DBDatiLocal.Open()
            Dim Risultato As List(Of TestataOrdineAcquisto)
            Risultato = RecuperaOrdiniNonFatturatiCompletamente(DBDatiLocal, Fornitore, FiltroDataDa, FiltroDataA, TipoCausale)
            DBDatiLocal.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBDatiLocal.State <> ConnectionState.Closed Then DBDatiLocal.Close()
        End Try
    End Function

    ''' <summary>
    ''' Restituisce una lista di ordini di acquisto con Fornitore=<paramref name="Fornitore"/> 
    ''' che rispettano <paramref name="TipoCausale"/> e rientrano tra <paramref name="FiltroDataDa"/>
    ''' e <paramref name="FiltroDataA"/> e non sono ancora stati completamente fatturati
    ''' </summary>
    ''' <param name="DBData">Database aziendale</param>
    ''' <param name="Fornitore"></param>
    ''' <param name="FiltroDataDa"></param>
    ''' <param name="FiltroDataA"></param>
    ''' <param name="TipoCausale"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaOrdiniNonFatturatiCompletamente(ByRef DBdata As Odbc.OdbcConnection, ByVal Fornitore As String, ByVal FiltroDataDa As String, ByVal FiltroDataA As String, ByVal TipoCausale As FunzioniAnagrafiche.TipoCausaleAcquisto) As List(Of TestataOrdineAcquisto)
        Try
            Dim Lista As New List(Of TestataOrdineAcquisto)
            Dim FunFF As New FunzioniFattureFornitore(Login)
            Dim Fun As New FunzioniAnagrafiche(Login)
            ' CausaliFatturabili is a comma-separated list. Inside the surrounding quotes,
            ' Replace(",", "','") turns A,B into IN('A','B'). These codes go into the text rather
            ' than being bound, so they add no ? markers and do not shift parameter positions.
            Dim CausaliFatturabili As String = FunFF.RecuperaCausaliAcquistoFatturabili(DBdata)
            Dim MyDbCommand As New OdbcCommand()
            MyDbCommand.Connection = DBdata

            Dim CmdSelect As String = "SELECT * FROM dt_ordacq_head WHERE CODICEFORNITORE=?"
            ' OdbcCommand binds each ? by position and ignores the parameter name, so parameters
            ' must be added in the same order as their markers appear in the text: supplier first,
            ' then the from-date, then the to-date. A Nothing supplier is sent as an empty string.
            MyDbCommand.Parameters.AddWithValue("@Fornitore", If(Fornitore, ""))
            CmdSelect &= " AND (AVANZAMENTOFATTURAZIONE='N' OR AVANZAMENTOFATTURAZIONE='P')"
            'Prendo solo le causali di acquisto fatturabili
            CmdSelect &= " AND CAUSALE IN('" & CausaliFatturabili.Replace(",", "','") & "')"

            ' This second IN is ANDed with the billable one, so only causals in both lists pass.
            ' With Nessuno the type filter is left out and every billable causal is kept.
            If TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.Nessuno Then
                CmdSelect &= " AND CAUSALE IN ('" & Fun.RecuperaCausaliAcquistoDaTipo(TipoCausale).Replace(",", "','") & "')"
            End If

            ' Each date bound is added only when Utility.IsDate accepts the string, so an empty or
            ' unparsable value leaves that side of the range open. Both bounds are inclusive, and
            ' the original string is bound, not a converted date.
            If Utility.IsDate(FiltroDataDa) Then
                CmdSelect &= " AND DATAORDINE >= ?"
                MyDbCommand.Parameters.AddWithValue("@FiltroDataDa", FiltroDataDa)
            End If
            If Utility.IsDate(FiltroDataA) Then
                CmdSelect &= " AND DATAORDINE <= ?"
                MyDbCommand.Parameters.AddWithValue("@FiltroDataA", FiltroDataA)
            End If

            ' The command text is assigned only here because clauses and their parameters are
            ' appended together above, and the final text must match the parameter order.
            MyDbCommand.CommandText = CmdSelect
            Dim MyDataAdapterTestata As New Odbc.OdbcDataAdapter(MyDbCommand)
            Dim MyDataTableTestata As New DataTable
            MyDataAdapterTestata.Fill(MyDataTableTestata)
            ' The enumerator itself is passed on each step, and the filling function reads its
            ' Current row.
            Dim RigheDati As System.Collections.Generic.IEnumerator(Of DataRow) = MyDataTableTestata.Rows.GetEnumerator
            While RigheDati.MoveNext
                Lista.Add(RiempiStrutturaTestataOrdineAcquisto(RigheDati))
            End While
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce un ArrayList con le testate degli ordini di acquisto non ancora fatturati
    ''' e con acconto inferiore al totale dell'ordine
    ''' </summary>
    ''' <param name="Fornitore">Fornitore da filtrare</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaOrdiniNonFatturatiConAccontoInferioreAlTot(ByVal Fornitore As String) As ArrayList
        Dim DBDatiLocal As New Odbc.OdbcConnection

        Try
            DBDatiLocal.ConnectionString = Login.DBAziendaString
            DBDatiLocal.Open()
            Dim Risultato As ArrayList
            Risultato = RecuperaOrdiniNonFatturatiConAccontoInferioreAlTot(DBDatiLocal, Fornitore)
            DBDatiLocal.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBDatiLocal.State <> ConnectionState.Closed Then DBDatiLocal.Close()
        End Try
    End Function
    ''' <summary>
    ''' Restituisce un ArrayList con le testate degli ordini di acquisto non ancora fatturati
    ''' e con acconto inferiore al totale dell'ordine
    ''' </summary>
    ''' <param name="Fornitore">Fornitore da filtrare</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaOrdiniNonFatturatiConAccontoInferioreAlTot(ByRef DBdata As Odbc.OdbcConnection, ByVal Fornitore As String) As ArrayList
        Try
            Dim ListaOrdini As New ArrayList
            'Creo la query command di testata
            Dim CmdSelect As String = "SELECT * FROM dt_ordacq_head WHERE CODICEFORNITORE=?"
            ' Only 'N' is accepted here, so partially invoiced orders are excluded, unlike
            ' RecuperaOrdiniNonFatturatiCompletamente. For example, an order of 1000 with an
            ' advance of 300 is listed, while one with an advance of 1000 is not. If either total
            ' is NULL, the comparison is not true and the row is left out.
            CmdSelect &= " AND AVANZAMENTOFATTURAZIONE='N'"
            'Prendo solo gli ordini non fatturati e con acconto inferiore al totale
            CmdSelect &= " AND TOTALEACCONTO<TOTALEORDINE"
            Dim MyDbCommand As New OdbcCommand(CmdSelect, DBdata)
            MyDbCommand.Parameters.AddWithValue("@Fornitore", If(Fornitore, ""))
            Dim MyDataAdapterTestata As New Odbc.OdbcDataAdapter(MyDbCommand)
            Dim MyDataTableTestata As New DataTable
            MyDataAdapterTestata.Fill(MyDataTableTestata)
            Dim RigheDati As System.Collections.IEnumerator = MyDataTableTestata.Rows.GetEnumerator
            While RigheDati.MoveNext
                ListaOrdini.Add(RiempiStrutturaTestataOrdineAcquisto(RigheDati))
            End While
            Return ListaOrdini
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Funzioni varie"

    ''' <summary>
    ''' Ritorna true se sono presenti righe in transito. False se non sono presenti righe
    ''' in transito o in caso di errore
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ControllaPresenzaRigheInTransito() As Boolean
        Dim DBDatiLocal As New Odbc.OdbcConnection

        Try
            DBDatiLocal.ConnectionString = Login.DBAziendaString
            DBDatiLocal.Open()
            Dim Risultato As Boolean = ControllaPresenzaRigheInTransito(DBDatiLocal)
            DBDatiLocal.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBDatiLocal.State <> ConnectionState.Closed Then DBDatiLocal.Close()
        End Try
    End Function
    ''' <summary>
    ''' Ritorna true se sono presenti righe in transito. False se non sono presenti righe
    ''' in transito o in caso di errore
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ControllaPresenzaRigheInTransito(ByRef DBdata As Odbc.OdbcConnection) As Boolean
        Try
            ' Counts every row in dt_ordacq_tran, with no company filter.
            Dim Cmd As String = "SELECT COUNT(*) FROM dt_ordacq_tran"
            Dim DbCommand As New OdbcCommand(Cmd, DBdata)
            Dim RigheRateoziDaFatturare As Object = DbCommand.ExecuteScalar()
            ' The scalar is checked for Nothing and DBNull before parsing. Either one falls
            ' through to the False below.
            If RigheRateoziDaFatturare IsNot Nothing AndAlso RigheRateoziDaFatturare IsNot DBNull.Value Then
                ' Integer.Parse receives the count as an Object. A count larger than
                ' Integer.MaxValue throws, which ends in the catch and returns False.
                If Integer.Parse(RigheRateoziDaFatturare) > 0 Then
                    Return True
                Else
                    Return False
                End If
            End If
            Return False
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ritorna true se sono presenti righe in transito con codice prodotto passato.
    ''' </summary>
    ''' <param name="CodiceProdotto">Identificativo del prodotto da ricercare nella tabella transito.</param>
    ''' <returns>true in caso presa righe nella tabella transito. False in caso di errore o di non presenza.</returns>
    ''' <remarks></remarks>
    Public Function ControllaPresenzaRigheInTransitoProdotto(ByVal CodiceProdotto As String) As Boolean
        Dim DBDatiLocal As New Odbc.OdbcConnection

        Try
            DBDatiLocal.ConnectionString = Login.DBAziendaString
            DBDatiLocal.Open()
            Dim Risultato As Boolean = ControllaPresenzaRigheInTransitoProdotto(DBDatiLocal, CodiceProdotto)
            DBDatiLocal.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBDatiLocal.State <> ConnectionState.Closed Then DBDatiLocal.Close()
        End Try
    End Function
    ''' <summary>
    ''' Ritorna true se sono presenti righe in transito con codice prodotto passato.
    ''' </summary>
    ''' <param name="CodiceProdotto">Identificativo del prodotto da ricercare nella tabella transito.</param>
    ''' <param name="DBdata">Connessione database aziendale</param>
    ''' <returns>true in caso presa righe nella tabella transito. False in caso di errore o di non presenza.</returns>
    ''' <remarks></remarks>
    Public Function ControllaPresenzaRigheInTransitoProdotto(ByRef DBdata As Odbc.OdbcConnection, ByVal CodiceProdotto As String) As Boolean
        Try
            Dim Cmd As String = "SELECT COUNT(*) FROM dt_ordacq_tran WHERE CODICEPRODOTTO=?"
            Dim DbCommand As New OdbcCommand(Cmd, DBdata)
            DbCommand.Parameters.AddWithValue("@CodiceProdotto", If(CodiceProdotto, ""))
            Dim RigheRateoziDaFatturare As Object = DbCommand.ExecuteScalar()
            If RigheRateoziDaFatturare IsNot Nothing AndAlso RigheRateoziDaFatturare IsNot DBNull.Value Then
                If Integer.Parse(RigheRateoziDaFatturare) > 0 Then
                    Return True
                Else
                    Return False
                End If
            End If
            Return False
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "ORDINE"

    ''' <summary>
    ''' Riempie la struttura TestataOrdineAcquisto
    ''' </summary>
    ''' <param name="RigheDati"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function RiempiStrutturaTestataOrdineAcquisto(ByVal RigheDati As System.Collections.Generic.IEnumerator(Of DataRow)) As TestataOrdineAcquisto
        ' Reads the row at the enumerator's current position, so the caller must already have
        ' called MoveNext successfully. Any exception while reading, such as a missing column, is
        ' logged and a blank TestataOrdineAcquisto is returned instead of Nothing. The calling
        ' lists then receive an empty entry rather than failing.
        Try
            Dim RigaTestataOrdineAcquisto As New TestataOrdineAcquisto
            RigaTestataOrdineAcquisto.Chiave = RigheDati.Current.Item("CHIAVE")
            RigaTestataOrdineAcquisto.NumeroOrdine = RigheDati.Current.Item("NUMEROORDINE")
            RigaTestataOrdineAcquisto.DataOrdine = RigheDati.Current.Item("DATAORDINE")
            RigaTestataOrdineAcquisto.Fornitore = RigheDati.Current.Item("CODICEFORNITORE")
            RigaTestataOrdineAcquisto.Causale = RigheDati.Current.Item("CAUSALE")
            RigaTestataOrdineAcquisto.Valuta = RigheDati.Current.Item("VALUTA")
            RigaTestataOrdineAcquisto.ModalitaConsegna = RigheDati.Current.Item("MODALITACONSEGNA")
            RigaTestataOrdineAcquisto.ModalitaSpedizione = RigheDati.Current.Item("MODALITASPEDIZIONE")
            RigaTestataOrdineAcquisto.ModalitaPagamento = RigheDati.Current.Item("MODALITAPAGAMENTO")
            RigaTestataOrdineAcquisto.Vettore = RigheDati.Current.Item("VETTORE")
            RigaTestataOrdineAcquisto.Vettore2 = RigheDati.Current.Item("VETTORE2")
            RigaTestataOrdineAcquisto.IndirizzoPartenza = RigheDati.Current.Item("INDIRIZZOPARTENZA")
            RigaTestataOrdineAcquisto.IndirizzoAltElementoAssociato = RigheDati.Current.Item("INDIRIZZOALTELEMENTOASSOCIATO")
            RigaTestataOrdineAcquisto.IndirizzoAltIndirizzoAssociato = RigheDati.Current.Item("INDIRIZZOALTINDIRIZZOASSOCIATO")
            RigaTestataOrdineAcquisto.DataCreazione = RigheDati.Current.Item("DATACREAZIONE")
            RigaTestataOrdineAcquisto.Riferimenti = RigheDati.Current.Item("RIFERIMENTI")
            RigaTestataOrdineAcquisto.UserCreazione = RigheDati.Current.Item("USERCREAZIONE")
            'IBAN
            RigaTestataOrdineAcquisto.OpzioneIBAN = False
            ' OpzioneIBAN stays False for NULL or blank values. Concatenating with "" turns DBNull
            ' into an empty string so Trim can be called.
            If (RigheDati.Current.Item("OPZIONEIBAN") & "").trim() <> "" Then RigaTestataOrdineAcquisto.OpzioneIBAN = RigheDati.Current.Item("OPZIONEIBAN")
            RigaTestataOrdineAcquisto.Banca = RigheDati.Current.Item("BANCA")
            RigaTestataOrdineAcquisto.Magazzino = RigheDati.Current.Item("MAGAZZINO")
            RigaTestataOrdineAcquisto.DataConsegnaRichiesta = RigheDati.Current.Item("DATACONSEGNARICHIESTA")
            RigaTestataOrdineAcquisto.DataConsegnaConfermata = RigheDati.Current.Item("DATACONSEGNACONFERMATA")
            RigaTestataOrdineAcquisto.DataConsegnaReale = RigheDati.Current.Item("DATACONSEGNAREALE")
            ' The same & "" idiom turns a NULL STAMPATO into an empty string before trimming.
            RigaTestataOrdineAcquisto.Stampato = (RigheDati.Current.Item("STAMPATO") & "").trim()
            ' INVIATO is trimmed and upper-cased before conversion, so the code is compared
            ' without surrounding spaces or case differences.
            RigaTestataOrdineAcquisto.Inviato = FunzioniDocumentale.ConvertiStatoInvio_DaCodice_AEnumeratore(Login, Utility, (RigheDati.Current.Item("INVIATO") & "").ToString.Trim.ToUpper)

            RigaTestataOrdineAcquisto.TotaleOrdine = RigheDati.Current.Item("TOTALEORDINE")
            'AVANZAMENTOBOLLETTAZIONE,TOTALEBOLLETTATO,
            Select Case (RigheDati.Current.Item("AVANZAMENTOBOLLETTAZIONE") & "").ToString.Trim.ToUpper
                Case "N"
                    RigaTestataOrdineAcquisto.AvanzamentoBollettazione = AvanzamentoOrdineAcquisto.NonIniziata
                Case "P"
                    RigaTestataOrdineAcquisto.AvanzamentoBollettazione = AvanzamentoOrdineAcquisto.Parziale
                Case "C"
                    RigaTestataOrdineAcquisto.AvanzamentoBollettazione = AvanzamentoOrdineAcquisto.Completata
            End Select

            RigaTestataOrdineAcquisto.TotaleBollettato = RigheDati.Current.Item("TOTALEBOLLETTATO")
            'AVANZAMENTOFATTURAZIONE,TOTALEFATTURATO,TOTALEACCONTO,
            Select Case (RigheDati.Current.Item("AVANZAMENTOFATTURAZIONE") & "").ToString.Trim.ToUpper
                Case "N"
                    RigaTestataOrdineAcquisto.AvanzamentoFatturazione = AvanzamentoOrdineAcquisto.NonIniziata
                Case "P"
                    RigaTestataOrdineAcquisto.AvanzamentoFatturazione = AvanzamentoOrdineAcquisto.Parziale
                Case "C"
                    RigaTestataOrdineAcquisto.AvanzamentoFatturazione = AvanzamentoOrdineAcquisto.Completata
            End Select

            RigaTestataOrdineAcquisto.TotaleFatturato = RigheDati.Current.Item("TOTALEFATTURATO")

            RigaTestataOrdineAcquisto.TotaleAcconto = RigheDati.Current.Item("TOTALEACCONTO")

            RigaTestataOrdineAcquisto.TotaleAMagazzino = RigheDati.Current.Item("TOTALEAMAGAZZINO")

            RigaTestataOrdineAcquisto.ContattoRifFornitore = RigheDati.Current.Item("CONTATTORIFFORNITORE")
            RigaTestataOrdineAcquisto.ContattoRiFSpedizione = RigheDati.Current.Item("CONTATTORIFSPEDIZIONE")
            RigaTestataOrdineAcquisto.Imballi = RigheDati.Current.Item("IMBALLI")
            RigaTestataOrdineAcquisto.Revisione = RigheDati.Current.Item("REVISIONE")
            RigaTestataOrdineAcquisto.PreparatoUser = RigheDati.Current.Item("PREPARATOUSER")
            RigaTestataOrdineAcquisto.PreparatoData = RigheDati.Current.Item("PREPARATODATA")
            RigaTestataOrdineAcquisto.ApprovatoUser = RigheDati.Current.Item("APPROVATOUSER")
            RigaTestataOrdineAcquisto.ApprovatoData = RigheDati.Current.Item("APPROVATODATA")
            RigaTestataOrdineAcquisto.EsenzioneIVA = RigheDati.Current.Item("ESENZIONEIVA")
            RigaTestataOrdineAcquisto.Ricorsivo = RigheDati.Current.Item("RICORSIVO")
            RigaTestataOrdineAcquisto.ContrattoRiferimento = RigheDati.Current.Item("CONTRATTORIFERIMENTO")
            RigaTestataOrdineAcquisto.StatoApprovazione = RigheDati.Current.Item("STATOAPPROVAZIONE")
            RigaTestataOrdineAcquisto.DataDecorrenzaPagamento = RigheDati.Current.Item("DATADECORRENZAPAGAMENTO")
            Return RigaTestataOrdineAcquisto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Dim RigaTestataOrdineAcquisto As New TestataOrdineAcquisto
            Return RigaTestataOrdineAcquisto
        End Try

    End Function

    ''' <summary>
    ''' Funzione che preleva la testata dell'ordine passato
    ''' Ritorna <paramref name="Nothing"/> in caso<br/>
    ''' -Errore
    ''' -Ordine non trovato
    ''' </summary>
    ''' <param name="Chiave"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaTestataOrdineAcquisto(ByVal Chiave As Integer) As TestataOrdineAcquisto
        'Tento l'apertura del database
        Dim DBDatiLocale As New Data.Odbc.OdbcConnection
        Try
            DBDatiLocale.ConnectionString = Login.DBAziendaString
            DBDatiLocale.Open()
            Dim RigaTestataOrdineAcquisto As TestataOrdineAcquisto
            Dim Tran As Odbc.OdbcTransaction = Nothing
            RigaTestataOrdineAcquisto = RecuperaTestataOrdineAcquisto(DBDatiLocale, Tran, Chiave)
            'Chiudo la connessione al DB eventualmente aperta
            DBDatiLocale.Close()
            Return RigaTestataOrdineAcquisto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBDatiLocale.State <> ConnectionState.Closed Then
                DBDatiLocale.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Funzione che preleva la testata dell'ordine passato
    ''' Attenzione! Occorre disporre già di un accesso al database
    ''' Ritorna <paramref name="Nothing"/> in caso<br/>
    ''' -Errore
    ''' -Ordine non trovato
    ''' </summary>
    ''' <param name="Chiave"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaTestataOrdineAcquisto(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As TestataOrdineAcquisto
        Try
            Dim Tran As Odbc.OdbcTransaction = Nothing
            Return RecuperaTestataOrdineAcquisto(DBdata, Tran, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Funzione che preleva la testata dell'ordine passato
    ''' Ritorna <paramref name="Nothing"/> in caso<br/>
    ''' -Errore
    ''' -Ordine non trovato
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="Chiave"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaTestataOrdineAcquisto(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Chiave As Integer) As TestataOrdineAcquisto
        Try
            ' If no row matches, this empty instance is returned. Nothing is returned only when an
            ' exception is caught.
            Dim RigaTestataOrdineAcquisto As New TestataOrdineAcquisto
            'LEGGO LA TESTATA
            Dim CmdSelect As String = "SELECT * FROM dt_ordacq_head WHERE DITTA='" & Login.Azienda & "' AND CHIAVE=" & Chiave
            ' DITTA must equal the current company exactly here. Unlike the row query, a header
            ' with NULL or empty DITTA is not found. Chiave is an Integer, so it is concatenated
            ' as a plain number.
            Dim MyDbCommand As New OdbcCommand(CmdSelect, DBdata)
            ' The transaction is attached only when one is passed. A command run on a connection
            ' with a pending local transaction must carry that transaction, or the ODBC provider
            ' rejects it.
            If DBdataTran IsNot Nothing Then
                MyDbCommand = New OdbcCommand(CmdSelect, DBdata, DBdataTran)
            End If
            Dim MyDataAdapterTestata As New Odbc.OdbcDataAdapter(MyDbCommand)
            Dim MyDataTableTestata As New DataTable
            MyDataAdapterTestata.Fill(MyDataTableTestata)
            'RIEMPIO LA STRUTTURA DI TESTATA
            Dim RigheDati As System.Collections.IEnumerator = MyDataTableTestata.Rows.GetEnumerator
            ' If several rows matched, each overwrites the previous one, so the last row read is
            ' returned.
            While RigheDati.MoveNext
                RigaTestataOrdineAcquisto = RiempiStrutturaTestataOrdineAcquisto(RigheDati)
            End While
            Return RigaTestataOrdineAcquisto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Aumenta il valore del contatore selezionato se il numero passato è maggiore del valore attuale.
    ''' Ritorna false in caso di errore.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SettaContatoreNumeroOrdineAcquisto(ByVal NumeroOrdineAcquisto As String, ByVal AnnoContatore As Integer, ByVal listConfNumDoc As ArrayList) As Boolean
        Dim DBdata As New Data.Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The counter update runs inside this transaction, and it is committed only after the
            ' inner call reports success.
            DBdataTran = DBdata.BeginTransaction
            Dim RitornoLeggitestata As Boolean = SettaContatoreNumeroOrdineAcquisto(DBdata, DBdataTran, NumeroOrdineAcquisto, AnnoContatore, listConfNumDoc)
            ' A False result is turned into an exception so that the Commit below is skipped.
            If RitornoLeggitestata = False Then Throw New Exception("er_SettaContatoreNumeroOrdineAcquisto")
            DBdataTran.Commit()
            DBdata.Close()
            Return RitornoLeggitestata
        Catch ex As Exception
            If DBdataTran IsNot Nothing AndAlso DBdataTran.Connection IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Aumenta il valore del contatore selezionato se il numero passato è maggiore del valore attuale.
    ''' Ritorna false in caso di errore.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SettaContatoreNumeroOrdineAcquisto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal NumeroOrdineAcquisto As String, ByVal AnnoContatore As Integer, ByVal listConfNumDoc As ArrayList) As Boolean
        Try
            Dim FunzioniPW As New FunzioniPegasoWeb(Login)
            ' This overload never commits or rolls back. The caller owns DBdataTran and decides
            ' its outcome from the returned Boolean.
            If FunzioniPW.SettaContatoreNumeroDoc(DBdata, DBdataTran, NumeroOrdineAcquisto, AnnoContatore, listConfNumDoc) = False Then
                Throw New Exception("er_SettaContatoreNumeroDoc")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Sblocco"

    ''' <summary>
    ''' Ritorna true se lo sblocco è andato a buon fine
    ''' </summary>
    ''' <param name="SbloccaInteroLogin"></param>
    ''' <param name="SessionID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SbloccaContatore(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBDatiLocale As New Data.Odbc.OdbcConnection
        Dim MyTran As Odbc.OdbcTransaction = Nothing
        Try
            DBDatiLocale.ConnectionString = Login.DBAziendaString
            DBDatiLocale.Open()
            MyTran = DBDatiLocale.BeginTransaction
            Dim EsitoScript As Boolean = SbloccaContatore(DBDatiLocale, MyTran, SbloccaInteroLogin, SessionID)
            ' The changes are committed only when the inner call reports success; otherwise they
            ' are rolled back before closing.
            If EsitoScript Then
                MyTran.Commit()
            Else
                MyTran.Rollback()
            End If
            DBDatiLocale.Close()
            Return EsitoScript
        Catch ex As Exception
            ' MyTran is still Nothing if Open or BeginTransaction failed, so Rollback is attempted
            ' only when a transaction exists.
            If MyTran IsNot Nothing Then MyTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBDatiLocale.State <> ConnectionState.Closed Then
                DBDatiLocale.Close()
            End If
        End Try
    End Function

#End Region

End Class
