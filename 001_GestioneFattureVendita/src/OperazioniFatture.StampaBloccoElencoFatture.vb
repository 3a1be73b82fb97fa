' Builds the print outputs for sales invoices inside a web user control, plus a window that lists
' the packaging of one invoice line. The batch print selects invoice headers from either an
' explicit key list or request filters. It applies virtual stamp duty to the chosen keys in one
' transaction, then handles each invoice in its own pair of transactions: an already printed
' invoice reuses its archived PDF, any other gets a new PDF, and both queue printer jobs and
' transit-area entries according to the invoice's print configurations. All collected PDFs are
' then merged into one report, which a script opens in a new browser window. The invoice list
' report only gathers search filters and the company print mode for its generator. The packaging
' window builds a toolbar, a header and a scroll table in that order, and its close and add
' actions post back through AjaxExecute with the same app, page and line key.
Imports System.IO
Imports System.Data.Odbc
Imports PWKernel
Imports ControlliGrafici
Imports TelnoVan.TelnoVan
Imports System.Web
Imports WebWindow
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports UIRenderer
Imports GestioneFattureVendita.FunzioniElementi
Imports FunzioniPWKernel
Imports System.Security.Cryptography


Partial Public Class OperazioniFatture

    Inherits System.Web.UI.UserControl

#Region "Dichiarazioni"

    ''' <summary>
    ''' Lista Funzioni Pannello Impostazioni Pegaso
    ''' </summary>
    ''' <remarks></remarks>
    Private ListaFunzioniImpostazioniPegaso As Dictionary(Of String, String)

#End Region

#Region "gestione pagine"

#Region "Ricerca Fatture"

#Region "Menu"

#Region "Testata"

#Region "Operazioni"

#Region "Stampa"

