' Copies and deletes template tickets inside caller-supplied ODBC transactions, and repoints the
' sub-task links of templates. The copy routine works recursively. It reads a template, inserts a
' renumbered and date-shifted copy, and sets its assignment and state. It then copies attachments,
' additional parameters and per-type parameter rows, and finally calls itself for each derived
' child, with the new key as the parent. A dictionary shared across the recursion collects each
' old-to-new key pair for the caller. The deletion routine refuses to act while open children
' exist. Otherwise it removes dependencies, attachments, activities and parameter rows, and then
' the template row itself. It uses a second connection to the archive database for attachments.
' The public overloads without a connection open their own connection and transaction, commit on
' success and roll back on any exception.
Imports System.IO
Imports System.Data.Odbc
Imports TelnoVan
Imports System.Web
Imports Ionic.Zip
Imports System.Text.Encoding
Imports System.Globalization
Imports System.Linq
Partial Public Class FunzioniTicket

    ''' <summary>
    ''' Returns the key of the new template, or -1 after logging when any step fails. It never rolls
    ''' back, so the caller must roll back its own transaction on -1. AssocVecchiNuovi is filled in
    ''' place by every level of the recursion, so when the top call returns it maps each copied
    ''' template key to its copy.
    ''' </summary>
    Private Function CopiaModelloTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                           ByVal Chiave As Integer, ByVal ChiaveTicketPadreCopia As Integer, _
                           ByVal SpostamentoGGDate As Integer, _
                           ByVal CopiaAllegati As Boolean, _
                           ByVal CopiaAllegatiFigli As Boolean, _
                           ByVal MantieniUtenteAssegnato As Boolean, _
                           ByVal UtenteAssegnaCopiati As FunzioniPegasoWeb.StrutturaUtente, _
                           ByVal GruppoAssegnaCopiati As FunzioniPegasoWeb.StrutturaGruppo, _
                           ByVal CreaNuovaVersione As Boolean, _
                           ByVal AssocVecchiNuovi As Dictionary(Of Integer, Integer), _
                           Optional ByVal UsaNuovaDescrizione As Boolean = False, _
                           Optional ByVal NuovaDescrizione As String = "", Optional ByVal NoteVersione As String = "") As Integer

        Try
            Dim Ticket As FunzioniTicket.TicketSave = RecuperaModelloTicket(DBdata, DBdataTran, Chiave, True)
            ' A key of zero or less means the template was not found; the exception leads to the
            ' -1 return below.
            If Ticket.Chiave <= 0 Then Throw New Exception("er_RecuperaModelloTicket_" & Chiave)
            Dim CodContatore As String = FunzioniTicket.CodContatoreModelli
            Dim Numero As String = ""
            ' A new version keeps the original number and gets a version suffix below; a plain
            ' copy draws a fresh number from the template counter.
            If CreaNuovaVersione Then
                Numero = Ticket.Numero
            Else
                Dim Funzioni As New FunzioniPegasoWeb(Me.Login)
                Dim Struttura As ArrayList
                Struttura = Funzioni.recuperaConfCodici(CodContatore, Ticket.Tipo, Nothing)
                ' Falls back to the counter configuration with an empty type when the ticket's own
                ' type has none.
                If Struttura.Count <= 0 Then Struttura = Funzioni.recuperaConfCodici(CodContatore, "", Nothing)
                Numero = Funzioni.calcolaNumDoc_Contatore(DBdata, DBdataTran, Struttura, Date.Now.Year, True)
            End If

            Dim VersioneCopia As Integer = 0
            Dim ChiaveModelloOrigine As Integer = 0
            If CreaNuovaVersione Then
                ' The version counter increments from the source template. Worked example: number
                ' "A12" at version 0 becomes "A12/1". Copying that one (version 1) cuts at the
                ' last "/" and gives "A12/2", so suffixes never stack.
                VersioneCopia = Ticket.VersioneCopia + 1
                If VersioneCopia = 1 Then
                    Numero = Numero & "/" & VersioneCopia
                Else
                    Numero = Numero.Substring(0, Numero.LastIndexOf("/")) & "/" & VersioneCopia
                End If
                ' Only a new version records its source template; a plain copy leaves
                ' ChiaveModelloOrigine at 0.
                ChiaveModelloOrigine = Ticket.Chiave
            End If
            Dim DataInizio As Date = Date.MinValue : Dim DataFine As Date = Date.MinValue
            ' Dates are stored as yyyyMMdd integers. They are parsed to Date before
            ' SpostamentoGGDate is added, so a shift past a month's end correctly rolls into the
            ' next month; a zero or invalid value stays unset.
            If Ticket.DataInizioPrevista > 0 AndAlso Utility.IsDate(Ticket.DataInizioPrevista) Then
                DataInizio = Date.ParseExact(Ticket.DataInizioPrevista, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).AddDays(SpostamentoGGDate)
            End If
            If Ticket.DataFinePrevista > 0 AndAlso Utility.IsDate(Ticket.DataFinePrevista) Then
                DataFine = Date.ParseExact(Ticket.DataFinePrevista, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).AddDays(SpostamentoGGDate)
            End If
            ' Date.MinValue marks an unset date, which is written back as 0 rather than as a
            ' formatted value.
            Dim di As Integer = 0 : If DataInizio > Date.MinValue Then di = Integer.Parse(DataInizio.ToString("yyyyMMdd"))
            Dim df As Integer = 0 : If DataFine > Date.MinValue Then df = Integer.Parse(DataFine.ToString("yyyyMMdd"))
            Dim Descrizione As String = ""
            If UsaNuovaDescrizione Then
                Descrizione = NuovaDescrizione
            Else
                Descrizione = Ticket.Descrizione
            End If
            Dim Chiave_Temp As Integer = InserisciModelloTicket(DBdata, DBdataTran, Numero, Ticket.Priorita, _
                                                      Ticket.Argomento, Ticket.Tipo, _
                                                      Ticket.Oggetto, Descrizione, Ticket.Impianto, _
                                                      Ticket.CodiceElemento, Ticket.CodiceProdotto, _
                                                      Ticket.Reparto, ChiaveTicketPadreCopia, df, di, Ticket.OrdineCompletamento, _
                                                      ChiaveModelloOrigine, VersioneCopia, Ticket.ListaGGLavorativiConfAlert, _
                                                      Ticket.Ricorsivo, Ticket.OreTeoriche, Ticket.Condiviso, _
                                                      Ticket.Milestone, Ticket.TipoAvanzamento, Ticket.ConteggioOreManuale, Ticket.DescrizioneModello, False, False, False, _
                                                      False, Nothing, Ticket.DescrizioneModello, Ticket.ChiaveTicketPerSottoTask)
            If Chiave_Temp <= 0 Then Throw New Exception("er_CopiaTicket_InserisciModelloTicket")
            ' The indexer overwrites rather than throwing, so a template reached twice keeps only
            ' its latest copy's key.
            AssocVecchiNuovi(Chiave) = Chiave_Temp
            ' The new row is reread so its UtenteImmissione, filled in at insert time, is
            ' available for the assignment defaults below.
            Dim TicketNew As FunzioniTicket.TicketSave = RecuperaModelloTicket(DBdata, DBdataTran, Chiave_Temp, False)
            If TicketNew.Chiave <= 0 Then Throw New Exception("er_RecuperaModelloTicket_" & Chiave_Temp)

            'IMPOSTA ACCESSIBILITA'
            Dim UtenteAssegnato As String = ""
            Dim GruppoAssegnato As String = ""
            Dim UtentiCoinvolti As String = ""
            ' The assignee falls back to the creator of the new record when the source template
            ' had nobody assigned.
            If MantieniUtenteAssegnato Then
                UtenteAssegnato = TicketNew.UtenteImmissione
                If Ticket.UtenteAssegnato <> "" Then UtenteAssegnato = Ticket.UtenteAssegnato
                GruppoAssegnato = "" 'Non lo si gestisce inizialmente,perchè nel cambio stato si gestisce anche l'invio della mail dentro un timer
                If Ticket.UtentiCoinvolti <> "" Then UtentiCoinvolti = Ticket.UtentiCoinvolti
            Else
                ' When both a user and a group are supplied, the group code replaces the user code
                ' in UtentiCoinvolti, though the user stays the assignee and is appended again
                ' below.
                If UtenteAssegnaCopiati.Codice <> "" Then
                    UtenteAssegnato = UtenteAssegnaCopiati.Codice
                    UtentiCoinvolti = UtenteAssegnaCopiati.Codice
                End If
                If GruppoAssegnaCopiati.Codice <> "" Then
                    GruppoAssegnato = GruppoAssegnaCopiati.Codice
                    UtentiCoinvolti = GruppoAssegnaCopiati.Codice
                End If
            End If
            ' A new version always inherits the source's involved users, overriding whatever the
            ' branch above chose.
            If CreaNuovaVersione Then
                UtentiCoinvolti = Ticket.UtentiCoinvolti
            Else
                ' A copy never ends with an empty involved-users list; the creator is used
                ' instead.
                If UtentiCoinvolti.Trim = "" Then UtentiCoinvolti = TicketNew.UtenteImmissione
            End If

            ' When UtenteAssegnato is empty, nothing is appended, so no trailing comma is
            ' added.
            If UtenteAssegnato <> "" AndAlso Not UtentiCoinvolti.Split(","c).Select(Function(u) u.Trim).Contains(UtenteAssegnato) Then
                ' Worked example: list "U1,U2" with assignee U3 becomes "U1,U2,U3"; with assignee
                ' U2 it is unchanged because the split entries are trimmed before comparison.
                UtentiCoinvolti = UtentiCoinvolti & "," & UtenteAssegnato
            End If

            Dim stato As StatoPrj = Nothing
            ' Either an assigned user or a group puts the copy in the Assegnato state of its
            ' argument and type; otherwise it starts in Nuovo.
            If UtenteAssegnato <> "" OrElse GruppoAssegnato <> "" Then
                stato = Me(Ticket.Argomento, Ticket.Tipo).Assegnato
            Else
                stato = Me(Ticket.Argomento, Ticket.Tipo).Nuovo
            End If
            ' Assignment failure throws, so the copy is abandoned with -1 rather than left
            ' half-configured.
            If Not AssegnaModelloTicket(DBdata, DBdataTran, Chiave_Temp, UtenteAssegnato, GruppoAssegnato, UtentiCoinvolti, stato) Then Throw New Exception("er_AssegnaModelloTicket_" & Chiave_Temp)

            'Imposto la lingua del ticket da creare side server per legarci gli allegati
            Dim Parameters As Dictionary(Of String, String)
            Parameters = Utility.GetParameters("GestioneTicket", "", True)
            ' A non-blank CODLINGUAATTIVITALINK setting of GestioneTicket overrides the user's
            ' login language.
            Dim LinguaTicket As String = Me.Login.Lingua
            If Parameters.ContainsKey("CODLINGUAATTIVITALINK") AndAlso (Parameters("CODLINGUAATTIVITALINK") & "").Trim <> "" Then
                LinguaTicket = Parameters("CODLINGUAATTIVITALINK")
            End If

            Dim dictLang As Dictionary(Of String, String) = Utility.GetDictionary(LinguaTicket, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")
            'devo creare gli allegati
            Dim NuoveChiaviAlleg As New Hashtable
            Dim chiaveAllegPiùVecchio As Integer = 0
            ' Each attachment copy must return a positive key or the whole copy fails.
            ' NuoveChiaviAlleg maps old attachment keys to new ones; Hashtable.Add throws if the
            ' same old key appears twice.
            If CopiaAllegati Then
                Dim AllegatiChiaveVecchio As ArrayList = RecuperaAllegatiModelloTicket(DBdata, DBdataTran, Ticket.Chiave, Nothing)
                Dim PropAllNew As FunzioniDocumentale.DocumentProperty = Nothing
                Dim OldAllegato As FunzioniTicket.AllegatoTicketSave = Nothing
                Dim objDocumentaleNew As New FunzioniDocumentale(Login)
                For Each OldAllegato In AllegatiChiaveVecchio
                    chiaveAllegPiùVecchio = CopiaAllegatoModelloTicket(DBdata, DBdataTran, OldAllegato.Chiave, Chiave_Temp)
                    If chiaveAllegPiùVecchio <= 0 Then Throw New Exception("er_CopiaAllegatoModelloTicket_" & OldAllegato.Chiave)
                    NuoveChiaviAlleg.Add(OldAllegato.Chiave, chiaveAllegPiùVecchio)
                Next
            End If
            If Ticket.ParametriAgg.Count > 0 Then
                Dim parametroagg As FunzioniTicket.ParametroAggiuntivoTicketSave
                For Each parametroagg In Ticket.ParametriAgg
                    ' Parameters with GestioneSpeciale set are deliberately not copied; only the
                    ' others are inserted on the new template.
                    If parametroagg.GestioneSpeciale Then
                    Else
                        If InserisciParametroAggModello(DBdata, DBdataTran, Chiave_Temp, _
                                                parametroagg.CodiceConf, parametroagg.Nome, parametroagg.Obbligatorio, parametroagg.Descrizione, parametroagg.TxtRichiesta, parametroagg.MantieniSuPrj, parametroagg.Ordine, parametroagg.ValoreCustom) <= 0 Then
                            Throw New Exception("er_InserisciParametroAggModello_" & Chiave_Temp & "_" & parametroagg.CodiceConf)
                        End If
                    End If
                Next
            End If
            ' Each ticket type may have its own value table. For example, type X uses
            ' dt_ticket_pa_X_save, and types without such a table skip this block.
            Dim tb As String = "dt_ticket_pa_" & Ticket.Tipo & "_save"
            If Utility.DoesTableExists(DBdata, DBdataTran, tb, True) Then
                Dim FunzPa As New FunzioniParametriAggiuntivi(Login)
                Dim lista As New ArrayList
                Dim listaConfPa As ArrayList = FunzPa.RecuperaListaConfigurazioneParametriAggDiTabella(DBdata, DBdataTran, tb, True)
                Dim listaValPa As ArrayList = FunzPa.RecuperaListaCampoValoreParametri(DBdata, DBdataTran, tb, FunzioniParametriAggiuntivi.keyType.chiave, Ticket.Chiave, Me.UsaDittaNuovo, 0, "")
                If listaValPa Is Nothing Then Throw New Exception("er_RecuperaListaCampoValoreParametri_" & tb & "_" & Chiave)
                Dim valore As Object = Nothing
                ' Each value row of the source is rebuilt field by field from the table's
                ' configuration and inserted under the new template key.
                For Each row As Hashtable In listaValPa
                    lista = New ArrayList
                    For Each campoValore As FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg In listaConfPa
                        Dim singoloPar As New FunzioniParametriAggiuntivi.SingoloParametro
                        singoloPar.Campo = campoValore.Campo : singoloPar.Tipo = campoValore.Tipo
                        valore = row.Item(campoValore.Campo)
                        ' Blank numeric fields ("d", "i") and blank or invalid dates ("dt") become
                        ' 0. A currency field ("vl") yields two entries, the amount and its
                        ' companion column with the _VALUTA suffix, which is added after the
                        ' Select.
                        Select Case singoloPar.Tipo
                            Case "d", "i"
                                If valore.ToString.Trim = "" Then valore = 0
                            Case "dt" 'data
                                If valore.ToString.Trim = "" OrElse Utility.IsDate(valore.ToString) = False Then
                                    valore = 0
                                End If
                            Case "vl"   'valuta
                                If valore.ToString.Trim = "" Then valore = 0
                                singoloPar.Valore = valore : singoloPar.Lunghezza = campoValore.Lunghezza
                                lista.Add(singoloPar)
                                singoloPar = New FunzioniParametriAggiuntivi.SingoloParametro
                                singoloPar.Campo = campoValore.Campo & "_VALUTA" : singoloPar.Tipo = campoValore.Tipo
                                valore = row.Item(campoValore.Campo & "_VALUTA")
                        End Select
                        singoloPar.Valore = valore : singoloPar.Lunghezza = campoValore.Lunghezza
                        lista.Add(singoloPar)
                    Next
                    ' A failed insert reports the source key and the NUMRIGAVALORE of the
                    ' offending row.
                    If Not FunzPa.InserisciParametriAgg(DBdata, DBdataTran, tb, FunzioniParametriAggiuntivi.keyType.chiave, Chiave_Temp, lista, Me.UsaDittaNuovo) Then
                        Throw New Exception("er_InserisciParametriAggCopiaTicket_Korigine_" & Ticket.Chiave & "_NUMRIGAVALORE_" & (row.Item("NUMRIGAVALORE") & "").Trim)
                    End If
                Next
            End If

            ' For an approval-category child, any activity with a non-zero TipoRiferimento causes
            ' that whole child subtree to be skipped rather than copied.
            Dim dtModelliFigli As ArrayList = RecuperaListaModelliTicketDerivati(DBdata, DBdataTran, Ticket.Chiave, False, False)
            For Each tick As FunzioniTicket.TicketSave In dtModelliFigli
                Dim tip As Tipologia = RecuperaTipologia(DBdata, DBdataTran, tick.Tipo)
                Dim trovatoRifAttivita As Boolean = False
                If IsApproval(tip.Categoria) Then
                    Dim atts As ArrayList = RecuperaListaAttivitaModelloTicket(DBdata, DBdataTran, tick.Chiave, True, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "")
                    For Each att As AttivitaTicketSave In atts
                        If att.TipoRiferimento <> 0 Then
                            trovatoRifAttivita = True : Exit For
                        End If
                    Next
                    If trovatoRifAttivita Then
                        Continue For
                    End If
                End If
                If tick.Chiave > 0 Then
                    ' The recursion passes CopiaAllegatiFigli for both attachment flags, so every
                    ' descendant level follows the same setting; children always keep their own
                    ' descriptions and notes. A failed child makes this level fail too.
                    If CopiaModelloTicket(DBdata, DBdataTran, tick.Chiave, Chiave_Temp, SpostamentoGGDate, CopiaAllegatiFigli, CopiaAllegatiFigli, MantieniUtenteAssegnato, UtenteAssegnaCopiati, GruppoAssegnaCopiati, CreaNuovaVersione, AssocVecchiNuovi, False, "", "") <= 0 Then Throw New Exception("er_CopiaModelloTicket_CopiaFiglio_" & tick.Chiave)
                End If
            Next

            Return Chiave_Temp
        Catch ex As Exception
            ' Every failure, including those of nested calls, ends here with -1; undoing partial
            ' inserts is left to the caller's transaction.
            Utility.LogRecord(ex, Me.Login.Utente)
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Runs the transactional overload in its own connection and transaction, committing only on
    ''' success.
    ''' </summary>
    Public Function AggiornaChiaveTicketPerSottotaskModello(ByVal ChiaveOld As Integer, ByVal ChiaveNew As Integer) As Boolean
        Dim DBdata As New OdbcConnection(Me.Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            Dim result As Boolean = AggiornaChiaveTicketPerSottotaskModello(DBdata, DBdataTran, ChiaveOld, ChiaveNew)
            ' A False result is turned into an exception so that the rollback path runs.
            If Not result Then Throw New Exception("er_AggiornaChiaveTicketPerSottotaskModello_" & ChiaveNew & "_" & ChiaveOld)
            DBdataTran.Commit()
            DBdata.Close()
            Return result
        Catch ex As Exception
            ' DBdataTran is still Nothing if opening the connection or starting the transaction
            ' failed, so there is nothing to roll back.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            ' Closes the connection on every path, including the early Return after Commit.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Repoints every template whose CHIAVETICKETPERSOTTOTASK equals ChiaveOld to ChiaveNew.
    ''' Matching zero rows still counts as success, since only a negative count is treated as an
    ''' error.
    ''' </summary>
    Public Function AggiornaChiaveTicketPerSottotaskModello(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOld As Integer, ByVal ChiaveNew As Integer) As Boolean
        Try
            Dim sql As String = "UPDATE dt_ticket_save"
            sql = sql & " SET CHIAVETICKETPERSOTTOTASK=" & ChiaveNew
            sql = sql & " WHERE CHIAVETICKETPERSOTTOTASK=" & ChiaveOld
            Dim dbCmd As New OdbcCommand(sql, DBdata, DBdataTran)
            If dbCmd.ExecuteNonQuery() < 0 Then Throw New Exception("er_UPDATE dt_ticket_save CHIAVETICKETPERSOTTOTASK " & ChiaveOld)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns "" on success. It commits and returns the code as-is when the inner call reports
    ''' er_presentifigliaperti or er_presentiprioritariaperti; any other non-empty result rolls back
    ''' and returns er_eliminaticket.
    ''' </summary>
    Public Function EliminaModelloTicket(ByVal Chiave As Integer) As String
        Dim DBdata As New OdbcConnection(Me.Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' When the inner call refuses because of open children it has changed nothing, so
            ' committing is harmless.
            Dim result As String = EliminaModelloTicket(DBdata, DBdataTran, Chiave)
            If result <> "" AndAlso result <> "er_presentifigliaperti" AndAlso result <> "er_presentiprioritariaperti" Then Throw New Exception("er_EliminaModelloTicket_" & Chiave)
            DBdataTran.Commit()
            DBdata.Close()
            Return result
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Me.Login.Utente)
            Return "er_eliminaticket"
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Needs a second connection to the archive database for attachment removal. That transaction
    ''' is committed here, while the main transaction stays the caller's to commit or roll back.
    ''' Returns "" on success and er_eliminaticket on any error.
    ''' </summary>
    Public Function EliminaModelloTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef Chiave As Integer) As String
        Dim DBdataDel As New OdbcConnection(Me.Login.DBArchivioString)
        Dim DBdataTranDel As OdbcTransaction = Nothing
        Try
            DBdataDel.Open()
            DBdataTranDel = DBdataDel.BeginTransaction()
            ' Chiave is passed ByRef but is not reassigned here.
            Dim ticket As FunzioniTicket.TicketSave = RecuperaModelloTicket(DBdata, DBdataTran, Chiave, True)
            If ticket.Chiave <= 0 Then Throw New Exception("er_RecuperaModelloTicket_" & Chiave)
            Dim arg As FunzioniTicket.Argomento = RecuperaArgomento(DBdata, DBdataTran, ticket.Argomento)
            If arg.Codice = "" Then Throw New Exception("er_RecuperaArgomento_" & ticket.Argomento)
            'non posso eliminare il ticket se ha figli ancora aperti e i figli devono essere necessariamente chiusi
            Dim listaModelliFigli As ArrayList = RecuperaListaModelliTicketDerivati(DBdata, DBdataTran, ticket.Chiave, True, False)
            ' Open derived templates block deletion. The code is returned before anything is
            ' deleted; the archive transaction is left uncommitted and the Finally block closes
            ' its connection.
            If listaModelliFigli.Count > 0 Then
                Return "er_presentifigliaperti"
            End If

            'SE E' STATO CHIUSO IL TICKET ELIMINO TUTTE LE RIGHE RIFERITE AL TICKET NELLE SEGUENTI TABELLE
            If Not EliminaTutteDipendenzeModello(DBdata, DBdataTran, ticket.Chiave) Then Throw New Exception("er_EliminaTutteDipendenzeModello_" & ticket.Chiave)

            'ELIMINO TUTTI GLI ALLEGATI E RELATIVI FILE
            Dim listaAllegati As ArrayList = RecuperaAllegatiModelloTicket(DBdata, DBdataTran, Chiave, Nothing)
            For Each allegato As FunzioniTicket.AllegatoTicketSave In listaAllegati
                ' Each attachment is removed using both connections, so its archive data goes in
                ' the archive transaction.
                If Not EliminaAllegatoModelloTicket(DBdata, DBdataTran, DBdataDel, DBdataTranDel, allegato.Chiave) Then Throw New Exception("er_EliminaAllegatoAssociato")
            Next

            'ELIMINO EVENTUALI ATTIVITA' CHE NON SI SONO ELIMINATE IN CASCATA NELLA FASE DI ELIMINAZIONE DIZIONARIO
            Dim listaAttivita As ArrayList = RecuperaListaAttivitaModelloTicket(DBdata, DBdataTran, Chiave, False, True, FunzioniCommenti.ModalitaRestituzioneNota.Html, "")
            ' Any activity failing deletion aborts the whole operation.
            For Each attiv As FunzioniTicket.AttivitaTicketSave In listaAttivita
                If Not EliminaAttivitaModelloTicket(DBdata, DBdataTran, attiv.Chiave) Then Throw New Exception("er_EliminaAttivitaAssociata")
            Next
            ' Rows in an_ticket_save_pa_disp are matched by template key, plus the company filter
            ' when UsaDittaNuovo is set.
            Dim listaCampiKey As New Specialized.StringCollection()
            listaCampiKey.Add("CHIAVEMODELLO = " & Chiave)
            If Me.UsaDittaNuovo Then
                listaCampiKey.Add(Utility.SQL_DittaStato(True, False, "DITTA", ""))
            End If
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_ticket_save_pa_disp", listaCampiKey, True) < 0 Then
                Throw New Exception("er_DELETE_an_ticket_save_pa_disp_" & Chiave)
            End If

            'ELIMINO I PARAMETRI AGGIUNTIVI
            Dim tb As String = "dt_ticket_pa_" & ticket.Tipo & "_save"
            If Utility.DoesTableExists(DBdata, DBdataTran, tb, True) Then
                Dim FunzPa As New FunzioniParametriAggiuntivi(Login)
                Dim listaValPa As ArrayList = FunzPa.RecuperaListaCampoValoreParametri(DBdata, DBdataTran, tb, FunzioniParametriAggiuntivi.keyType.chiave, Chiave, Me.UsaDittaNuovo, 0, "")
                If listaValPa Is Nothing Then Throw New Exception("er_RecuperaListaCampoValoreParametri_" & tb & "_" & Chiave)
                For Each row As Hashtable In listaValPa
                    ' Value rows are deleted one at a time by their NUMRIGAVALORE, under the same
                    ' template key used to list them.
                    If Not FunzPa.EliminaParametriAgg(DBdata, DBdataTran, tb, 0, Chiave, row("NUMRIGAVALORE")) Then
                        Throw New Exception("er_EliminaParametriAgg_" & Chiave & "_NUMRIGAVALORE_" & row("NUMRIGAVALORE"))
                    End If
                Next
            End If
            If Utility.DoesTableExists(DBdata, DBdataTran, "dt_ticket_save_text_desc", True) Then
                listaCampiKey = New Specialized.StringCollection()
                listaCampiKey.Add("CHIAVEMODELLO=" & Chiave)
                ' Single quotes in the company code are doubled so they stay inside the SQL
                ' literal; rows with a null or empty DITTA also match.
                If Me.UsaDittaNuovo Then listaCampiKey.Add("(DITTA IS NULL OR  DITTA='" & Replace(Login.Azienda, "'", "''") & "' OR DITTA='')")
                If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ticket_save_text_desc", listaCampiKey, True) < 0 Then Throw New Exception("er_EliminaDescrizioniPersonalizzateParametri_" & Chiave)
            End If
            ' END RIMOZIONE PARAMETRI

            'ELIMINO IL TICKET
            Dim delkeys1 As New Specialized.StringCollection
            delkeys1.Add("CHIAVE=" & Chiave)
            If Me.UsaDittaNuovo Then delkeys1.Add("(DITTA IS NULL OR  DITTA='" & Replace(Login.Azienda, "'", "''") & "' OR DITTA='')")
            ' Exactly one template row must be deleted; zero or several matching rows fail the
            ' whole operation.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ticket_save", delkeys1, True) <> 1 Then Throw New Exception("er_EliminaTicket_" & Chiave)

            DBdataTranDel.Commit()
            DBdataDel.Close()
            Return ""
        Catch ex As Exception
            ' Only the archive transaction is rolled back here; the main transaction is undone by
            ' the caller, as the wrapper does for er_eliminaticket.
            If Not DBdataTranDel Is Nothing Then DBdataTranDel.Rollback()
            Utility.LogRecord(ex, Me.Login.Utente)
            Return "er_eliminaticket"
        Finally
            If DBdataDel.State <> ConnectionState.Closed Then DBdataDel.Close()
        End Try
    End Function


End Class
