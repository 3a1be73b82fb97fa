' Deletes and copies "premio" records over ODBC, and reads their attachment rows. Deletion works
' inside the caller's transaction. It also opens its own transaction on the archive database, and
' it removes child rows in a fixed order before the dt_premi row itself. Copying inserts a new
' premio and then replicates its alerts and notifications, comments, attachments, competenza,
' details and filters. Alert dates are shifted by the gap between the old and new start dates. The
' attachment lookups have overloads that either open their own connection or reuse a caller's
' connection and optional transaction. Failures are logged and reported as False, -1, Nothing or
' an empty object instead of being thrown.
Imports System.Collections.Specialized
Imports System.Data.Odbc
Imports TelnoVan.Extensions

Partial Public Class FunzioniPremi

#Region "Gestione Premi"

    ''' <summary>
    ''' Effettua la cancellazione fisica del premio. Vengono anche eliminati eventuali allegati presenti.
    ''' </summary>
    Public Function EliminaPremio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef Chiave As Integer) As Boolean
        ' The archive connection and its transaction are owned by this method. They are separate
        ' from DBdata, and Finally closes the connection on every path.
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            ' Documentale is used only to check whether an attachment's document still exists in
            ' the document store.
            Dim Documentale As New FunzioniDocumentale(Me.Login)
            Dim Condizioni As StringCollection = Nothing

            DBArchivio.ConnectionString = Me.Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            '# I testi di riga dovranno anch'essi essere cancellati
            Dim Testi As ArrayList = Me.RecuperaTestiPremio(DBdata, DBdataTran, Chiave)
            ' Text deletion receives both connections and both transactions, because removing a
            ' text also touches the archive database.
            For Each Testo As TestoPremio In Testi
                If Not Me.EliminaTestoPremio(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Testo.Chiave, Testo.TipoTesto, Testo.Lingua) Then
                    Throw New Exception("er_EliminaTestoPremio")
                End If
            Next

            '# Eliminazione degli alert associati al premio
            Dim Alert As ArrayList = Me.RecuperaListaAlertPremio(DBdata, DBdataTran, Chiave)
            For Each A As AlertPremio In Alert
                ' A False from any child deletion is turned into an exception, so the Catch block
                ' handles every failure in one place.
                If Not Me.EliminaAlertPremio(DBdata, DBdataTran, A.Chiave) Then
                    Throw New Exception("er_EliminaAlertAssociato")
                End If
            Next

            '# Eliminazione eventuali allegati
            Dim Allegati As ArrayList = Me.RecuperaAllegatiPremio(DBdata, DBdataTran, Chiave)
            ' Nothing from RecuperaAllegatiPremio means its query failed, which is different from
            ' an empty list. The delete aborts rather than leaving attachments behind.
            If Allegati Is Nothing Then
                Throw New Exception("er_RecuperaAllegatiPremio_" & Chiave)
            End If
            For Each D As AllegatoPremio In Allegati
                ' A Codice above zero means the document exists, so EliminaAllegatoPremio removes
                ' it fully, including its archive side. Otherwise only the dt_premi_all row is
                ' deleted.
                If Documentale.ProprietaDocumento(DBdata, DBdataTran, D.CodiceDocumento).Codice > 0 Then
                    If Not Me.EliminaAllegatoPremio(DBdata, DBdataTran, DBArchivio, DBArchivioTran, D.Chiave) Then
                        Throw New Exception("er_EliminaAllegatoAssociato")
                    End If
                Else
                    Condizioni = New StringCollection From {"CHIAVE=" & D.Chiave}
                    ' Exactly one row must be affected, so a missing row or a condition matching
                    ' several rows aborts the whole delete.
                    If Me.Utility.DeleteRecord(DBdata, DBdataTran, "dt_premi_all", Condizioni, True) <> 1 Then
                        Throw New Exception("er_delete_dt_premi_all_" & D.Chiave)
                    End If
                End If
            Next

            '# Eliminazione dei commenti
            Dim lstCommentiPremio As ArrayList = RecuperaCommentiPremio(DBdata, DBdataTran, Chiave, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            ' The ArrayList yields Object, so oComm.Chiave is resolved late-bound at run time.
            ' Only the key is used, so the TextBox retrieval mode does not affect the deletion.
            For Each oComm In lstCommentiPremio
                If Not EliminaCommentoPremio(DBdata, DBdataTran, oComm.Chiave) Then
                    Throw New Exception("er_EliminaCommentoAssociato_K_" & oComm.chiave)
                End If
            Next

            '# Eliminazione dei risultati
            If Not Me.EliminaRisultatiPremio(DBdata, DBdataTran, Chiave) Then
                Throw New Exception("er_EliminaRisultatiPremio_" & Chiave)
            End If

            '# Eliminazione della competenza
            Dim kCompetenza As CompetenzaPremio = Me.RecuperaCompetenza(DBdata, DBdataTran, Chiave)
            ' A competenza key of zero or less means the premio has none. AndAlso then skips the
            ' delete, and the missing record is not treated as an error.
            If kCompetenza.Chiave > 0 _
               AndAlso Not Me.EliminaCompetenzaPremio(DBdata, DBdataTran, kCompetenza.Chiave) Then
                Throw New Exception("er_EliminaCompetenzaPremio_" & kCompetenza.Chiave)
            End If

            '# Eliminazione dettagli
            Dim Dettagli As ArrayList = Me.RecuperaDettagliPremio(DBdata, DBdataTran, Chiave, Nothing)
            For Each D As DettaglioPremio In Dettagli
                If Not Me.EliminaDettaglio(DBdata, DBdataTran, D.Chiave) Then
                    Throw New Exception("er_EliminaDettaglio_" & D.Chiave)
                End If
            Next

            '# Eliminazione filtri
            If Not Me.EliminaFiltriPremio(DBdata, DBdataTran, Chiave, "") Then
                Throw New Exception("er_EliminaFiltriPremio_" & Chiave)
            End If

            ' A Nothing list signals that the lookup failed, while an empty list simply means
            ' there are no budget links to remove.
            Dim lista As List(Of CollegamentoBudget) = RecuperaListaCollegamentiDaPremio(DBdata, DBdataTran, Chiave)
            If lista Is Nothing Then
                Throw New Exception("er_RecuperaListaCollegamentiDaPremio_" & Chiave)
            End If
            For Each Collega In lista
                If Not EliminaCollegamentoPremioBudget(DBdata, DBdataTran, Collega, True) Then
                    Throw New Exception("er_EliminaCollegamentoPremioBudget_" & Collega.ChiavePremio & " " & Collega.ChiaveBudget)
                End If
            Next


            '# Eliminazione premio
            Condizioni = New StringCollection From {"CHIAVE=" & Chiave}
            ' The premio row is removed last, after all dependent rows, and exactly one row must
            ' be deleted.
            If Me.Utility.DeleteRecord(DBdata, DBdataTran, "dt_premi", Condizioni, True) <> 1 Then
                Throw New Exception("ErrDelete")
            End If

            ' The archive transaction is committed here, on its own. DBdataTran is never committed
            ' or rolled back by this method; the caller decides its outcome.
            DBArchivioTran.Commit()
            DBArchivio.Close()
            '# Ritorno del risultato
            Return True

        Catch ex As Exception
            ' DBArchivioTran is still Nothing if the failure happened before BeginTransaction, for
            ' example when Open failed.
            If DBArchivioTran IsNot Nothing Then
                DBArchivioTran.Rollback()
            End If
            ' The caller only receives False, so it must roll back DBdataTran itself to undo the
            ' partial deletions on the main database.
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBArchivio.State <> ConnectionState.Closed Then
                DBArchivio.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Effettua una copia del premio passato per chiave. 
    ''' Restituisce la chiave del premio copiato, -1 in caso di errore.
    ''' </summary>
    Public Function CopiaPremio(ByVal ChiavePremioOri As Integer, ByVal Numero As String, ByVal Oggetto As String, ByVal Descrizione As String, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal TipoEntitaRif As String, ByVal EntitaRif As String, ByVal Tipologia As String) As Integer
        ' The connection built from DBString is passed as DBSys to the inner overload, where it
        ' only resolves notification users. The company connection and its transaction receive
        ' every write.
        Dim DBData As New OdbcConnection(Me.Login.DBString)
        Dim DBAzienda As New OdbcConnection(Me.Login.DBAziendaString)
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            DBData.Open()
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction

            ' The inner overload never commits, so the new premio and all its copied children
            ' become permanent only through the commit below, and only when the key is positive.
            Dim KCopia As Integer = Me.CopiaPremio(DBData, DBAzienda, DBAziendaTran, ChiavePremioOri, Numero, Oggetto, Descrizione, ValiditaDa, ValiditaA, TipoEntitaRif, EntitaRif, Tipologia)
            If KCopia <= 0 Then
                Throw New Exception("er_CopiaPremio")
            End If
            DBAziendaTran.Commit()
            DBData.Close()
            DBAzienda.Close()

            Return KCopia

        Catch ex As Exception
            ' Rolling back DBAziendaTran discards the partially inserted premio and any children
            ' already copied.
            If DBAziendaTran IsNot Nothing Then
                DBAziendaTran.Rollback()
            End If
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Effettua una copia del Premio passato per chiave. Restituisce la chiave del premio copiato, altrimenti -1 in caso di errore.
    ''' </summary>
    Public Function CopiaPremio(ByRef DBSys As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiavePremioOri As Integer, ByVal Numero As String, ByVal Oggetto As String, ByVal Descrizione As String, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal TipoEntitaRif As String, ByVal EntitaRif As String, ByVal Tipologia As String) As Integer

        ' Nothing is committed or rolled back here. A -1 result can leave partial inserts in
        ' DBDataTran, and the caller must roll them back.
        Try
            Dim Web As New FunzioniPegasoWeb(Me.Login)

            ' A key of zero or less means the original was not found, and the copy stops before
            ' inserting anything.
            Dim myPremio As Premio = Me.RecuperaPremio(DBData, DBDataTran, ChiavePremioOri)
            If myPremio.Chiave <= 0 Then Throw New Exception("er_RecuperaPremio_" & ChiavePremioOri)
            ' A Nothing argument keeps the original's value, while an empty string is used as
            ' given. Numero and both validity dates always come from the arguments.
            If Oggetto Is Nothing Then Oggetto = myPremio.Oggetto
            If Descrizione Is Nothing Then Descrizione = myPremio.Descrizione
            If TipoEntitaRif Is Nothing Then TipoEntitaRif = myPremio.TipoEntitaRif
            If EntitaRif Is Nothing Then EntitaRif = myPremio.EntitaRif
            If Tipologia Is Nothing Then Tipologia = myPremio.Tipologia
            ' CLng throws on a non-numeric Numero. The exception is caught below, and the call
            ' returns -1.
            Dim kNuovoPremio As Integer = Me.InserisciPremio(DBData, DBDataTran, CLng(Numero), Descrizione, Oggetto, ValiditaDa, ValiditaA, TipoEntitaRif, EntitaRif, Tipologia, 0D)
            If kNuovoPremio <= 0 Then
                Throw New Exception("er_InserisciPremio")
            End If
            'Calcolo il delta giorni tra la data di inizio validità del premio e la nuova 
            'data passata che corrisponde alla data d'inizio validità del premio "nuovo"
            Dim DataPremioDa = Date.ParseExact(myPremio.ValiditaDa, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
            ' DeltaGG is the new start minus the original start, in days. For example, a new start
            ' 10 days later gives 10, and a new start 5 days earlier gives -5. ValiditaDa must
            ' parse here, before the IsDate check below.
            Dim DeltaGG As Integer = Date.ParseExact(ValiditaDa, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).Subtract(DataPremioDa).Days
            Dim NotaPremio As String = ""
            ' The validity note is appended to each notification's text, and only when both dates
            ' are valid. It starts with an HTML line break and shows the dates as dd/MM/yyyy.
            If Utility.IsDate(ValiditaDa) AndAlso Utility.IsDate(ValiditaA) Then
                NotaPremio &= "<br>"
                NotaPremio &= " Validità da " & Date.ParseExact(ValiditaDa, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                NotaPremio &= " a " & Date.ParseExact(ValiditaA, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            End If
            '***********************************************************
            '* Copia degli alert associati al premio
            '***********************************************************
            Dim lstAlert As ArrayList = Me.RecuperaListaAlertPremio(DBData, DBDataTran, myPremio.Chiave)
            Dim DataRif As Date
            Dim ChiaveNuovoAlert As Integer
            For Each myAlert As AlertPremio In lstAlert
                ' Each alert keeps its distance from the start date. With DeltaGG 10, an alert 3
                ' days after the original start lands 3 days after the new start.
                DataRif = myAlert.Avviso1.AddDays(DeltaGG)
                ' The new alert takes the copy's Oggetto and Descrizione rather than any text of
                ' the original alert. Its category, recipients and notification flags are carried
                ' over.
                ChiaveNuovoAlert = Me.InserisciAlertPremio(DBData, DBDataTran, kNuovoPremio, Oggetto, Descrizione, DataRif,
                                                           myAlert.Categoria, myAlert.UtentiCoinvolti, myAlert.SendMail, myAlert.NotificaDest,
                                                           myAlert.NotificaAgente, myAlert.NotificaCapozona, myAlert.NotificaAssociazione, myAlert.NotificaConsorzio)
                If ChiaveNuovoAlert <= 0 Then
                    Throw New Exception("er_inserisciAlertCopia")
                End If
                '*************************************************************
                '* Inserimento notifica 
                '*************************************************************
                Dim alUtenti As ArrayList = Web.RecuperaUtentiCoinvolti(DBSys, (myAlert.UtentiCoinvolti & "").Trim)
                If alUtenti IsNot Nothing AndAlso alUtenti IsNot DBNull.Value AndAlso alUtenti.Count > 0 Then
                    For Each utente As String In alUtenti
                        ' One notification is created per resolved user. Its query string points
                        ' at the new premio and the new alert keys.
                        Dim nk As Integer = Web.InserisciNotifica(DBData, DBDataTran, Oggetto, Descrizione & NotaPremio, utente, DataRif, ChiaveNuovoAlert, "GestionePremi", "app=GestionePremi&page=2&kpremio=" & kNuovoPremio & "&kalert=" & ChiaveNuovoAlert, myAlert.SendMail, FunzioniPegasoWeb.TipoNotifica.Generica, False, False)
                        If nk <= 0 Then
                            Throw New Exception("Er_inserisciNotificaAlertPremio")
                        End If
                    Next
                End If
            Next

            '***********************************************************
            '* Copia dei commenti
            '***********************************************************
            Dim lstC As ArrayList = Me.RecuperaCommentiPremio(DBData, DBDataTran, myPremio.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            For Each Comm As FunzioniCommenti.Nota In lstC
                If Not Me.InserisciCommentoPremio(DBData, DBDataTran, kNuovoPremio, Comm.pa) Then
                    Throw New Exception("er_InserisciCopiaCommento_" & Comm.Chiave)
                End If
            Next

            '***********************************************************
            '* Copia degli allegati
            '***********************************************************
            Dim Allegati As ArrayList = Me.RecuperaAllegatiPremio(DBData, DBDataTran, myPremio.Chiave)
            ' If the attachment lookup failed and returned Nothing, this loop throws, and the copy
            ' ends with -1.
            For Each oAll As AllegatoPremio In Allegati
                If Me.CopiaAllegatoPremio(DBData, DBDataTran, oAll.Chiave, kNuovoPremio) <= 0 Then
                    Throw New Exception("Er_CopiaAllegatoPremio_" & oAll.Chiave)
                End If
            Next

            '*****************************************************************
            '* Copia della competenza del premio
            '*****************************************************************
            Dim kCompetenzaOrig As CompetenzaPremio = Me.RecuperaCompetenza(DBData, DBDataTran, myPremio.Chiave)
            ' The original competenza is copied when it exists, but with the EntitaRif argument in
            ' place of its own. Otherwise, the default for Tipologia is used when its Codice is
            ' not empty. If neither applies, the copy gets no competenza.
            If kCompetenzaOrig.Chiave > 0 Then
                If Not Me.InserisciCompetenzePremio(DBData, DBDataTran, kNuovoPremio, kCompetenzaOrig.CausaleVendita, kCompetenzaOrig.CodiceSpesa, kCompetenzaOrig.ModalitaPagamento, kCompetenzaOrig.ConsProvvigioni,
                                                    kCompetenzaOrig.SuddivisoPremiClienti, kCompetenzaOrig.ModalitaRiconoscimento, kCompetenzaOrig.DataCalcolo, kCompetenzaOrig.UsaInCashflow,
                                                    kCompetenzaOrig.CodGruppo, kCompetenzaOrig.ContoCashflow, kCompetenzaOrig.Banca, kCompetenzaOrig.TipoPosticipoScad, kCompetenzaOrig.PosticipoScad, kCompetenzaOrig.Segno, kCompetenzaOrig.CentroDiCosto, kCompetenzaOrig.VoceDiCosto, EntitaRif, kCompetenzaOrig.TipoValoriz,
                                                    kCompetenzaOrig.ModRiportaInCashflow) Then
                    Throw New Exception("er_InserisciCompetenza_KCompOri:" & kCompetenzaOrig.Chiave)
                End If
            Else
                Dim kCompetenzaDef As CompetenzaDefault = Me.RecuperaCompetenzaDefault(DBData, DBDataTran, Tipologia)
                If kCompetenzaDef.Codice.IsNotEmpty Then
                    If Not Me.InserisciCompetenzePremio(DBData, DBDataTran, kNuovoPremio, kCompetenzaDef.CausaleVendita, kCompetenzaDef.CodiceSpesa, kCompetenzaDef.ModPagamento, kCompetenzaDef.Provvigioni,
                                                        kCompetenzaDef.SuddivisoPremiClienti, kCompetenzaDef.ModRiconoscimento, kCompetenzaDef.DataCalcolo, kCompetenzaDef.UsaInCashflow,
                                                        kCompetenzaDef.CodGruppo, kCompetenzaDef.ContoCashflow, kCompetenzaDef.Banca, kCompetenzaDef.TipoPosticipoScad, kCompetenzaDef.PosticipoScad, kCompetenzaDef.Segno, kCompetenzaDef.CentroDiCosto, kCompetenzaDef.VoceDiCosto, EntitaRif, kCompetenzaDef.TipoValoriz,
                                                        kCompetenzaDef.ModRiportaInCashflow) Then
                        Throw New Exception("er_InserisciCompetenzePremio_" & kNuovoPremio)
                    End If
                End If
            End If

            '*****************************************************************
            '* Copia dei dettagli del premio
            '*****************************************************************
            Dim myDettagliP As ArrayList = Me.RecuperaDettagliPremio(DBData, DBDataTran, myPremio.Chiave, Nothing)
            ' Each detail is reinserted with a new key, and only Imponibile, Tipologia, Valore and
            ' Numero carry over.
            For Each d As DettaglioPremio In myDettagliP
                If Not Me.InserisciDettaglioPremio(DBData, DBDataTran, kNuovoPremio, d.Imponibile, d.Tipologia, d.Valore, d.Numero) Then
                    Throw New Exception("er_InserisciDettaglioPremio_KDettOri:" & d.Chiave)
                End If
            Next

            '*****************************************************************
            '* Copia dei filtri  
            '*****************************************************************
            Dim myFiltri = Me.RecuperaFiltriPremio(DBData, DBDataTran, myPremio.Chiave, "")
            ' Filters on KFATT, NOTAACCREDITO and FATTUREFORNITORE are skipped. The field name is
            ' compared trimmed and upper-cased, and a Nothing field counts as "".
            For Each f As FiltroPremio In myFiltri.Values
                '----------------------------------------------------------------------------------------
                ' Il filtro di aggancio alla testata documento viene aggiunto nelle funzioni di Report
                '----------------------------------------------------------------------------------------
                If If(f.Campo, "").Trim.ToUpper <> "KFATT" AndAlso
                   If(f.Campo, "").Trim.ToUpper <> "NOTAACCREDITO" AndAlso
                   If(f.Campo, "").Trim.ToUpper <> "FATTUREFORNITORE" Then
                    '-------------------------------------------------------------------
                    If Not Me.InserisciFiltriPremio(DBData, DBDataTran, kNuovoPremio, f.Campo, f.Valore1, f.Valore2, f.Modalita) Then
                        Throw New Exception("er_InserisciFiltriPremio_CampoFiltroOri:" & f.Campo)
                    End If
                End If
            Next f

            ' The new key is returned only after every child copy has succeeded.
            Return kNuovoPremio

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Maps the reader's current row to an AllegatoPremio. Any conversion failure is logged and
    ''' yields an empty object, so list callers receive a blank entry instead of an exception.
    ''' </summary>
    Private Function RiempiStrutturaAllegatoPremio(ByRef DBRead As OdbcDataReader) As AllegatoPremio
        Dim Allegato As AllegatoPremio
        Try

            Allegato = New AllegatoPremio With {
                .Chiave = DBRead("CHIAVE"),
                .KPremio = DBRead("CHIAVEPREMIO"),
                .CodiceDocumento = DBRead("CODICEDOCUMENTO"),
                .Descrizione = DBRead("DESCRIZIONE"),
                .TipoDocumento = DBRead("TIPODOCUMENTO")
            }

            Return Allegato
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return New AllegatoPremio
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection on the company database and passes a Nothing transaction, so the
    ''' query runs outside any transaction.
    ''' </summary>
    Public Function RecuperaAllegatoPremio(ByVal Chiave As Integer) As AllegatoPremio
        Dim DBdata As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            ' Before the call, DBDataTran is still Nothing, so the three-argument overload builds
            ' its command without a transaction.
            Dim Allegato As AllegatoPremio = Me.RecuperaAllegatoPremio(DBdata, DBDataTran, Chiave)
            DBdata.Close()
            Return Allegato
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return New AllegatoPremio
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reuses the caller's open connection and adds no transaction.
    ''' </summary>
    Public Function RecuperaAllegatoPremio(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As AllegatoPremio
        Try
            Dim Allegato As AllegatoPremio = Me.RecuperaAllegatoPremio(DBdata, Nothing, Chiave)
            Return Allegato
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return New AllegatoPremio
        End Try
    End Function

    ''' <summary>
    ''' Unlike the list query, this lookup filters only by CHIAVE and not by DITTA.
    ''' </summary>
    Public Function RecuperaAllegatoPremio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As AllegatoPremio
        Try
            Dim Allegato As New AllegatoPremio
            Dim Select_SQL As String = "SELECT * FROM dt_premi_all WHERE CHIAVE=" & Chiave
            Dim DBCmd As OdbcCommand = Nothing
            ' On ODBC, a command on a connection with a pending transaction must carry that
            ' transaction. That is why it is attached whenever one is given.
            If DBdataTran Is Nothing Then
                DBCmd = New OdbcCommand(Select_SQL, DBdata)
            Else
                DBCmd = New OdbcCommand(Select_SQL, DBdata, DBdataTran)
            End If
            Dim DBRead As OdbcDataReader = DBCmd.ExecuteReader
            ' If several rows matched, the last one wins. If none matched, the empty
            ' AllegatoPremio created above is returned.
            While DBRead.Read
                Allegato = Me.RiempiStrutturaAllegatoPremio(DBRead)
            End While
            DBRead.Close()
            Return Allegato
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return New AllegatoPremio
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when the connection or the query fails, and an empty list when the premio
    ''' has no attachments. EliminaPremio relies on this difference.
    ''' </summary>
    Public Function RecuperaAllegatiPremio(ByVal KPremio As Integer, Optional TipoDocumento As String = Nothing) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            ' KPremio and TipoDocumento are forwarded to the two-connection overload, which adds a
            ' Nothing transaction.
            Dim Allegati As ArrayList = Me.RecuperaAllegatiPremio(DBdata, KPremio, TipoDocumento)
            DBdata.Close()
            Return Allegati
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reuses the caller's connection without a transaction.
    ''' </summary>
    Public Function RecuperaAllegatiPremio(ByRef DBdata As OdbcConnection, ByVal KPremio As Integer, Optional TipoDocumento As String = Nothing) As ArrayList
        Try
            Dim Allegati As ArrayList = Me.RecuperaAllegatiPremio(DBdata, Nothing, KPremio, TipoDocumento)
            Return Allegati
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaAllegatiPremio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KPremio As Integer, Optional TipoDocumento As String = Nothing) As ArrayList
        Try

            Dim Allegati As New ArrayList
            ' ODBC binds ? markers by position, so DITTA must be added first and TIPODOCUMENTO
            ' second. The "@" names do not affect binding.
            Dim Select_SQL As String = "SELECT * FROM dt_premi_all WHERE DITTA=? AND CHIAVEPREMIO=" & KPremio
            ' A Nothing, empty or blank TipoDocumento means no type filter. The same test is
            ' repeated when adding parameters, so each marker and its parameter stay in step.
            If (TipoDocumento & "").Trim <> "" Then
                Select_SQL = Select_SQL & " AND TIPODOCUMENTO=?"
            End If
            Dim DBCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCmd = New OdbcCommand(Select_SQL, DBdata)
            Else
                DBCmd = New OdbcCommand(Select_SQL, DBdata, DBdataTran)
            End If
            ' Concatenating with "" passes an empty string instead of Nothing when no company is
            ' set.
            DBCmd.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
            If (TipoDocumento & "").Trim <> "" Then
                DBCmd.Parameters.AddWithValue("@TIPODOCUMENTO", TipoDocumento)
            End If
            Dim DBRead As OdbcDataReader = DBCmd.ExecuteReader
            While DBRead.Read
                ' Each row goes through the shared filler, so a row that fails conversion becomes
                ' an empty AllegatoPremio in the list.
                Allegati.Add(Me.RiempiStrutturaAllegatoPremio(DBRead))
            End While
            DBRead.Close()
            Return Allegati
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