#Region "Blocco di Fatture"

    ''' <summary>
    ''' Stampa blocco fatture
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub StampaBloccoFatture()


        ' ConnessionePrincipale carries the writes inside transactions.
        ' ConnessioneSecondariaAzienda, on the same company database, keeps the selection reader
        ' open and serves the lookups while those writes run.
        Dim ConnessionePrincipale As New OdbcConnection
        Dim ConnessioneSecondariaAzienda As New OdbcConnection
        ' Transactions start as Nothing and are set back to Nothing after each commit, because the
        ' catch block rolls back only those that are still set.
        Dim TransazionePrincipale As OdbcTransaction = Nothing
        ' The archive database connection is used only through ArchiviaDocFatturaVendita, together
        ' with TransazioneArchivio.
        Dim ConnessioneArchivio As New OdbcConnection
        Dim TransazioneArchivio As OdbcTransaction = Nothing

        ' Any failure logs the exception, shows the er_generastampabloccofatture window and rolls
        ' back the open transactions. Invoices committed in earlier loop iterations stay
        ' committed, but the merged report is not produced.
        Try

            '-----------
            'CONNESSIONI
            '-----------
            ConnessioneSecondariaAzienda.ConnectionString = Me.Login.DBAziendaString
            ConnessioneSecondariaAzienda.Open()
            ConnessionePrincipale.ConnectionString = Me.Login.DBAziendaString
            ConnessionePrincipale.Open()
            ' This first transaction covers only the virtual stamp pass and is committed before
            ' any PDF work starts.
            TransazionePrincipale = ConnessionePrincipale.BeginTransaction

            ConnessioneArchivio.ConnectionString = Me.Login.DBArchivioString
            ConnessioneArchivio.Open()
            '---------------
            'FINE CONNESSIONI
            '---------------

            Dim Testata As New PWKernel.FunzioniFattureVendita.TestataFatturaVendita
            Dim Intestatario As New PWKernel.FunzioniElementi.AnagraficaElementi
            Dim ListaClienti As New Hashtable
            Dim ConfigurazioneStampa As ArrayList = Nothing

            Dim ArchiviaPDF As Boolean = False

            ' Boolean.Parse accepts only "True" or "False" (any case, surrounding spaces allowed).
            ' Any other non-empty value throws and ends the whole print in the catch block.
            If If(Request("archivia"), "").Trim() <> "" Then
                ArchiviaPDF = Boolean.Parse(Request("archivia"))
            End If

            ' The requested value is kept apart because ArchiviaPDF and InviaMail are overwritten
            ' for each invoice depending on its print configurations.
            Dim ArchiviaPDFRichiesto As Boolean = ArchiviaPDF

            Dim InviaMail As Boolean = False

            If If(Request("inviamail"), "").Trim() <> "" Then
                InviaMail = Boolean.Parse(Request("inviamail"))
            End If

            Dim InviaMailRichiesto As Boolean = InviaMail

            ' StampaImballi is a String, so VB stores the Boolean as the text "False" or "True",
            ' and that text is what GeneraPdfFattura receives.
            Dim StampaImballi As String = False

            If If(Request("stampaimballi"), "").Trim() <> "" Then
                StampaImballi = Boolean.Parse(If(Request("stampaimballi"), ""))
            End If

            ' Values for the ? placeholders. ODBC binds parameters by position, so each value must
            ' be added in the same order as its condition is appended to Query.
            Dim ParametriQuery As New List(Of String)

            ' The base selection takes invoice headers that belong to the logged-in company or to
            ' no company, and whose STATO is empty or null.
            Dim Query As String = "" & _
                "SELECT CHIAVE FROM dt_fatven_head " & _
                "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Me.Login.Azienda & "') AND" & _
                " (STATO IS NULL OR STATO = '')"

            ' With tipo=docselezionati the invoices come from an explicit comma-separated key
            ' list; any other value builds range filters from the search fields.
            If If(Request("tipo"), "").Trim() = "docselezionati" Then

                Dim ChiaveTestataFattura As String = If(Request("chiavifatture"), "").Trim()

                Dim ChiaveNumerica As Integer = 0
                ' Every item must parse as an integer before the list text is pasted into the IN
                ' clause. For example, "12, 15" passes, while "12;15" or "12,abc" throws
                ' er_NoChiaviFatture.
                For Each ChiaveFattura As String In ChiaveTestataFattura.Split(","c)
                    If Not Integer.TryParse(ChiaveFattura.Trim(), ChiaveNumerica) Then
                        Throw New Exception("er_NoChiaviFatture")
                    End If
                Next

                ' The original list text is inserted, not the parsed numbers. No PREFATTURA filter
                ' applies in this mode, so selected keys of both kinds are included.
                Query &= " AND CHIAVE IN (" & ChiaveTestataFattura & ")"

                If ChiaveTestataFattura = "" Then

                    Throw New Exception("er_NoChiaviFatture")

                End If

            Else

                ' A date bound is added only when Utility.IsDate accepts it; an invalid date is
                ' dropped silently instead of rejected. Each accepted bound appends one condition
                ' and one parameter.
                If Me.Utility.IsDate(If(Request("datafatturada"), "").Trim()) Then
                    Query &= " AND DATAFATTURA>=?"
                    ParametriQuery.Add(Request("datafatturada"))
                End If

                If Me.Utility.IsDate(If(Request("datafatturaa"), "").Trim()) Then
                    Query &= " AND DATAFATTURA<=?"
                    ParametriQuery.Add(Request("datafatturaa"))
                End If

                If Me.Utility.IsDate(If(Request("datacompetenzada"), "").Trim()) Then
                    Query &= " AND DATACOMPETENZA>=?"
                    ParametriQuery.Add(Request("datacompetenzada"))
                End If

                If Me.Utility.IsDate(If(Request("datacompetenzaa"), "").Trim()) Then
                    Query &= " AND DATACOMPETENZA<=?"
                    ParametriQuery.Add(Request("datacompetenzaa"))
                End If

                ' The number bounds and the stampato and inviato flags are added whenever they are
                ' non-empty, with no format check here; the driver and database interpret the
                ' text.
                If If(Request("numeroda"), "").Trim() <> "" Then
                    Query &= " AND NUMEROFATTURA>=?"
                    ParametriQuery.Add(Request("numeroda"))
                End If

                If If(Request("numeroa"), "").Trim() <> "" Then
                    Query &= " AND NUMEROFATTURA<=?"
                    ParametriQuery.Add(Request("numeroa"))
                End If

                If If(Request("stampato"), "").Trim() <> "" Then
                    Query &= " AND STAMPATO=?"
                    ParametriQuery.Add(Request("stampato"))
                End If

                If If(Request("inviato"), "").Trim() <> "" Then
                    Query &= " AND INVIATO=?"
                    ParametriQuery.Add(Request("inviato"))
                End If

                ' Only the filter mode separates pre-invoices from invoices: sezione=prefatture
                ' gives PREFATTURA=1, and anything else gives 0.
                If If(Request("sezione"), "").Trim() = "prefatture" Then
                    Query &= " AND PREFATTURA=1"
                Else
                    Query &= " AND PREFATTURA=0"
                End If

            End If

            ' Newest number first. This order drives both the stamp pass and the page order of the
            ' merged report, because ListaFatture is filled in reader order.
            Query &= " ORDER BY NUMEROFATTURA DESC"

            ' Each value is added under the name "?", in list order, to match the positional
            ' placeholders.
            Dim Comando As New OdbcCommand(Query, ConnessioneSecondariaAzienda)
            For Each ValoreParametro As String In ParametriQuery
                Comando.Parameters.AddWithValue("?", ValoreParametro)
            Next
            Dim DataReader As OdbcDataReader = Comando.ExecuteReader

            While DataReader.Read()

                ' kfattbollo is a comma-separated key list. Wrapping both sides in commas makes
                ' each match exact: with "5,15", the text ",5,15," contains ",5," and ",15," but
                ' not ",1,".
                If ("," & If(Request("kfattbollo"), "").Trim() & ",").Contains("," & DataReader("CHIAVE") & ",") Then

                    ' ApplicaBolloVirtuale writes through the principal connection inside the
                    ' stamp transaction. A False result aborts the whole batch before any PDF is
                    ' made and rolls back the stamps applied so far.
                    If Not FunzioniFattureVendita.ApplicaBolloVirtuale(ConnessionePrincipale, TransazionePrincipale, DataReader("CHIAVE"), True) Then
                        Throw New Exception("er_ApplicaBolloVirtuale_" & DataReader("CHIAVE"))
                    End If

                End If

            End While

            ' The stamp pass is committed as one unit. A later failure on any invoice no longer
            ' undoes the stamps.
            TransazionePrincipale.Commit()
            TransazionePrincipale = Nothing

            ' The reader must be closed before the same connection runs the second command.
            DataReader.Close()


            '------------------------------
            Dim ListaFatture As New ArrayList
            ' The same query runs again with freshly bound parameters, so the second pass covers
            ' the same invoices as the stamp pass.
            Comando = New OdbcCommand(Query, ConnessioneSecondariaAzienda)
            For Each ValoreParametro As String In ParametriQuery
                Comando.Parameters.AddWithValue("?", ValoreParametro)
            Next
            DataReader = Comando.ExecuteReader
            While DataReader.Read()


                ' Each invoice gets its own pair of transactions, committed at the end of the
                ' iteration. A failure on one invoice rolls back only that invoice's writes.
                TransazionePrincipale = ConnessionePrincipale.BeginTransaction
                TransazioneArchivio = ConnessioneArchivio.BeginTransaction

                ' The header is read inside the invoice's transaction. A Chiave of zero or less
                ' means the invoice was not found.
                Testata = FunzioniFattureVendita.RecuperaTestataFatturaVendita(ConnessionePrincipale, TransazionePrincipale, DataReader("CHIAVE"))

                If Testata.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataFatturaVendita_" & DataReader("CHIAVE"))
                End If

                'recuperiamo dati intestatario originale dalla base dati
                'ed inseriamoli nella cache (intestatario originale = cliente)
                '----------------------------------------------------------------------------------------
                If Not ListaClienti.ContainsKey(If(Testata.IntestatarioOriginale, "").Trim()) Then

                    ' ListaClienti caches the registry record per trimmed IntestatarioOriginale,
                    ' read in registered-office address mode, so a repeated customer costs one
                    ' lookup. An empty Codice means the customer was not found.
                    Intestatario = FunzioniElementi.PrelevaAnagraficaElementi(ConnessioneSecondariaAzienda, If(Testata.IntestatarioOriginale, "").Trim(), PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.SedeLegale, False)

                    If If(Intestatario.Codice, "").Trim() = "" Then
                        Throw New Exception("er_PrelevaAnagraficaElementi_" & Testata.IntestatarioOriginale)
                    End If

                    ListaClienti.Add(If(Testata.IntestatarioOriginale, "").Trim(), Intestatario)

                End If
                '-------------------------------------------
                'FINE recuperiamo dati intestatario originale dalla base dati
                'ed inseriamoli nella cache
                '------------------------------------------------------------

                'Lista delle configurazioni stampa 
                'una per ognuna riferita alla stampa della fattura (la prima) 
                'e poi 1 per ogni corpo da stampare
                '-----------------------------------------------------------
                ConfigurazioneStampa = FunzioniStampe.RecuperaConfigurazioni(ConnessioneSecondariaAzienda, FunzioniStampe.Tipologia.FatturaVendita, Testata.Causale, "", ListaClienti(If(Testata.IntestatarioOriginale, "").Trim()).Nazione, Testata.IntestatarioOriginale, Login.Utente, "", "")
                '-----------------------------------------------------------------

                If ConfigurazioneStampa.Count > 0 Then
                    ' When print configurations exist they decide archiving and mail, overriding
                    ' the request flags. Invoices without configurations get the request flags
                    ' back.
                    ArchiviaPDF = False
                    InviaMail = False
                Else
                    ' This restores the requested flags, since an earlier invoice that had
                    ' configurations may have cleared them.
                    ArchiviaPDF = ArchiviaPDFRichiesto
                    InviaMail = InviaMailRichiesto
                End If

                ' An already printed invoice is not regenerated. Its archived FATTURAVENDITA
                ' document is looked up by invoice key and reused.
                If Testata.Stampato Then


                    'recuperiamo il documento PDF generato in precedenza
                    Dim DocumentProperty = FunzioniDocumentale.PrelevaDocumentoDaChiaveDoc(ConnessioneSecondariaAzienda, Testata.Chiave, "FATTURAVENDITA")
                    ' A Codice of zero or less means no archived document exists for this invoice.
                    If Not (DocumentProperty.Codice > 0) Then
                        Throw New Exception("er_PrelevaDocumentoDaChiaveDoc_FTVE_" & Testata.Chiave)
                    End If
                    ' An empty path means the archived file can't be located, and the batch
                    ' aborts.
                    Dim IndirizzoFileDaStampare As String = DocArchiviatoPDF_IndirizzoFile(FunzioniDocumentale, DocumentProperty)
                    If (IndirizzoFileDaStampare.Trim() = "") Then
                        Throw New Exception("er_DocArchiviatoPDF_IndirizzoFile_" & DocumentProperty.Codice)
                    End If


                    ' For each configuration, DopoSalvataggio or SalvataggioEStampa turns mail on,
                    ' and Modificato, SalvataggioEStampa or ManualmenteDaStampa queues a print
                    ' job. SalvataggioEStampa therefore does both.
                    If Not ConfigurazioneStampa Is Nothing AndAlso ConfigurazioneStampa.Count > 0 Then

                        For Each ConfigurazioneDaStampa As PWKernel.FunzioniStampe.ConfigurazioneStampa In ConfigurazioneStampa

                            ' Once set, InviaMail stays True for the rest of this invoice,
                            ' whatever the later configurations are.
                            If ConfigurazioneDaStampa.AutoStampa = FunzioniStampe.EnumAutoStampa.DopoSalvataggio OrElse ConfigurazioneDaStampa.AutoStampa = FunzioniStampe.EnumAutoStampa.SalvataggioEStampa Then
                                InviaMail = True
                            End If

                            'non salvare manualmente lo storico
                            'lo salva il programma che invia
                            If (ConfigurazioneDaStampa.AutoStampa = FunzioniStampe.EnumAutoStampa.Modificato                                                       _
                            OrElse ConfigurazioneDaStampa.AutoStampa = FunzioniStampe.EnumAutoStampa.SalvataggioEStampa) OrElse                                     _
                            ConfigurazioneDaStampa.AutoStampa = FunzioniStampe.EnumAutoStampa.ManualmenteDaStampa Then
                                ' The job references the archived document by its code, with an
                                ' empty file argument. It goes to the configuration's printer and
                                ' queue, with a count of 1 and the configuration key.
                                If Not FunzioniStampe.InserisciDocumentoDaStampare(ConnessionePrincipale,                                    _
                                                                                   TransazionePrincipale,                                    _
                                                                                   "",                                                       _
                                                                                   ConfigurazioneDaStampa.Stampante,                         _
                                                                                   "",                                                       _
                                                                                   DocumentProperty.Codice,                                  _
                                                                                   PWKernel.FunzioniStampe.Tipologia.FatturaVendita,         _
                                                                                   1,                                                        _
                                                                                   0,                                                        _
                                                                                   ConfigurazioneDaStampa.Chiave,                            _
                                                                                   0,                                                        _
                                                                                   0,                                                        _
                                                                                   ConfigurazioneDaStampa.CodaStampa,                        _
                                                                                   ConfigurazioneDaStampa.IncrementaEtich,                   _
                                                                                   "") Then

                                    Throw New Exception("er_InserisciDocumentoDaStampare_Ftve_" & Testata.Chiave)

                                End If

                            End If

                        Next

                    End If

                    ' GeneraPdfFattura's result is decrypted with DecryptData before use in the
                    ' other branch, so encrypting here keeps ListaFatture holding encrypted paths
                    ' in both branches.
                    ListaFatture.Add(Utility.CryptData(IndirizzoFileDaStampare))

                    ' Pre-invoices never enter the transit area. Without configurations, InviaMail
                    ' here is simply the requested flag.
                    If Testata.PreFattura = False AndAlso InviaMail = True Then
                        If FunzioniInvioDocumenti.InserisciInDocumentiInAreaDiTransito(ConnessionePrincipale, TransazionePrincipale, DocumentProperty.Codice) = False Then
                            Throw New Exception("er_InserisciInDocumentiInAreaDiTransito")
                        End If
                    End If


                Else  'NON STAMPATO

                    Dim FileFatturaVendita As String = ""

                    ' GeneraPdfFattura receives the invoice key, the StampaImballi text and
                    ' ListaParametri. An empty result aborts the batch.
                    FileFatturaVendita = GeneraPdfFattura(Testata.Chiave, StampaImballi, ListaParametri, False)

                    If FileFatturaVendita.Trim() = "" Then
                        Throw New Exception("er_GeneraPdfFattura_" & Testata.Chiave)
                    End If

                    'PDF 
                    '-------------------------------
                    'Indirizzo File di Archiviazione

                    ListaFatture.Add(FileFatturaVendita)


                    ' With configurations, the configurations decide archiving, print jobs and
                    ' mail. Without them, only the requested ArchiviaPDF flag matters.
                    If Not ConfigurazioneStampa Is Nothing AndAlso ConfigurazioneStampa.Count > 0 Then

                        Dim ChiaveDocumento As Integer = 0
                        Dim DocumentoArchiviato As Boolean = False

                        For Each ConfigurazioneDaStampa As PWKernel.FunzioniStampe.ConfigurazioneStampa In ConfigurazioneStampa

                            ' Archiving happens at most once per invoice, on the first
                            ' configuration set to ManualmenteDaStampa, SalvataggioEStampa or
                            ' DopoSalvataggio. Pre-invoices are never archived, so ChiaveDocumento
                            ' stays 0 for them.
                            If DocumentoArchiviato = False AndAlso ((ConfigurazioneDaStampa.AutoStampa = FunzioniStampe.EnumAutoStampa.ManualmenteDaStampa OrElse ConfigurazioneDaStampa.AutoStampa = FunzioniStampe.EnumAutoStampa.SalvataggioEStampa) OrElse ConfigurazioneDaStampa.AutoStampa = FunzioniStampe.EnumAutoStampa.DopoSalvataggio) Then

                                'Archiviazione del PDF (Fattura di Vendita) 
                                'qualora ne è prevista 
                                '--------------------------------------------
                                If Not Testata.PreFattura Then
                                    ' ArchiviaDocFatturaVendita writes to both databases within
                                    ' the invoice's two transactions and returns the new document
                                    ' key; 0 means failure.
                                    ChiaveDocumento = FunzioniFattureVendita.ArchiviaDocFatturaVendita(ConnessionePrincipale, TransazionePrincipale, ConnessioneArchivio, TransazioneArchivio, Testata.Chiave, Utility.DecryptData(FileFatturaVendita), False, False, "")
                                    If ChiaveDocumento = 0 Then
                                        Throw New Exception("er_ArchiviaDocFatturaVendita_" & Testata.Chiave)
                                    End If
                                    DocumentoArchiviato = True
                                End If
                                '------------------------------------------------------------

                            End If

                            'Inserisci in Documenti da stampare 
                            'Qualora la stampa sia prevista dopo il salvataggio o prima e dopo il salvataggio
                            '--------------------------------------------------------------------------------
                            If ConfigurazioneDaStampa.AutoStampa = FunzioniStampe.EnumAutoStampa.DopoSalvataggio OrElse ConfigurazioneDaStampa.AutoStampa = FunzioniStampe.EnumAutoStampa.SalvataggioEStampa Then
                                ' Mail is switched on by the same two modes as in the printed
                                ' branch.
                                InviaMail = True
                            End If

                            ' When the invoice was archived, the job references the document key.
                            ' Otherwise it carries the decrypted file path with key 0. For
                            ' example, a pre-invoice with ManualmenteDaStampa always takes the
                            ' file-path form.
                            If ConfigurazioneDaStampa.AutoStampa = FunzioniStampe.EnumAutoStampa.ManualmenteDaStampa OrElse ConfigurazioneDaStampa.AutoStampa = FunzioniStampe.EnumAutoStampa.SalvataggioEStampa Then

                                'Inserisci in Documenti da stampare PDF archiviato 
                                '-------------------------------------------------
                                If ChiaveDocumento > 0 Then
                                    If Not FunzioniStampe.InserisciDocumentoDaStampare(ConnessionePrincipale,                          _
                                                                                           TransazionePrincipale,                          _
                                                                                           "",                                             _
                                                                                           ConfigurazioneDaStampa.Stampante,               _
                                                                                           "",                                             _
                                                                                           ChiaveDocumento,                                _
                                                                                           FunzioniStampe.Tipologia.FatturaVendita,        _
                                                                                           1,                                              _
                                                                                           0,                                              _
                                                                                           ConfigurazioneDaStampa.Chiave,                  _
                                                                                           0,                                              _
                                                                                           0,                                              _
                                                                                           ConfigurazioneDaStampa.CodaStampa,              _
                                                                                           ConfigurazioneDaStampa.IncrementaEtich,         _
                                                                                           "") Then
                                        Throw New Exception("er_InserisciDocumentoDaStampare_Ftve_" & Testata.Chiave)

                                    End If
                                    'Inserisci in Documenti da stampare PDF NON archiviato 
                                    '-------------------------------------------------    
                                Else
                                    If Not FunzioniStampe.InserisciDocumentoDaStampare(ConnessionePrincipale,                          _
                                                                                           TransazionePrincipale,                          _
                                                                                           Utility.DecryptData(FileFatturaVendita),        _
                                                                                           ConfigurazioneDaStampa.Stampante,               _
                                                                                           "",                                             _
                                                                                           0,                                              _
                                                                                           FunzioniStampe.Tipologia.FatturaVendita,        _
                                                                                           1,                                              _
                                                                                           0,                                              _
                                                                                           ConfigurazioneDaStampa.Chiave,                  _
                                                                                           0,                                              _
                                                                                           0,                                              _
                                                                                           ConfigurazioneDaStampa.CodaStampa,              _
                                                                                           ConfigurazioneDaStampa.IncrementaEtich,         _
                                                                                           "") Then
                                        Throw New Exception("er_InserisciDocumentoDaStampare_Ftve_" & Testata.Chiave)
                                    End If
                                End If

                            ElseIf ConfigurazioneDaStampa.AutoStampa = FunzioniStampe.EnumAutoStampa.Modificato Then


                                '09/02/2011 - Aggiunta condizione per stampa manuale

                                'inserisci in documenti da stampa

                                If Not FunzioniStampe.InserisciDocumentoDaStampare(ConnessionePrincipale,                          _
                                                                                       TransazionePrincipale,                          _
                                                                                       Utility.DecryptData(FileFatturaVendita),        _
                                                                                       ConfigurazioneDaStampa.Stampante,               _
                                                                                       "",                                             _
                                                                                       0,                                              _
                                                                                       FunzioniStampe.Tipologia.FatturaVendita,        _
                                                                                       1,                                              _
                                                                                       0,                                              _
                                                                                       ConfigurazioneDaStampa.Chiave,                  _
                                                                                       0,                                              _
                                                                                       0,                                              _
                                                                                       ConfigurazioneDaStampa.CodaStampa,              _
                                                                                       ConfigurazioneDaStampa.IncrementaEtich,         _
                                                                                       "") Then

                                    Throw New Exception("er_InserisciDocumentoDaStampare_Ftve_" & Testata.Chiave)

                                End If


                            End If


                        Next

                        ' Since InviaMail was cleared at the start, it can only be True here
                        ' through DopoSalvataggio or SalvataggioEStampa. Both also archive a
                        ' non-pre-invoice, so ChiaveDocumento holds the archived key.
                        If Testata.PreFattura = False AndAlso InviaMail = True Then
                            If FunzioniInvioDocumenti.InserisciInDocumentiInAreaDiTransito(ConnessionePrincipale, TransazionePrincipale, ChiaveDocumento) = False Then
                                Throw New Exception("er_InserisciInDocumentiInAreaDiTransito_" & ChiaveDocumento)
                            End If
                        End If

                    Else

                        'ARCHIVIAZIONE PDF FATTURA 
                        '-------------------------
                        If Testata.PreFattura = False AndAlso ArchiviaPDF Then
                            ' Without configurations, the invoice is archived only if the request
                            ' asked for it, and InviaMail is handed to the archiving call instead
                            ' of using the transit area.
                            If FunzioniFattureVendita.ArchiviaDocFatturaVendita(ConnessionePrincipale, TransazionePrincipale, ConnessioneArchivio, TransazioneArchivio, Testata.Chiave, Utility.DecryptData(FileFatturaVendita), InviaMail, False, "") = 0 Then
                                Throw New Exception("er_ArchiviaDocFatturaVendita_" & Testata.Chiave)
                            End If


                        End If

                    End If

                    '---------------
                    'FINE PDF
                    '-----------------------------

                End If

                ' The principal transaction commits first, then the archive one. Each variable is
                ' cleared right after its commit so the catch block won't roll back a finished
                ' transaction.
                TransazionePrincipale.Commit()
                TransazionePrincipale = Nothing

                TransazioneArchivio.Commit()
                TransazioneArchivio = Nothing


            End While


            DataReader.Close()

            ' Connections are closed before the report is built, which needs none of them. The
            ' Finally block also closes any connection an exception left open.
            ConnessioneSecondariaAzienda.Close()
            ConnessionePrincipale.Close()
            ConnessioneArchivio.Close()


            ' When no invoice matched, the user goes back to the search page with the
            ' at_nessunafattura message.
            If ListaFatture.Count > 0 Then

                ' BloccoFatture merges the encrypted PDF paths, in list order, into one report and
                ' returns its location. An empty result aborts the batch.
                Dim ClasseBloccoFatture As BloccoFatture = New BloccoFatture(Me.Login, ListaParametri, ListaFunzioni, Server.MapPath("Applications\GestioneFattureVendita\Dictionary"))

                Dim UrlBloccoFatture As String = ClasseBloccoFatture.StampaReportPDF(ListaFatture)

                If If(UrlBloccoFatture, "").Trim() = "" Then
                    Throw New Exception("er_GeneraStampa")
                End If

                Dim ScriptOpenFatture As New HtmlControls.HtmlGenericControl("SCRIPT")
                ' The report location is encrypted again before it goes into the fileviewer query
                ' string. The script opens it as a PDF when the page renders.
                ScriptOpenFatture.InnerHtml = "window.open('fileviewer.aspx?file=" & Utility.CryptData(UrlBloccoFatture) & "&mime=pdf');"

                Me.Controls.Add(ScriptOpenFatture)

                ' The search page is rendered again with no message, and the popup script added
                ' above is kept.
                Me.VaiRicercaFattura("", "")

            Else

                Me.VaiRicercaFattura("at_nessunafattura", "")

            End If

        Catch ex As Exception

            Me.Utility.LogRecord(ex, Me.Login.Utente)

            ' The user always sees the generic er_generastampabloccofatture window. The specific
            ' er_ code reaches only the log.
            Dim Window As WebWindow.PWWindow = New WebWindow.PWWindow(Login, Language, ListaFunzioni, "er_generastampabloccofatture", Request, "", "", "", "", "", "")
            Me.Controls.Add(Window)

            ' Rollback runs after logging and showing the window. Only transactions still set,
            ' meaning started but not committed, are rolled back.
            If Not TransazionePrincipale Is Nothing Then
                TransazionePrincipale.Rollback()
            End If
            If Not TransazioneArchivio Is Nothing Then
                TransazioneArchivio.Rollback()
            End If

        Finally

            ' Runs on every path, so no connection stays open after a failure in the middle of the
            ' loop.
            If ConnessionePrincipale.State <> ConnectionState.Closed Then
                ConnessionePrincipale.Close()
            End If

            If ConnessioneArchivio.State <> ConnectionState.Closed Then
                ConnessioneArchivio.Close()
            End If

            If ConnessioneSecondariaAzienda.State <> ConnectionState.Closed Then
                ConnessioneSecondariaAzienda.Close()
            End If

        End Try


    End Sub

