' Manages ticket creation from templates. It also releases the template ticket counter rows that
' were locked while ticket numbers were generated. Both pairs of overloads share one pattern: one
' overload opens a connection and transaction, and the other works inside a connection and
' transaction supplied by the caller. Template creation first gathers additional parameters and
' maps custom selection lists to dt_ticket_pa fields. It then delegates the tree of tickets to a
' further overload and afterwards links the created tickets by copying the dependencies stored
' between their templates.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniTicket

    'Parametri privati

    'Parametri pubblici

#Region " SBLOCCO CONTATORI "
    ''' <summary>
    ''' Runs the unlock in its own transaction and commits only if the overload succeeds. On any
    ''' failure it rolls back, logs the error and returns False.
    ''' </summary>
    Public Function SbloccaContatoreModello(SbloccaInteroLogin As Boolean, Optional SessionID As String = "SessionID") As Boolean
        Dim MyData As New OdbcConnection(Login.DBAziendaString)
        Dim MyTran As OdbcTransaction = Nothing
        Try
            MyData.Open()
            MyTran = MyData.BeginTransaction

            ' The overload reports failure by returning False rather than by throwing, so this
            ' turns False into an exception that reaches the rollback.
            If Not SbloccaContatoreModello(MyData, MyTran, SbloccaInteroLogin, SessionID) Then Throw New Exception("er_SbloccaContatore")

            MyTran.Commit()
            MyData.Close()

            Return True
        Catch ex As Exception
            ' MyTran stays Nothing if Open or BeginTransaction failed, so there is nothing to roll
            ' back in that case.
            If MyTran IsNot Nothing Then MyTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If MyData.State <> ConnectionState.Closed Then MyData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Builds conditions that select the TICKET_MOD counter row held by GETNEXTNUMBER and passes
    ''' them to Utility.DBRecordLock. The caller owns the transaction, so nothing is committed here.
    ''' </summary>
    Public Function SbloccaContatoreModello(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, SbloccaInteroLogin As Boolean, Optional SessionID As String = "SessionID") As Boolean
        Try
            Dim LR As New System.Collections.Specialized.StringCollection
            If SbloccaInteroLogin Then
                ' With SbloccaInteroLogin, the trailing % matches every USERINUSE value that
                ' starts with the login ID, which covers all of that login's sessions instead of
                ' only one.
                LR.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                ' The literal default "SessionID" works as a marker meaning the current login's
                ' own session.
                If SessionID = "SessionID" Then
                    LR.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    LR.Add("USERINUSE='" & SessionID & "'")
                End If
            End If
            LR.Add("PRGINUSE='GETNEXTNUMBER'")
            LR.Add("CODICE='TICKET_MOD'")
            If Not Utility.DBRecordLock(DBdata, DBdataTran, "pw_contatori", LR, False, "SessionID", "GETNEXTNUMBER", True) Then Throw New Exception("er_BloccaRecord")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
