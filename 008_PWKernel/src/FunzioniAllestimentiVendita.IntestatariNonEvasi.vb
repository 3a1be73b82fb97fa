#Region "Imports"

Imports System.Data.Odbc
Imports System.IO
Imports TelnoVan
Imports TelnoVan.Extensions

#End Region
Partial Public Class FunzioniAllestimentiVendita

#Region "Funzioni pubbliche"

    '------------------------------------------------------------
    ' Recupera gli intestatari che hanno allestimenti
    ' disponibili per la creazione di DDT di vendita. L'elenco è una
    ' chiave univoca concatenata di intestatario, magazzino, valuta e
    ' causale di vendita prevista per la bollettazione manuale.
    '------------------------------------------------------------
    Public Function RecuperaElencoIntestatariDisponibiliPerAllestimento(ByRef DBdata As OdbcConnection,
                                                                        ByVal ModalitaNoOrd As Boolean,
                                                                        Optional ByVal DataConsegna As Integer = 0,
                                                                        Optional ByVal Intestatario As String = "") _
        As ArrayList
        Try
            '
            ' istanzio l'oggetto per la gestione delle attività sugli ordini
            Dim ObjFunzioniOrdiniVendita As New FunzioniOrdiniVendita(Me.Login)
            Dim ObjDDTVendita As New FunzioniDDTVendita(Me.Login)
            '
            ' recupera l'elenco delle causali di vendita previste per la bollettazione manuale
            Dim CausaliVenditaBollettabili As String = ObjDDTVendita.RecuperaCausaliVenditaBollettabili(DBdata)
            '
            ' dichiaro l'oggetto che conterra'...
            Dim Elenco As New ArrayList
            Dim Sql As String = "SELECT DISTINCT ELEMENTO,MAGAZZINO,VALUTA,CAUSALE FROM dt_ordven_rows WHERE AVANZAMENTOALLESTIMENTO <>'C'" &
                  " AND AVANZAMENTOBOLLETTAZIONE <>'C' AND STATO=''"
            '
            ' ... l'intestatario ha ordini di vendita in stato bollettabile
            ' TABLE dt_ordven_rows
            ' AVANZAMENTOALLESTIMENTO -> non deve essere uguale a 'C'
            ' AVANZAMENTOBOLLETTAZIONE -> non deve essere uguale a 'C'
            ' STATO -> deve essere uguale a ''
            Sql &= " AND CAUSALE IN('" & CausaliVenditaBollettabili.Replace(",", "','") & "')"
            '
            ' recupera le righe degli ordini che hanno una riga normale, coinvolta in movimenti,
            ' e staccata da un accordo
            Sql &= " AND TIPORIGA IN (" & RigaDocumento.TipoRiga.Normale & ", " & RigaDocumento.TipoRiga.ClfoStacca _
                   & ", " & RigaDocumento.TipoRiga.ClfoAcconto & ")"
            ' DataConsegna is compared as an integer with the date column.
            If DataConsegna > 0 Then Sql &= " AND DATAXAPPR<=" & DataConsegna
            '
            ' se specificato aggiunge il filtro sull'intestatario
            If Intestatario.IsNotEmpty Then Sql &= " AND ELEMENTO='" & Utility.ValidateString(Intestatario.Trim, TelnoVan.TelnoVan.MatchType.MatchExactly) & "'"
            ' The orders list is sorted by ELEMENTO, but keys added from the second query go after
            ' it in their own order, so the combined list is not sorted as a whole.
            Sql &= " ORDER BY ELEMENTO"
            '
            ' inizializzo dichiaro il DataAdapter
            Dim Cmd = New OdbcCommand(Sql, DBdata)
            Dim Da = New OdbcDataAdapter(Cmd)
            Dim Dt As New DataTable
            '
            ' recupera gli allestimenti derivati da un ordine di vendita
            Da.Fill(Dt)
            For Each row As DataRow In Dt.Rows
                Elenco.Add(row("ELEMENTO") & "-" & row("MAGAZZINO") & "-" & row("VALUTA") & "-" &
                           row("CAUSALE"))
            Next
            '
            ' completo l'elenco con gli allestimenti non derivati da ordini di vendita
            '
            ' ... l'intestatario ha allestimenti di vendita in stato bollettabile
            ' TABLE dt_allven_tran
            ' STATO=''
            Sql = "SELECT DISTINCT ELEMENTO,MAGAZZINO,VALUTA,CAUSALE FROM"
            ' ModalitaNoOrd only switches the source table of this second query. The sales order
            ' rows above are always read.
            If ModalitaNoOrd Then
                Sql &= " elrelin_allven_tran"
            Else
                Sql &= " dt_allven_tran"
            End If
            ' The comma-separated reasons become a quoted SQL list: "V01,V02" gives
            ' IN('V01','V02').
            Sql &= " WHERE STATO='' AND CAUSALE IN('" & CausaliVenditaBollettabili.Replace(",", "','") & "')"
            '
            ' recupera le righe degli allestimenti che hanno una riga normale, coinvolta in movimenti,
            ' e staccata da un accordo
            Sql &= " AND TIPORIGA IN (" & RigaDocumento.TipoRiga.Normale & ", " & RigaDocumento.TipoRiga.ClfoStacca _
                   & ", " & RigaDocumento.TipoRiga.ClfoAcconto & ")"
            ' Picking lists are filtered on DATACONSEGNARICHIESTA, while order rows use DATAXAPPR.
            ' A DataConsegna of zero or less applies no date filter to either.
            If DataConsegna > 0 Then Sql &= " AND DATACONSEGNARICHIESTA<=" & DataConsegna
            '
            ' se specificato aggiunge il filtro sull'intestatario
            If Intestatario.IsNotEmpty Then Sql &= " AND ELEMENTO='" & Utility.ValidateString(Intestatario.Trim, TelnoVan.TelnoVan.MatchType.MatchExactly) & "'"
            Sql &= " ORDER BY ELEMENTO"
            '
            ' inizializzo dichiaro il DataAdapter
            Cmd = New OdbcCommand(Sql, DBdata)
            Da = New OdbcDataAdapter(Cmd)
            Dt = New DataTable
            '
            ' recupera gli allestimenti non derivati da un ordine di vendita
            Da.Fill(Dt)
            For Each row As DataRow In Dt.Rows
                ' Only keys not already collected from the order rows are added, so a customer,
                ' warehouse, currency and reason combination found in both sources appears once,
                ' as the first query produced it. For example "C001-MAG1-EUR-V01".
                If Not Elenco.Contains(row("ELEMENTO") & "-" & row("MAGAZZINO") & "-" & row("VALUTA") & "-" &
                                       row("CAUSALE")) Then _
                    Elenco.Add(row("ELEMENTO") & "-" & row("MAGAZZINO") & "-" & row("VALUTA") & "-" &
                               row("CAUSALE"))
            Next
            '
            ' restituisco l'elenco degli allestimenti (dispobili)
            Return Elenco
        Catch ex As Exception
            '
            ' errore generico
            Utility.LogRecord(ex, Me.Login.Utente)
            ' Any failure is logged and returns Nothing instead of a list, so callers must tell
            ' Nothing apart from an empty list, which means no matches.
            Return Nothing
        End Try
    End Function

    '------------------------------------------------------------
    ' Recupera l'elenco dei numeri interni (chiavi) degli allestimenti
    ' che non sono evasi completamente e che sono di proprieta' del blocco gestito dal
    ' programma di bollettazione.
    ' Gli allestimenti che passono ad essere proprieta' del programma di
    ' bollettazione sono quelli che risultano non evasi completamente
    ' e quindi che non hanno una riga (righe se multiplo valuta) con avanzamento bollettazione non
    ' uguale a C e quantità da bollettare MAGGIORE di zero, e un residuo inferiore al totale allestito.
    ' Si ricordi che la quantita' da bollettare e' il residuo dell'evaso. Per noi i casi
    ' sono 2, quando gli allestimenti hanno ancora evaso=0 e residuo=totale,
    ' e quando gli ordini hanno parzialmente ordinato gli allestimenti,
    ' con evaso>0 e residuo<totale.
    ' Gli allestimenti totalmente bollettati sono esclusi, in quanto li
    ' gestisce il programma di registrazione.
    '------------------------------------------------------------
    Public Function RecuperaChiaviAllestimentiNonEvasiCompletamenteNiU(ByVal Intestatario As String _
                                                           , ByVal Causale As String _
                                                           , ByVal Magazzino As String) As ArrayList

        ' This overload opens its own connection from the login data and uses no transaction.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            '
            Dim Elenco = RecuperaChiaviAllestimentiNonEvasiCompletamenteNiU(DBdata, Intestatario, Causale, Magazzino)
            DBdata.Close()
            Return Elenco
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
            '
            ' Chiude la connessione
        Finally
            ' Closes the connection when the Try left before its own Close, for example after an
            ' exception following Open.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Only picking lists with the exact reason and customer, billing progress N or P, and INUSE=0
    ''' are returned. Rows locked by another user are left out.
    ''' </summary>
    Public Function RecuperaChiaviAllestimentiNonEvasiCompletamenteNiU(ByRef DBdata As OdbcConnection _
                                                           , ByVal Intestatario As String _
                                                           , ByVal Causale As String _
                                                           , ByVal Magazzino As String) As ArrayList

        Try
            '
            ' dichiaro l'oggetto che conterra'...
            Dim Elenco As New ArrayList
            '
            ' inizializzo dichiaro il DataAdapter
            Dim Sql As String = "SELECT CHIAVE FROM dt_allven_head WHERE CAUSALE='" & Utility.ValidateString(Causale, TelnoVan.TelnoVan.MatchType.MatchExactly) & "'"
            Sql &= " AND INTESTATARIO='" & Utility.ValidateString(Intestatario, TelnoVan.TelnoVan.MatchType.MatchExactly) & "'"
            Sql &= " AND (AVANZAMENTOBOLLETTAZIONE='N' OR AVANZAMENTOBOLLETTAZIONE='P')"
            '
            ' se specificato filtra sui magazzini dello stesso gruppo
            If If(Magazzino, "").Trim <> "" Then
                Dim FunzioniMagazzino As New FunzioniMagazzino(Me.Login)
                Dim MagazziniDelloStessoGruppo = _
                    FunzioniMagazzino.RecuperaCodiciMagazziniDelloStessoGruppo(DBdata, Nothing, Magazzino)
                Sql &= " AND MAGAZZINO IN('" & MagazziniDelloStessoGruppo.Replace(",", "','") & "')"
            End If
            '
            ' escludo gli allestimenti che sono momentaneamente bloccati da un altro utente
            Sql &= " AND INUSE=0"
            Dim Da = New OdbcDataAdapter(Sql, DBdata)
            Dim Dt As New DataTable
            '
            ' recupera gli allestimenti
            Da.Fill(Dt)
            '
            For Each row As DataRow In Dt.Rows
                ' CHIAVE is added as read from the row, without conversion.
                Elenco.Add(row.Item("CHIAVE"))
            Next
            '
            ' restituisco l'elenco delle chiavi degli allestimenti
            Return Elenco
        Catch ex As Exception
            '
            ' errore generico
            Utility.LogRecord(ex, Me.Login.Utente)
            ' Returns Nothing after logging. An empty list means no matching keys.
            Return Nothing
        End Try
    End Function

    '------------------------------------------------------------
    ' Recupera l'elenco degli intestatari che hanno allestimenti
    ' registrati non evasi completamente che possono essere evasi per dare origine
    ' a DDT Vendita.
    ' gli allestimenti non evasi completamente sono tali se:
    ' 1) non hanno una riga (righe se multiplo valuta) con avanzamento bollettazione non
    '    uguale a C e quantità da bollettare MAGGIORE di zero
    '    Si ricordi che la quantita' da bollettare e' il residuo dell'evaso. Per noi i casi
    '    sono 2, quando gli allestimenti hanno ancora evaso=0 e residuo=totale,
    '    e quando gli ordini hanno parzialmente ordinato gli allestimenti,
    '    con evaso>0 e residuo<totale.
    ' 2) non hanno di certo aderito ad un'altro DDT dall'allestimento alla
    '    validazione/archiviazione (dovrebbero avere avanzamento bollettazione N o P)
    '    il punto 2 e' un rimedio al punto 1, nel caso in cui i dati sono inconsistenti.
    '------------------------------------------------------------
    Public Function RecuperaIntestatarioCausaleAllestimentiNonEvasiCompletamente() As ArrayList
        ' This overload opens its own connection and uses no transaction.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            '
            Dim Elenco = RecuperaIntestatarioCausaleAllestimentiNonEvasiCompletamente(DBdata)
            DBdata.Close()
            Return Elenco
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
            '
            ' Chiude la connessione
        Finally
            ' Closes the connection when an exception skipped the Close in the Try.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Unlike the key lookup, this query does not exclude picking lists with INUSE set, and it
    ''' applies no customer or warehouse filter.
    ''' </summary>
    Public Function RecuperaIntestatarioCausaleAllestimentiNonEvasiCompletamente(ByRef DBdata As OdbcConnection) _
        As ArrayList
        Try
            '
            Dim Elenco As New ArrayList
            '
            ' istanzio l'oggetto per la gestione
            Dim CausaliDDTVenditaPM As New FunzioniDDTVendita(Me.Login)
            '
            ' recupera l'elenco delle causali di vendita previste per la bollettazione manuale
            Dim CausaliVenditaBollettabili As String = _
                CausaliDDTVenditaPM.RecuperaCausaliVenditaBollettabili(DBdata)
            '
            Dim Sql As String =
                "SELECT DISTINCT INTESTATARIO,CAUSALE,MAGAZZINO,VALUTA FROM dt_allven_head " _
                & " WHERE (AVANZAMENTOBOLLETTAZIONE='N' OR AVANZAMENTOBOLLETTAZIONE='P')"
            '
            ' filtro le causali bollettabili
            Sql &= " AND CAUSALE IN('" & CausaliVenditaBollettabili.Replace(",", "','") & "')"
            Dim Da = New OdbcDataAdapter(Sql, DBdata)
            Dim Dt As New DataTable
            '
            Da.Fill(Dt)
            '
            ' recupera intestatario, causale, magazzino e valuta degli allestimenti
            For Each row As DataRow In Dt.Rows
                ' The key order here is INTESTATARIO-CAUSALE-MAGAZZINO-VALUTA, not the
                ' ELEMENTO-MAGAZZINO-VALUTA-CAUSALE order of the list of customers with picking
                ' lists, so code that splits these strings must use the order of the list it
                ' received.
                Elenco.Add(row("INTESTATARIO") & "-" & row("CAUSALE") & "-" & row("MAGAZZINO") & "-" & row("VALUTA"))
            Next
            '
            ' restituisce l'elenco
            Return Elenco
        Catch ex As Exception
            '
            ' errore generico
            Utility.LogRecord(ex, Me.Login.Utente)
            ' Returns Nothing after logging. An empty list means no matching picking lists.
            Return Nothing
        End Try
    End Function