#End Region

#Region "Elenco Fatture"

    ''' <summary>
    ''' Strampa l'elenco delle fatture
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub StampaElencoFatture()

        Try

            ' Only valid dates and non-empty values are collected, trimmed and keyed by their
            ' request names. The prefattura key is always present, as 1 or 0.
            Dim ParametriRicerca As New Hashtable

            If Utility.IsDate(If(Request("datafatturada"), "").Trim()) Then
                ParametriRicerca.Add("datafatturada", If(Request("datafatturada"), "").Trim())
            End If

            If Utility.IsDate(If(Request("datafatturaa"), "").Trim()) Then
                ParametriRicerca.Add("datafatturaa", If(Request("datafatturaa"), "").Trim())
            End If

            If Utility.IsDate(If(Request("datacompetenzada"), "").Trim()) Then
                ParametriRicerca.Add("datacompetenzada", If(Request("datacompetenzada"), "").Trim())
            End If

            If Utility.IsDate(If(Request("datacompetenzaa"), "").Trim()) Then
                ParametriRicerca.Add("datacompetenzaa", If(Request("datacompetenzaa"), "").Trim())
            End If

            If If(Request("numeroda"), "").Trim() <> "" Then
                ParametriRicerca.Add("numeroda", If(Request("numeroda"), "").Trim())
            End If

            If If(Request("numeroa"), "").Trim() <> "" Then
                ParametriRicerca.Add("numeroa", If(Request("numeroa"), "").Trim())
            End If

            If If(Request("reportcausale"), "").Trim() <> "" Then
                ParametriRicerca.Add("reportcausale", If(Request("reportcausale"), "").Trim())
            End If

            If If(Request("findclieint"), "").Trim() <> "" Then
                ParametriRicerca.Add("findclieint", If(Request("findclieint"), "").Trim())
            End If

            If If(Request("findcliefatt"), "").Trim() <> "" Then
                ParametriRicerca.Add("findcliefatt", If(Request("findcliefatt"), "").Trim())
            End If

            If If(Request("findcliesped"), "").Trim() <> "" Then
                ParametriRicerca.Add("findcliesped", If(Request("findcliesped"), "").Trim())
            End If

            ' As in the batch print, any sezione other than prefatture selects regular invoices.
            If If(Request("sezione"), "").Trim() = "prefatture" Then
                ParametriRicerca.Add("prefattura", 1)
            Else
                ParametriRicerca.Add("prefattura", 0)
            End If

            Dim ModalitaStampa As String = ""

            ' The company parameter MODALITASTAMPA is used when present and not blank; otherwise
            ' the mode stays an empty string.
            If Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") Then
                If (Login.ParametriAziendali("MODALITASTAMPA") & "").trim <> "" Then
                    ModalitaStampa = (Login.ParametriAziendali("MODALITASTAMPA") & "").trim
                End If
            End If

            Dim ClasseElencoFatture As GestioneFattureVendita.StampaElencoFatture = New GestioneFattureVendita.StampaElencoFatture(Me.Login, Me.Language, Me.ListaParametri, Me.ListaFunzioniImpostazioniPegaso)

            ' GeneraStampa receives the filters and the mode and returns the report location.
            Dim Url As String = ClasseElencoFatture.GeneraStampa(ParametriRicerca, ModalitaStampa)

            ' The URL goes into the script exactly as returned, without CryptData. Nothing opens
            ' when the URL is empty.
            If (Url & "").Trim() <> "" Then
                Dim ScriptOpenFatture As New HtmlControls.HtmlGenericControl("SCRIPT")
                ScriptOpenFatture.InnerHtml = "window.open('fileviewer.aspx?file=" & Url & "&mime=pdf');"

                Me.Controls.Add(ScriptOpenFatture)
            End If

        Catch ex As Exception
            ' Errors are only logged. No message window is shown, so the user simply gets no
            ' report.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