#End Region


    ''' <summary>
    ''' Returns the key of the root ticket that was created, or -1 after logging on any error.
    ''' Nothing is rolled back here, so the caller must discard the shared transaction when it gets
    ''' -1.
    ''' </summary>
    Public Function CreaTicketDaModello(ByRef DBDataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, DatiAlbero As List(Of AlberoModelliTicketCreazione), DataInizio As Integer, DataFine As Integer, Priorita As Priorita, ForzaPriorita As Boolean, UtentiCoinvolti As IEnumerable(Of String), Entita As String, CodProdotto As String, CodReparto As String, CodImpianto As String, CodLotto As Integer, ForzaRiferimentiSuFigli As Boolean, HashPA As Dictionary(Of String, Object), Optional KTicketOri As Integer = 0, Optional DataInizioPrevistaPadre As DateTime = Nothing, Optional DataFinePrevistaPadre As DateTime = Nothing, Optional DescPrj As String = Nothing) As Integer

        Try
            Dim FunzParAgg = New FunzioniParametriAggiuntivi(Login, NomeTabPAGenerici)
            Dim ListaPAAggiuntivi As New List(Of ParametroAggiuntivoTicketSave)
            Dim ChiaviModAdded As New HashSet(Of Integer)
            For Each DatoAlbero In DatiAlbero
                ' HashSet.Add returns False for a key it already holds. This way each template's
                ' parameters are loaded only once, even when the template appears in several nodes
                ' or trees.
                If ChiaviModAdded.Add(DatoAlbero.ChiaveModello) = False Then Continue For
                'Salva i parametri aggiuntivi
                Dim ListaPaMod = RecuperaListaParametriAggModello(DBData, DBDataTran, DatoAlbero.ChiaveModello, False)
                If ListaPaMod Is Nothing Then Throw New Exception("er_RecuperaListaParametriAggModello" & DatoAlbero.ChiaveModello)
                ListaPAAggiuntivi.AddRange(ListaPaMod)
            Next
            ChiaviModAdded = Nothing

            'Gestione Liste di selezione create al volo globalmente (non "dolorose")
            Dim NomiListeCustom As New Dictionary(Of String, String)
            For Each ParAgg In ListaPAAggiuntivi
                If ParAgg.TipoSpecial <> TipoPASpecial.ListaCustom Then Continue For
                ' The first parameter that uses a given list decides the field name, and later
                ' parameters with the same list reuse that name.
                If NomiListeCustom.ContainsKey(ParAgg.ValoreCustom) Then Continue For
                'sempre più convinto che dovrei fare dei parametri specifici, estendendo la memorizzazione delle dizionarie specifiche ovunque a dt
                Dim SQL As String = "SELECT CAMPO FROM dt_ticket_pa WHERE TIPO = 'c' AND LISTAVALORI = '" & Utility.ValidateString(ParAgg.ValoreCustom, CType(4, TelnoVan.TelnoVan.MatchType)) & "'"
                ' ExecuteScalar gives Nothing or DBNull when no row matches. Appending "" turns
                ' both into an empty string, which sends the code into the insert branch.
                Dim CODPA As String = New OdbcCommand(SQL, DBData, DBDataTran).ExecuteScalar() & ""
                If String.IsNullOrWhiteSpace(CODPA) Then
                    ' The new field name is the parameter name followed by a 14-digit timestamp,
                    ' from year down to second, and the number of lists already mapped in this call.
                    Dim MIAOP As String = ParAgg.Nome & Date.Now.ToString("yyyyMMddHHmmss") & NomiListeCustom.Count.ToString()
                    SQL = "INSERT INTO dt_ticket_pa (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,NOMETABELLA,CAMPO,TIPO,VALOREAGG,LUNGHEZZA,OBBLIGATORIO,VALOREDEFAULT,LISTAVALORI,DBRIF,TABRIF,CODRIF,DESCRIF,CONDIZIONI,ORDINE,USASTAT,OPZIONI,PERCDIMENSIONICELLAVIDEO,USAFILTRO,SEPARATORESEELENCO,SOLALETTURA,LINK) VALUES"
                    SQL &= " (0,'','',CURRENT_TIMESTAMP,'','','','','',?,'c','-1','',1,'',?,'','','','','',0,0,'',0,0,'',0,'');"
                    Dim CmdIns As New OdbcCommand(SQL, DBData, DBDataTran)
                    CmdIns.Parameters.AddWithValue("CAMPO", MIAOP)
                    CmdIns.Parameters.AddWithValue("LISTAVALORI", ParAgg.ValoreCustom)
                    If CmdIns.ExecuteNonQuery() <> 1 Then Throw New Exception("er_INSERT dt_ticket_pa " & MIAOP)
                    ' Recording the new name here lets later parameters with the same list name
                    ' skip both the lookup and the insert.
                    NomiListeCustom.Add(ParAgg.ValoreCustom, MIAOP)
                Else
                    NomiListeCustom.Add(ParAgg.ValoreCustom, CODPA)
                End If
                ParAgg.Conf.Tipo = "c"
                ParAgg.Conf.ListaValori = ParAgg.ValoreCustom
            Next

            ' Each parameter whose ValoreCustom is a mapped list name is replaced by a clone
            ' carrying the field name. The check is on ValoreCustom alone, not on TipoSpecial.
            ListaPAAggiuntivi = ListaPAAggiuntivi.Select(Function(PA)
                                                             If NomiListeCustom.ContainsKey(PA.ValoreCustom) Then
                                                                 Return PA.Clona(NomiListeCustom.Item(PA.ValoreCustom))
                                                             Else
                                                                 Return PA
                                                             End If
                                                         End Function).ToList()

            'Crea il dizionario dei codici che varranno usati in fase di gestione delle dipendenze
            Dim MIADIZ As New Dictionary(Of String, Integer)
            ' A KTicketOri of 0 means the parent is taken from the first node's template, so
            ' DatiAlbero must not be empty.
            If KTicketOri = 0 Then
                Dim DatoAlbero = DatiAlbero(0)
                KTicketOri = DatoAlbero.ObjModello.ChiaveTicketPerSottoTask
            End If
            If KTicketOri > 0 Then
                Dim miobjtickorig = RecuperaTicket(DBData, DBDataTran, KTicketOri)
                If Not miobjtickorig.Chiave > 0 Then Throw New Exception("er_RecuperaTicket_" & KTicketOri)
                ' The parent's comma-separated users are merged with the ones passed in. Union
                ' drops duplicates, and Where removes blanks left by empty entries or stray
                ' commas.
                UtentiCoinvolti = miobjtickorig.UtentiCoinvolti.Split(","c).Union(If(UtentiCoinvolti, New String() {})).Where(Function(U) Not String.IsNullOrWhiteSpace(U))
            End If
            'Crea il ticket descrittore dell'indice
            Dim ChiaveTicket As Integer = CreaTicketDaModello(DBDataRead, DBData, DBDataTran, DatiAlbero(0), DataInizio, DataFine, Priorita, ForzaPriorita, UtentiCoinvolti, Entita, CodProdotto, CodReparto, CodImpianto, CodLotto, ForzaRiferimentiSuFigli, DatiAlbero, HashPA, New Dictionary(Of String, Object), New Dictionary(Of String, String), ListaPAAggiuntivi, MIADIZ, KTicketOri, DataInizioPrevistaPadre, DataFinePrevistaPadre, DescPrj)
            ' MIADIZ is passed empty into the call above and is read below by node IDUnico to find
            ' each created ticket's key.
            If Not ChiaveTicket > 0 Then Throw New Exception("er_CreaTicketDaModello_" & DatiAlbero(0).ChiaveModello)

            'Gestisce le dipendenze tra i ticket creati da ciascun albero di modelli
            Dim lista = From A In DatiAlbero Select A.IDAlbero Distinct
            ' Dependencies are handled one tree at a time, so a dependency is copied only when
            ' both of its templates belong to the same tree.
            For Each IDAlbero In lista
                Dim FigliAlbero = From A In DatiAlbero Where A.IDAlbero = IDAlbero
                ' First throws when a tree has no node with TicketOrigine 0, and that aborts the
                ' whole creation through the Catch.
                Dim RootAlbero As AlberoModelliTicketCreazione = (From A In FigliAlbero Where A.ObjModello.TicketOrigine = 0).First

                Dim SQL As String = "SELECT * FROM dt_ticket_save_dipe WHERE " & Utility.SQL_DittaStato(UsaDittaNuovo, True, "DITTA", "")
                ' The same set of template keys fills both IN lists, so only dependencies whose
                ' two ends both lie inside this tree are read.
                SQL &= " AND ( TICKET IN (" & String.Join(",", From A In FigliAlbero Select A.ChiaveModello) & ") "
                SQL &= " AND TICKETDIPENDENTE IN (" & String.Join(",", From A In FigliAlbero Select A.ChiaveModello) & "))"
                Dim MieDip = From R In Utility.GetIEnumerable(DBData, DBDataTran, SQL) Select RiempiStrutturaDipendenza(R)
                For Each X In MieDip
                    ' Each template key is turned back into a node's IDUnico and then, through
                    ' MIADIZ, into the key of the new ticket. If a template occurs twice in one
                    ' tree, First takes the earlier node.
                    Dim MioModTicket = (From A In FigliAlbero Where A.ChiaveModello = X.ChiaveTicket).First.IDUnico
                    Dim MioModTicketDip = (From A In FigliAlbero Where A.ChiaveModello = X.ChiaveTicketDipendente).First.IDUnico
                    Dim errInsDip = InserisciDipendenza(DBData, DBDataTran, MIADIZ(MioModTicket), MIADIZ(MioModTicketDip), X.Tipo, X.NonBloccante, X.GeneraNotifica)
                    ' InserisciDipendenza returns an error text, and an empty string means
                    ' success. Any other value stops the loop so the caller can discard the whole
                    ' creation.
                    If errInsDip <> "" Then Throw New Exception(errInsDip)
                Next
            Next

            Return ChiaveTicket
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function


End Class