#End Region

#Region "Funzione che crea un allestimento a partire da un ordine di vendita"

    '------------------------------------------------------------
    ' La funzione replica tutte le informazioni di testata e righe incontrate durante
    ' il processo di allestimento, eventualmente aggiornando l'avanzamento
    ' dell'ordine di vendita, sia di testata che di riga (righe!!!).
    '------------------------------------------------------------
    Public Function CreaAllestimentoDaOrdineVendita(ByVal ChiaveOrdineVendita As Integer _
                                            , ByVal AggiornaAvanzamentoTestataOrdineVendita As Boolean _
                                            , ByVal ChiaviRigheOrdineVendita As String _
                                            , ByVal TipoSped As String _
                                            , ByVal AllAutoDaOrdinePerDDT As Boolean) As Integer
        '
        ' connessione
        Dim DBdata As New OdbcConnection
        '
        ' transazione
        Dim DBdataTran As OdbcTransaction = Nothing
        ' The picking list is committed only when the returned key is positive. A key of zero or
        ' less is turned into an exception so that the Catch rolls back everything written in the
        ' transaction.
        Try
            '
            ' apertura connessione
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            '
            ' apertura transazione
            DBdataTran = DBdata.BeginTransaction
            '
            ' creazione allestimento
            Dim ChiaveAllestimento = CreaAllestimentoDaOrdineVendita(DBdata, DBdataTran, ChiaveOrdineVendita _
                                                             , AggiornaAvanzamentoTestataOrdineVendita _
                                                             , ChiaviRigheOrdineVendita, TipoSped _
                                                             , AllAutoDaOrdinePerDDT)
            '
            ' controllo risultato creazione allestimento
            If ChiaveAllestimento <= 0 Then Throw New Exception("er_CreaAllestimenetoDaOrdineVendita")
            '
            ' commit
            DBdataTran.Commit()
            '
            ' chiusura connessione
            DBdata.Close()
            '
            ' restituzione risultato
            Return ChiaveAllestimento
        Catch ex As Exception
            ' errore generico
            Utility.LogRecord(ex, Me.Login.Utente)
            ' DBdataTran is still Nothing when Open or BeginTransaction failed. In that case there
            ' is nothing to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            ' Returns -1 on any failure, so callers must treat a key of zero or less as "not
            ' created".
            Return -1
            '
            ' chiusura connessione
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' This overload neither commits nor rolls back. The caller owns the connection and the
    ''' transaction. On failure it returns -1 and leaves any writes already made in the transaction
    ''' for the caller to roll back.
    ''' </summary>
    Public Function CreaAllestimentoDaOrdineVendita(ByRef DBdata As OdbcConnection _
                                            , ByRef DBdataTran As OdbcTransaction _
                                            , ByVal ChiaveOrdineVendita As Integer _
                                            , ByVal AggiornaAvanzamentoTestataOrdineVendita As Boolean _
                                            , ByVal ChiaviRigheOrdineVendita As String _
                                            , ByVal TipoSped As String _
                                            , Optional ByVal AllAutoDaOrdinePerDDT As Boolean = False) As Integer
        Try
            '
            ' istanzio l'oggetto funzioni per la gestione delle attività sugli ordini
            Dim ObjFunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)
            '
            ' recupera testata ordine
            Dim DatiTestataOrdine = ObjFunzioniOrdiniVendita.RecuperaTestataOrdineVendita _
                (DBdata, DBdataTran, ChiaveOrdineVendita)
            ' A header key of zero or less means the order header was not found. Throwing stops
            ' creation before any line is processed.
            If DatiTestataOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineVendita")
            '
            ' creazione allestimento
            Dim ChiaveAllestimento = CreaAllestimentoDaOrdineVendita(DBdata, DBdataTran, DatiTestataOrdine _
                                                                     , AggiornaAvanzamentoTestataOrdineVendita _
                                                                     , ChiaviRigheOrdineVendita, TipoSped _
                                                                     , AllAutoDaOrdinePerDDT)
            '
            ' controllo risultato creazione allestimento
            If ChiaveAllestimento <= 0 Then _
                Throw New _
                    Exception("er_CreaAllestimentoDaOrdineVendita_" & DatiTestataOrdine.Chiave)
            '
            ' restituzione risultato
            Return ChiaveAllestimento
        Catch ex As Exception
            ' errore generico
            Utility.LogRecord(ex, Me.Login.Utente)
            ' The outer overload, on seeing -1, throws and logs again before rolling back, so one
            ' failure gives two log records.
            Return -1
        End Try
    End Function

#End Region

End Class