#End Region

#End Region

#End Region

#End Region

#Region "Fatture Passive"

#End Region

#End Region

#End Region

#Region "Gestisci Pacchi"

#Region "Righe"

#Region "Imballi"

#Region "Windows"

    ''' <summary>
    ''' Genera Window Imballi di una riga fattura
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GeneraWindowImballiRiga()

        Try

            ' The window is bound to the container named by the container2 request value, and its
            ' title falls back to the key itself when the language table lacks it.
            Dim WindowImballiRiga As New WebWindow.WebWindow(Me.Login, "windowimballiriga", True, (Request("container2")))
            If Me.Language.ContainsKey("imballiriga") = True Then
                WindowImballiRiga.Title = Me.Language("imballiriga")
            Else
                WindowImballiRiga.Title = "imballiriga"
            End If

            ' The 900 by 450 size leaves room for the 320-pixel scroll table that the table
            ' builder adds.
            WindowImballiRiga.Width = 900
            WindowImballiRiga.Height = 450

            ' The body is built before the close action is set. Its errors are logged inside it,
            ' so the window still renders, possibly empty.
            Me.GeneraWindowImballiRiga_Tabella(WindowImballiRiga)

            ' The close URL carries the same app, page and chiaveriga, so the server closes
            ' packaging management for this same invoice line.
            Dim Url As String = "app=" & Request("app")

            Url &= "&page=" & Request("page")
            Url &= "&azione=chiudigestisciimballi"
            Url &= "&chiaveriga=" & Request("chiaveriga")

            Me.GeneraUrl(Url, False, False, True)

            ' The URL's GeneraUrl fragments run in the browser; the container is JavaScript-encoded
            ' because it sits inside a single-quoted literal of the inline script. Closing the
            ' window first releases its keyboard bindings, then posts chiudigestisciimballi for
            ' the same line.
            WindowImballiRiga.OnCloseWindow = "DeActivateActionKeyList('windowimballiriga');DeActivateFunctionKeyList('toolwindowimballiriga');AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(If(Request("container2"), "")) & "','POST');"

            Me.Controls.Add(WindowImballiRiga)

            ' The keyboard manager is bound to windowimballiriga, the list that the close script
            ' deactivates.
            Dim KeyboardManagerWindow As New ControlliGrafici.KeyboardManager(Me.Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction, "windowimballiriga")
            Me.Controls.Add(KeyboardManagerWindow)

            ' Container4 receives the reply of the toolbar's add button, which targets this
            ' control's ClientID followed by _Container4.
            Dim Container4 As System.Web.UI.HtmlControls.HtmlGenericControl = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)

            ' The same variable is reused to add a second empty target, Container5.
            Container4 = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container4.ID = "Container5"
            Me.Controls.Add(Container4)


        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
        End Try


    End Sub

#Region "Tabella"

#Region "ToolBar"

    ''' <summary>
    ''' Genera ToolBar Window Imballi Riga Tabella
    ''' </summary>
    ''' <param name="Window"></param>
    ''' <remarks></remarks>
    Private Sub GeneraWindowImballiRiga_Tabella_ToolBar(ByRef Window As WebWindow.WebWindow)

        Try

            ' The toolbar id toolwindowimballiriga is the function-key list that the window's
            ' close script deactivates.
            Dim ToolBar As ToolBar = New ToolBar(Me.Login, "toolwindowimballiriga", False, ToolBar.AttivaStutturaTastiFunzione.NonAttivare)

            Dim Titolo As String = ""

            ' When azione is visualizzaimballi, no add button is created and the toolbar is added
            ' empty.
            If If(Request("azione"), "") <> "visualizzaimballi" Then
                Dim Url As String = "app=" & Request("app")

                ' The add action posts inseriscigruppoimballi for the same invoice line, and its
                ' answer lands in Container4 through the F2 key or a click.
                Url &= "&page=" & Request("page")
                Url &= "&azione=inseriscigruppoimballi"
                Url &= "&chiaveriga=" & Request("chiaveriga")

                Me.GeneraUrl(Url, False, False, True)

                If Me.Language.ContainsKey("nuovogruppoimballi") = True Then
                    Titolo = Me.Language("nuovogruppoimballi")
                Else
                    Titolo = "nuovogruppoimballi"
                End If

                ' The URL's GeneraUrl fragments run in the browser.
                ToolBar.AddButton("AjaxExecute('" & Url & "','" & Me.ClientID & "_Container4','POST');", "ButtonAdd", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F2Key)
            End If

            Window.Controls.Add(ToolBar)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
        End Try


    End Sub

#End Region

#Region "Intestazione"

    ''' <summary>
    ''' Genera la descrizione della riga e dell'articolo
    ''' </summary>
    ''' <param name="Window"></param>
    ''' <param name="RigaFattura"></param>
    ''' <remarks></remarks>
    Private Sub GeneraWindowImballiRiga_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)

        Try

            ' A two-cell table: an 80-pixel cell with the box icon, and a text cell with the
            ' product and the ordered quantity. Labels fall back to their keys when the language
            ' table lacks them.
            Dim Tabella As New Table

            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3

            Dim Riga As New TableRow
            Dim Cella As TableCell
            Dim Immagine As HtmlGenericControl

            Cella = New TableCell
            Cella.Width = Unit.Pixel(80)
            Immagine = New HtmlGenericControl("DIV")
            Immagine.Attributes.Add("Class", "IconDiv Scatolone")
            Cella.Controls.Add(Immagine)

            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.CssClass = "BlueCell"

            If Me.Language.ContainsKey("imballiprodotto") = True Then
                Cella.Text = Me.Language("imballiprodotto")
            Else
                Cella.Text = "imballiprodotto"
            End If

            Cella.Text &= " " & RigaFattura.Prodotto
            Cella.Text &= "<br>"

            If Me.Language.ContainsKey("quantitaordine") = True Then
                Cella.Text &= Me.Language("quantitaordine")
            Else
                Cella.Text &= "quantitaordine"
            End If

            ' N0 formats the quantity in the current culture with no decimals and with group
            ' separators; for example, 1234.4 becomes 1,234 in English formatting.
            Cella.Text &= " " & RigaFattura.UnitaMisura & " " & RigaFattura.Quantita.ToString("N0")

            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)

            Window.Controls.Add(Tabella)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
        End Try


    End Sub

#End Region

#Region "Body"

    ''' <summary>
    ''' Genera la tabella degli imballi di una riga fattura
    ''' </summary>
    ''' <param name="Window"></param>
    ''' <remarks></remarks>
    Private Sub GeneraWindowImballiRiga_Tabella(ByRef Window As WebWindow.WebWindow)

        Dim Connessione As New OdbcConnection

        Try

            Connessione.ConnectionString = Me.Login.DBAziendaString
            Connessione.Open()

            ' The line key comes straight from the request, and only the external note is
            ' returned. A Chiave of zero or less throws, so nothing at all is added to the window.
            Dim RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura = FunzioniFattureVendita.RecuperaRigaFatturaVendita(Connessione, Request("chiaveriga"), False, FunzioniCommenti.ModalitaRestituzioneNota.SoloNotaEsterna)

            If RigaFattura.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaFatturaVendita")
            End If

            ' The add order sets the layout: toolbar first, then the line header, then the scroll
            ' table.
            GeneraWindowImballiRiga_Tabella_ToolBar(Window)
            GeneraWindowImballiRiga_Tabella_Intestazione(Window, RigaFattura)

            ' 320 pixels is the scroll area height inside the 450-pixel window; the table takes
            ' the window's width.
            Dim AltezzaTabella As Integer = 320

            Dim Tabella As ScrollTable = New ScrollTable(Me.Login, Me.ClientID, "scrollimballiriga", AltezzaTabella, True, Window.Width, True, True)
            Window.Controls.Add(Tabella)

            ' The body builder reads through the open connection, so it must run before the
            ' connection is closed below.
            Tabella.Header = GeneraWindowImballiRiga_Tabella_Header()
            Tabella.Body = GeneraWindowImballiRiga_Tabella_Body(Connessione, RigaFattura)

            Connessione.Close()

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
        Finally
            ' Closes the connection when an exception skipped the normal close.
            If Connessione.State <> ConnectionState.Closed Then
                Connessione.Close()
            End If
        End Try

    End Sub

#End Region

#End Region

#End Region

#End Region

#End Region

#End Region

#End Region


End Class
