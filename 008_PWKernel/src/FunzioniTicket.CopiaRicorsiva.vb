' Copies a ticket and then its derived tickets, recursively, inside the ODBC connections and
' transactions the caller passes in. The copy can be a plain duplicate, a recurring occurrence
' moved forward by a fixed interval, or a new version that replaces the original. For each ticket
' the code reads the source and inserts a new record with a new or versioned number. It then sets
' assignment, involved users and the first state, and copies attachments, detail rows with their
' per-language descriptions, and general and per-type additional parameters. Only after all that
' does it recurse into derived tickets, using the new key as their parent. The caller's
' dictionaries and lists are shared by the whole recursion, and a failure inside one call is
' logged and makes that call return -1.
Imports System.Web
Imports TelnoVan
Imports TelnoVan.Extensions
Imports System.Data.Odbc

Partial Public Class FunzioniTicket

    ''' <summary>
    ''' Returns the key of the new ticket, or -1 after logging an error. AssocVecchiNuovi (old key
    ''' to new key), NuoviTicket, VecchiTicket and the two attachment lists are filled in place and
    ''' passed unchanged to every recursive call, so after the top-level call they describe the
    ''' whole copied tree. SpostamentoGGDate moves planned dates by that many days. The recurrence
    ''' interval in ValueRicorsivo is added on top of that shift.
    ''' </summary>
    Private Function CopiaTicket(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer, ChiaveTicketPadreCopia As Integer, SpostamentoGGDate As Integer, CopiaAllegati As Boolean, CopiaAllegatiFigli As Boolean, MantieniUtenteAssegnato As Boolean, UtenteAssegnaCopiati As FunzioniPegasoWeb.StrutturaUtente, GruppoAssegnaCopiati As FunzioniPegasoWeb.StrutturaGruppo, CreaNuovaVersione As Boolean, ValueRicorsivo As FunzioniTicket.Ricorsivo, InsInAllestimento As Boolean, ByVal AssocVecchiNuovi As Dictionary(Of Integer, Integer), ByVal NuoviTicket As Dictionary(Of Integer, FunzioniTicket.Ticket), ByVal VecchiTicket As Dictionary(Of Integer, FunzioniTicket.Ticket), ByVal TicketCopiatiAllegati As List(Of Integer), ByVal TicketNonCopiatiAllegati As List(Of Integer), Optional ByVal UsaNuovaDescrizione As Boolean = False, Optional ByVal NuovaDescrizione As String = "", Optional ByVal NoteVersione As String = "", Optional CopiaAttivita As Boolean = True, Optional MantieniCoinvolti As Boolean = True, Optional ByVal ListaUtentiCoinvolti As String = "") As Integer

        'Usato nella copia ricorsiva. Molto simile a ApriTicket...

        'variabili x la gestione ricorsiva
        Dim iReturn As Integer

        ' Every exception raised below, including the explicit "er_..." ones, ends in the Catch.
        ' There it is logged and turned into -1, and no rollback is done here on the transactions
        ' that were passed in.
        Try

            ' The loaded source ticket is stored in VecchiTicket under its key straight away,
            ' before anything new is inserted.
            Dim VecchioTicket As FunzioniTicket.Ticket = RecuperaTicket(DBdata, DBdataTran, Chiave)

            ' A ticket key of zero or less is the signal that RecuperaTicket found nothing.
            If VecchioTicket.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTicket_" & Chiave)
            Else
                VecchiTicket(Chiave) = VecchioTicket
            End If

            'recupero e preparo i dati
            Dim GLTConfCodiceTKT As String = ""

            ' A new version keeps the source number and only changes its version suffix further
            ' down. Any other copy gets a new number from the numbering configuration of its
            ' Argomento and Tipo.
            If CreaNuovaVersione Then
                GLTConfCodiceTKT = VecchioTicket.Numero
            Else
                Dim funzConf As New PWKernel.FunzioniPegasoWeb(Me.Login)
                ' The configuration is read per Argomento and Tipo, so copies of different types
                ' can draw from different counters.
                Dim ConfCodiceTKT As ArrayList = RecuperaConfCodiceTicket(VecchioTicket.Argomento, VecchioTicket.Tipo)

                ' If any configuration entry has strTipo "PT", the code first tries to build the
                ' number from the parent ticket. It falls back to the counter for the current year
                ' only when that gives an empty string.
                If ConfCodiceTKT.Cast(Of FunzioniPegasoWeb.confCodici).Any(Function(C) C.strTipo = "PT") Then

                    GLTConfCodiceTKT = RecuperaNumeroBaseDaPadre(DBdata, DBdataTran, ConfCodiceTKT, VecchioTicket.Chiave)

                    If GLTConfCodiceTKT.IsEmpty Then
                        ' The current year is always used here, not the year of the source ticket.
                        GLTConfCodiceTKT = funzConf.calcolaNumDoc_Contatore(DBdata, DBdataTran, ConfCodiceTKT, DateTime.Now.Year, True)
                    End If

                Else
                    ' No "PT" entry in the configuration, so the number comes straight from the
                    ' counter for the current year.
                    GLTConfCodiceTKT = funzConf.calcolaNumDoc_Contatore(DBdata, DBdataTran, ConfCodiceTKT, DateTime.Now.Year, True)
                End If


            End If

            ' These start at zero, and zero is what reaches InserisciTicket when the source has no
            ' usable planned date or when no version is being created.
            Dim GLTDataPrevistaFine As Integer = 0
            Dim GLTDataPrevistaInizio As Integer = 0
            Dim GLTVersione As Integer = 0
            Dim GLTChiaveTickVers As Integer = 0

            If CreaNuovaVersione Then
                ' Worked example: a source numbered N with VersioneCopia 0 becomes N/1. A source
                ' numbered N/1 with VersioneCopia 1 becomes N/2, because everything after the last
                ' "/" is cut off before the new suffix is added.
                GLTVersione = VecchioTicket.VersioneCopia + 1
                If GLTVersione = 1 Then
                    'non ho ancora un parrocchetto. Provvedo ad inizializzarlo
                    GLTConfCodiceTKT = GLTConfCodiceTKT & "/" & GLTVersione
                Else
                    'sono già in fase di inizializzazione del numero versione
                    GLTConfCodiceTKT = GLTConfCodiceTKT.Substring(0, GLTConfCodiceTKT.LastIndexOf("/")) & "/" & GLTVersione
                End If
                ' The new version keeps a link to the ticket it replaces through this key.
                GLTChiaveTickVers = VecchioTicket.Chiave

            End If

            Dim GLTChiaveRicorsivo As Integer = 0

            ' Recurring copies remember the key of the ticket they were generated from. Other
            ' copies pass zero.
            If ValueRicorsivo <> 0 Then GLTChiaveRicorsivo = VecchioTicket.Chiave

            'date piano e ore previste
            If VecchioTicket.DataFinePrevista > 0 AndAlso Utility.IsDate(VecchioTicket.DataFinePrevista) Then
                ' The integer date is turned into text and parsed as yyyyMMdd. The shift is then
                ' applied, and the result is turned back into a yyyyMMdd integer. Shifting by 3
                ' days from the 30th of a 31-day month gives the 2nd of the next month.
                Dim DataFinePrev As Date = Date.ParseExact(VecchioTicket.DataFinePrevista, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())

                DataFinePrev = DataFinePrev.AddDays(SpostamentoGGDate)
                GLTDataPrevistaFine = Integer.Parse(DataFinePrev.ToString("yyyyMMdd"))
            End If
            ' Same steps as for the planned end date, applied to the planned start date.
            If VecchioTicket.DataInizioPrevista > 0 AndAlso Utility.IsDate(VecchioTicket.DataInizioPrevista) Then
                Dim DataInizioPrev As Date = Date.ParseExact(VecchioTicket.DataInizioPrevista, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())

                DataInizioPrev = DataInizioPrev.AddDays(SpostamentoGGDate)
                GLTDataPrevistaInizio = Integer.Parse(DataInizioPrev.ToString("yyyyMMdd"))
            End If


            'ricorsivo
            Dim FunzCal As New FunzioniCalendario(Me.Login)
            ' The shifted integer dates are parsed again so that the recurrence interval can be
            ' added to them as Date values.
            Dim GLTDataInizioPrev As Date = Nothing
            If GLTDataPrevistaInizio > 0 And Utility.IsDate(GLTDataPrevistaInizio) Then GLTDataInizioPrev = Date.ParseExact(GLTDataPrevistaInizio, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())

            Dim GLTDataFinePrev As Date = Nothing
            If GLTDataPrevistaFine > 0 And Utility.IsDate(GLTDataPrevistaFine) Then GLTDataFinePrev = Date.ParseExact(GLTDataPrevistaFine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())

            ' Only the five listed intervals change the dates. Any other non-zero ValueRicorsivo
            ' leaves them as they are after the day shift. AddMonths and AddYears clamp to the
            ' last valid day, so the 31st plus one month can land on the 30th.
            Select Case ValueRicorsivo

                Case FunzioniTicket.Ricorsivo.UnaSettimana
                    GLTDataInizioPrev = GLTDataInizioPrev.AddDays(7)
                    GLTDataFinePrev = GLTDataFinePrev.AddDays(7)
                Case FunzioniTicket.Ricorsivo.UnMese
                    GLTDataInizioPrev = GLTDataInizioPrev.AddMonths(1)
                    GLTDataFinePrev = GLTDataFinePrev.AddMonths(1)
                Case FunzioniTicket.Ricorsivo.TreMesi
                    GLTDataInizioPrev = GLTDataInizioPrev.AddMonths(3)
                    GLTDataFinePrev = GLTDataFinePrev.AddMonths(3)
                Case FunzioniTicket.Ricorsivo.SeiMesi
                    GLTDataInizioPrev = GLTDataInizioPrev.AddMonths(6)
                    GLTDataFinePrev = GLTDataFinePrev.AddMonths(6)
                Case FunzioniTicket.Ricorsivo.UnAnno
                    GLTDataInizioPrev = GLTDataInizioPrev.AddYears(1)
                    GLTDataFinePrev = GLTDataFinePrev.AddYears(1)

            End Select

            ' Dates are turned back into yyyyMMdd integers only when they are greater than
            ' Date.MinValue.
            Dim GLTDataInizioPrev2 As Integer = 0
            If GLTDataInizioPrev > Date.MinValue Then GLTDataInizioPrev2 = Integer.Parse(GLTDataInizioPrev.ToString("yyyyMMdd"))
            Dim GLTDataFinePrev2 As Integer = 0
            If GLTDataFinePrev > Date.MinValue Then GLTDataFinePrev2 = Integer.Parse(GLTDataFinePrev.ToString("yyyyMMdd"))

            ' Theoretical hours are carried over, while worked hours start again from zero on the
            ' copy.
            Dim OreTeoriche As Decimal = VecchioTicket.OreTeoriche
            Dim OreLavoro As Decimal = 0

            ' Only this call can use NuovaDescrizione. The recursive calls below keep the default
            ' of False, so derived tickets keep their own descriptions.
            Dim GLTDescrizione As String = If(UsaNuovaDescrizione, NuovaDescrizione, VecchioTicket.Descrizione)

            'creo ricorsivamente il nuovo ticket
            Dim iChiaveNuovoTicket As Integer = InserisciTicket(DBdata, DBdataTran,
                                              GLTConfCodiceTKT,
                                              VecchioTicket.Priorita,
                                               VecchioTicket.Argomento, VecchioTicket.Tipo,
                                               VecchioTicket.Oggetto,
                                               GLTDescrizione,
                                               VecchioTicket.Impianto, VecchioTicket.CodiceElemento, VecchioTicket.CodiceProdotto,
                                               0, VecchioTicket.Reparto, 0, False, ChiaveTicketPadreCopia, GLTDataFinePrev2, GLTDataInizioPrev2,
                                               VecchioTicket.OrdineCompletamento, GLTChiaveTickVers,
                                               GLTVersione, VecchioTicket.ListaGGLavorativiConfAlert, VecchioTicket.Ricorsivo, GLTChiaveRicorsivo,
                                               OreTeoriche, OreLavoro, VecchioTicket.Milestone, VecchioTicket.ConteggioOreManuale, VecchioTicket.TipoAvanzamento)


            ' The new key is recorded in AssocVecchiNuovi only after the insert has succeeded.
            If iChiaveNuovoTicket <= 0 Then
                Throw New Exception("er_CopiaTicket_InserisciTicket")
            Else
                AssocVecchiNuovi(Chiave) = iChiaveNuovoTicket
            End If

            ' The new record is read back so that values set by the insert, such as
            ' UtenteImmissione, can be used for assignment and involved users.
            Dim NuovoTicket As FunzioniTicket.Ticket = RecuperaTicket(DBdata, DBdataTran, iChiaveNuovoTicket)
            If NuovoTicket.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTicket_" & iChiaveNuovoTicket)
            Else
                NuoviTicket(NuovoTicket.Chiave) = NuovoTicket
            End If

            'valuto se assegnare a utente o a gruppo
            Dim UtenteAssegna As String = ""
            Dim GruppoAssegna As String = ""
            Dim UtentiCoinvolti As String = ""

            ' If the assignee is kept, an unassigned source ticket goes to the user who created
            ' the copy. Otherwise the supplied user and group are used. When both are given, the
            ' group code overwrites the user code in UtentiCoinvolti.
            If MantieniUtenteAssegnato Then
                If VecchioTicket.UtenteAssegnato <> "" Then UtenteAssegna = VecchioTicket.UtenteAssegnato Else UtenteAssegna = NuovoTicket.UtenteImmissione
            Else
                If UtenteAssegnaCopiati.Codice <> "" Then
                    UtenteAssegna = UtenteAssegnaCopiati.Codice
                    UtentiCoinvolti = UtenteAssegnaCopiati.Codice
                End If
                If GruppoAssegnaCopiati.Codice <> "" Then
                    GruppoAssegna = GruppoAssegnaCopiati.Codice
                    UtentiCoinvolti = GruppoAssegnaCopiati.Codice
                End If

            End If

            'GESTIONE COINVOLTI
            If CreaNuovaVersione OrElse ValueRicorsivo <> 0 Then
                ' New versions and recurring copies take over the source's involved users and
                ' ignore the list built just above.
                UtentiCoinvolti = VecchioTicket.UtentiCoinvolti
            Else
                ' For a plain copy with no supplied user or group, the creator of the copy is the
                ' only involved user.
                If UtentiCoinvolti.Trim = "" Then
                    UtentiCoinvolti = NuovoTicket.UtenteImmissione
                End If
            End If
            ' With MantieniCoinvolti False, the supplied list replaces whatever was worked out
            ' above.
            If Not MantieniCoinvolti Then
                UtentiCoinvolti = ListaUtentiCoinvolti
            End If
            If Not ListaUtentiCoinvolti.Contains(NuovoTicket.UtenteImmissione) Then UtentiCoinvolti &= "," & NuovoTicket.UtenteImmissione
            ' When nobody is assigned, UtenteAssegna is "" and nothing is appended.
            If UtenteAssegna <> "" AndAlso Not UtentiCoinvolti.Split(","c).Select(Function(u) u.Trim).Contains(UtenteAssegna) Then UtentiCoinvolti &= "," & UtenteAssegna
            ' Worked example: with UtentiCoinvolti empty and creator U, the appends above give
            ' ",U", and trimming the commas leaves "U" before the value is split into an array.
            UtentiCoinvolti = UtentiCoinvolti.Trim(",")

            ' A ticket inserted in preparation starts in the draft state of its type. Otherwise
            ' any assigned user or group gives the Assegnato state, and no assignee gives Nuovo.
            Dim Status As StatoPrj = Nothing
            If InsInAllestimento Then
                Status = StatoDefBozza(VecchioTicket.Argomento, VecchioTicket.Tipo)
            ElseIf UtenteAssegna <> "" OrElse GruppoAssegna <> "" Then
                Status = StatiDefTicket(VecchioTicket.Argomento, VecchioTicket.Tipo).Assegnato
            Else
                Status = StatiDefTicket(VecchioTicket.Argomento, VecchioTicket.Tipo).Nuovo
            End If


            ' The GestioneTicket parameter CODLINGUAATTIVITALINK, when present and not blank,
            ' replaces the login language for the dictionary used in activity texts.
            Dim DlgParams As Dictionary(Of String, String) = Utility.GetParameters("GestioneTicket")
            Dim Lingua As String = Me.Login.Lingua
            If DlgParams.ContainsKey("CODLINGUAATTIVITALINK") Then
                If (DlgParams.Item("CODLINGUAATTIVITALINK") IsNot Nothing) AndAlso ((DlgParams.Item("CODLINGUAATTIVITALINK")).Trim <> "") Then
                    Lingua = DlgParams.Item("CODLINGUAATTIVITALINK")
                End If
            End If

            ' langDict is loaded once and used both for the assignment below and for every
            ' activity inserted later in this call.
            Dim langDict As Dictionary(Of String, String) = Utility.GetDictionary(Lingua, (Me.Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary"), "application")

            ' Assignment, involved users and the first state are written in one call, and the
            ' involved users are passed as the comma-split array.
            If Not AssegnaECoinvolgiSuTicket(DBdata, DBdataTran, iChiaveNuovoTicket, UtenteAssegna, GruppoAssegna, UtentiCoinvolti.Split(","), Status, True, New String() {}, "", DlgParams, langDict) Then
                Throw New Exception("er_AssegnaTicket_" & iChiaveNuovoTicket)
            End If

            ' OldChiaveAllegNewAll maps each old attachment key, held as a string, to the key of
            ' its copy. Detail rows use it later to point at the new attachments.
            Dim CopiatoAllegato As Integer = 0
            Dim ListaChiaviAllegatiVecchiTicket As String = ""
            Dim ListaChiaviAllegatiNuovoTicket As String = ""
            Dim ListaVecchieChiAllegTicketNuovoAll As New Hashtable
            Dim OldChiaveAllegNewAll As New Hashtable

            Dim NumAllegatiVecchioTicket As Integer = 0

            ' When attachments are not copied the map stays empty, so every copied detail row gets
            ' an empty attachment list.
            If CopiaAllegati Then

                'copio gli allegati del ticket.
                Dim AllegatiTicket As ArrayList = RecuperaAllegatiTicket(DBdata, DBdataTran, VecchioTicket.Chiave)

                Dim DocProp As FunzioniDocumentale.DocumentProperty = Nothing
                Dim FunzDoc As New FunzioniDocumentale(Me.Login)

                For Each AllegatoTicket As FunzioniTicket.AllegatoTicket In AllegatiTicket
                    ' Each attachment is copied onto the new ticket. One failure stops the whole
                    ' copy, because the exception sends control to the Catch.
                    CopiatoAllegato = CopiaAllegatoTicket(DBdata, DBdataTran, AllegatoTicket.Chiave, iChiaveNuovoTicket)

                    If CopiatoAllegato <= 0 Then
                        Throw New Exception("er_CopiaAllegatoTicket_" & AllegatoTicket.Chiave)
                    Else
                        OldChiaveAllegNewAll.Add(CStr(AllegatoTicket.Chiave), CopiatoAllegato)
                    End If
                Next

                ' These lists record which source tickets had their attachments copied and which
                ' did not, across the whole recursion.
                TicketCopiatiAllegati.Add(VecchioTicket.Chiave)

            Else
                TicketNonCopiatiAllegati.Add(VecchioTicket.Chiave)
            End If

            'ora provvedo a creare per prima cosa i dettagli come sono adesso...


            Dim SingolaRigaVarchar As String = ""
            ' Detail rows are read from dt_ticket_dett for the source ticket and recreated with
            ' their original order.
            Dim ArrayRighe As ArrayList = RecuperaListaDettagli(DBdata, DBdataTran, "dt_ticket_dett", VecchioTicket.Chiave)

            Dim ChiaveRigaNuovoDettaglio As Integer = 0

            ' For each detail row, the old attachment keys are mapped to new ones. The row is
            ' inserted, and then its per-language descriptions are copied under the new detail
            ' key.
            For Each RigaDett As FunzioniTicket.Dettaglio In ArrayRighe

                'provvedo dunque a creare la giusta combinazione di chiavi allegati per il dettaglio attuale
                SingolaRigaVarchar = ""

                'recupero le chiavi allegati del dettaglio del ticket vecchio
                Dim ArrChiaveAllegato As String() = RigaDett.ChiaviAllegati.Split(",")

                ' Worked example: a row listing "5,7" with only 5 mapped to 12 becomes "12". Keys
                ' that are blank, zero or missing from the map are dropped. Text that is not a
                ' number makes Integer.Parse throw, and the copy ends in the Catch.
                For Each ChiaveAllegato As String In ArrChiaveAllegato
                    If Not (ChiaveAllegato Is Nothing OrElse ChiaveAllegato.Trim = "") Then
                        If Integer.Parse(ChiaveAllegato.Trim) > 0 Then
                            If OldChiaveAllegNewAll.ContainsKey(ChiaveAllegato.Trim) Then
                                SingolaRigaVarchar &= OldChiaveAllegNewAll.Item(ChiaveAllegato.Trim) & ","
                            End If
                        End If
                    End If
                Next

                ' Removes the trailing comma left by the loop, so "12," becomes "12".
                SingolaRigaVarchar = SingolaRigaVarchar.TrimEnd(",")


                'inserisco il record del dettaglio attuale
                ChiaveRigaNuovoDettaglio = InserisciDettaglio(DBdata, DBdataTran, "dt_ticket_dett", iChiaveNuovoTicket, RigaDett.Ordine, SingolaRigaVarchar)

                If ChiaveRigaNuovoDettaglio <= 0 Then
                    Throw New Exception("er_InserisciDettaglio_" & iChiaveNuovoTicket)
                Else
                    Dim DescrizioniDettaglio As ArrayList
                    ' Descriptions are read using the old detail key.
                    DescrizioniDettaglio = RecuperaListaDescrizioneLingueDettaglio(DBdata, DBdataTran, "dt_ticket_dett", RigaDett.Chiave)
                    Dim DescrizioniDettaglioOut As New ArrayList

                    Dim DescrizioneDettaglio As FunzioniTicket.DescrizioneDettaglio


                    ' Each description gets a new object with the new detail key, so the rows
                    ' already read are not reused for the insert.
                    For Each DescrizioneDettaglioIN As FunzioniTicket.DescrizioneDettaglio In DescrizioniDettaglio
                        DescrizioneDettaglio = New FunzioniTicket.DescrizioneDettaglio
                        DescrizioneDettaglio.Titolo = DescrizioneDettaglioIN.Titolo
                        DescrizioneDettaglio.Descrizione = DescrizioneDettaglioIN.Descrizione
                        DescrizioneDettaglio.Lingua = DescrizioneDettaglioIN.Lingua
                        DescrizioneDettaglio.ChiaveDettaglio = ChiaveRigaNuovoDettaglio
                        DescrizioniDettaglioOut.Add(DescrizioneDettaglio)
                    Next

                    ' All language descriptions of one detail row are inserted in a single call.
                    Dim keySavedDettaglio As Integer = InserisciDescrizioneDettaglio(DBdata, DBdataTran, "dt_ticket_dett", DescrizioniDettaglioOut)

                    If keySavedDettaglio <= 0 Then
                        Throw New Exception("er_InserisciDescrizioneDettaglio_" & ChiaveRigaNuovoDettaglio)
                    End If

                End If
            Next

            'PARAMETRI AGGIUNTIVI
            Dim ListaParaAgg As List(Of ParametroAggiuntivoTicket) = RecuperaListaParametriAggGenTicket(Chiave)

            ' A Nothing result, rather than an empty list, is treated as a read failure. An empty
            ' list simply copies no general parameters.
            If ListaParaAgg Is Nothing Then
                Throw New Exception("er_RecuperaListaParametriAggPadriModello_" & Chiave)
            End If

            ' Each general additional parameter is copied onto the new ticket key.
            For Each ParaAgg As FunzioniTicket.ParametroAggiuntivoTicket In ListaParaAgg
                If CopiaParametroAggTicket(DBdata, DBdataTran, iChiaveNuovoTicket, ParaAgg) <= 0 Then
                    Throw New Exception("er_CopiaParametroAggTicket_" & iChiaveNuovoTicket & "_" & ParaAgg.Chiave)
                End If
            Next

            ' Per-type additional parameters live in a table named after the ticket type. They are
            ' copied only if that table exists in the data database.
            Dim NomeTabellaParamAggTipologia As String = "dt_ticket_pa_" & VecchioTicket.Tipo
            If Utility.DoesTableExists(DBdata, DBdataTran, NomeTabellaParamAggTipologia) Then
                Dim FunzParamAgg As New PWKernel.FunzioniParametriAggiuntivi(Me.Login)
                Dim ListaConfParamAgg As New ArrayList
                ' The field configuration is read once. It is then applied to every stored value
                ' row of the source ticket.
                Dim ListaConfParamAggTipologia As ArrayList = FunzParamAgg.RecuperaListaConfigurazioneParametriAggDiTabella(DBdata, DBdataTran, NomeTabellaParamAggTipologia, True)
                ' The DITTA flag UsaDittaNuovo is passed to this read and to the insert below.
                Dim ListaValoriParamAggTipologia As ArrayList = FunzParamAgg.RecuperaListaCampoValoreParametri(DBdata, DBdataTran, NomeTabellaParamAggTipologia, PWKernel.FunzioniParametriAggiuntivi.keyType.chiave, VecchioTicket.Chiave, UsaDittaNuovo)
                If ListaValoriParamAggTipologia Is Nothing Then
                    Throw New Exception("er_RecuperaListaCampoValoreParametri_" & NomeTabellaParamAggTipologia & "_" & Chiave)
                End If

                Dim Valore As Object = Nothing
                ' Each value row becomes its own list of SingoloParametro and its own insert under
                ' the new ticket key.
                For Each RigaVal As Hashtable In ListaValoriParamAggTipologia
                    ListaConfParamAgg = New ArrayList
                    For Each RigaConf As FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg In ListaConfParamAggTipologia
                        Dim ParamAgg As New FunzioniParametriAggiuntivi.SingoloParametro
                        ParamAgg.Campo = RigaConf.Campo
                        ParamAgg.Tipo = RigaConf.Tipo

                        Valore = RigaVal.Item(RigaConf.Campo)
                        Select Case ParamAgg.Tipo
                            ' For type codes "d" and "i", a blank value is stored as 0.
                            Case "d", "i"
                                If Valore.ToString.Trim = "" Then Valore = 0
                            Case "dt"
                                ' For "dt", a blank value or one that is not a date is stored as
                                ' 0.
                                If Valore.ToString.Trim = "" OrElse Not Utility.IsDate(Valore.ToString) Then Valore = 0
                            ' A "vl" field yields two parameters: the field itself, added here,
                            ' and its companion field with the _VALUTA suffix, added by the shared
                            ' lines after the Select.
                            Case "vl"
                                If Valore.ToString.Trim = "" Then Valore = 0
                                ParamAgg.Valore = Valore
                                ParamAgg.Lunghezza = RigaConf.Lunghezza
                                ListaConfParamAgg.Add(ParamAgg)

                                'Valore valuta
                                ParamAgg = New FunzioniParametriAggiuntivi.SingoloParametro
                                ParamAgg.Campo = RigaConf.Campo & "_VALUTA"
                                ParamAgg.Tipo = RigaConf.Tipo
                                ' The _VALUTA value is taken as it is, without the blank-to-zero
                                ' step used for the main field.
                                Valore = RigaVal.Item(RigaConf.Campo & "_VALUTA")
                        End Select

                        ParamAgg.Valore = Valore
                        ParamAgg.Lunghezza = RigaConf.Lunghezza
                        ListaConfParamAgg.Add(ParamAgg)
                    Next
                    If Not FunzParamAgg.InserisciParametriAgg(DBdata, DBdataTran, NomeTabellaParamAggTipologia, PWKernel.FunzioniParametriAggiuntivi.keyType.chiave, iChiaveNuovoTicket, ListaConfParamAgg, UsaDittaNuovo) Then
                        ' The message names the source ticket and the NUMRIGAVALORE of the row
                        ' that failed. Appending "" turns a missing value into an empty string.
                        Throw New Exception("er_InserisciParametriAggCopiaTicket_Korigine_" & VecchioTicket.Chiave & "_NUMRIGAVALORE_" & (RigaVal.Item("NUMRIGAVALORE") & "").Trim)
                    End If
                Next
            End If


            'istruzioni ricorsive di creazione nuovo ticket a partire da ticket genitore
            Dim ListaTicket As List(Of FunzioniTicket.Ticket) = RecuperaListaTicketDerivati(DBdata, DBdataTran, VecchioTicket.Chiave, False, False)
            ' Derived tickets of the source are copied one by one under the new ticket, and each
            ' one recurses into its own derived tickets.
            For Each TKT As FunzioniTicket.Ticket In ListaTicket

                ' In a recurring copy, only derived tickets with the same Ricorsivo value are
                ' followed. The others, and their subtrees, are skipped.
                If ValueRicorsivo <> 0 AndAlso ValueRicorsivo <> TKT.Ricorsivo Then
                    Continue For
                End If

                'verificare la tipologia del tipo padre... se è un approval e in approvazione devo saltare la sua copia...
                Dim Tipo As FunzioniTicket.Tipologia = RecuperaTipologia(DBdata, DBdataTran, TKT.Tipo)
                ' An approval-type derived ticket with any activity whose TipoRiferimento is
                ' non-zero counts as in approval. It is not copied, and neither is its subtree.
                Dim InApprovazione As Boolean = False
                If IsApproval(Tipo.Categoria) Then

                    Dim Attivita_Rif As ArrayList = RecuperaListaAttivitaTicket(DBdata, DBdataTran, TKT.Chiave)
                    For Each AttivitaPrj As AttivitaTicket In Attivita_Rif
                        If AttivitaPrj.TipoRiferimento Then
                            InApprovazione = True
                            Exit For
                        End If
                    Next

                    If InApprovazione Then
                        Continue For
                    End If

                End If

                ' The recursive call passes the new key as parent and CopiaAllegatiFigli for both
                ' attachment flags. It leaves every optional argument at its default, so derived
                ' tickets keep their descriptions, copy their activities when versioned, and keep
                ' their involved users.
                If TKT.Chiave > 0 Then
                    CopiaTicket(DBSys, DBSysTran, DBdata, DBdataTran, TKT.Chiave, iChiaveNuovoTicket, SpostamentoGGDate, CopiaAllegatiFigli, CopiaAllegatiFigli, MantieniUtenteAssegnato, UtenteAssegnaCopiati, GruppoAssegnaCopiati, CreaNuovaVersione, ValueRicorsivo, InsInAllestimento, AssocVecchiNuovi, NuoviTicket, VecchiTicket, TicketCopiatiAllegati, TicketNonCopiatiAllegati)
                End If

            Next

            ' Versioning runs after the recursion, so derived tickets are versioned and closed
            ' before their parent.
            If CreaNuovaVersione Then


                ' Each activity of the old ticket is recreated on the new version and then
                ' annulled on the old one. Its variations are recreated as children of the new
                ' activity through KeyAttivitaUltimo.
                If CopiaAttivita Then

                    'sfrutto le mie funzioni...
                    'devo catapultare le attività del ticket che sto per annullare/obsoletare

                    Dim AttivTicketVecchio As ArrayList = RecuperaListaAttivitaTicket(DBdata, DBdataTran, VecchioTicket.Chiave)
                    ' KeyAttivitaUltimo holds the key of the activity just copied, so the
                    ' variations copied below hang off the right parent.
                    Dim KeyAttivitaUltimo As Integer
                    For Each AttivitaTicket As FunzioniTicket.AttivitaTicket In AttivTicketVecchio

                        'inserisco questa attività nel ticket nuovo.
                        'poi chiudo attività vecchia e le sue variazioni.
                        KeyAttivitaUltimo = InserisciAttivitaTicket(DBdata, DBdataTran,
                            NuovoTicket.Chiave,
                            AttivitaTicket.Utente,
                            AttivitaTicket.Data,
                            AttivitaTicket.Nota,
                            AttivitaTicket.Tipo,
                            AttivitaTicket.UtenteAssegnatoOrigine,
                            AttivitaTicket.UtenteAssegnato,
                            AttivitaTicket.GruppoAssegnato,
                            AttivitaTicket.StatoTicketOrigine,
                            AttivitaTicket.StatoTicket,
                            AttivitaTicket.Avanzamento,
                            AttivitaTicket.Esito,
                            langDict,
                            AttivitaTicket.TipoRiferimento,
                            AttivitaTicket.ChiaveTestataRiferimento,
                            AttivitaTicket.ChiaveRigaRiferimento,
                            0,
                            AttivitaTicket.PrioritaOrigine,
                            AttivitaTicket.Priorita,
                            FunzioniTicket.approvazioneProject.inAttesa,
                            Nothing)

                        ' A key of zero or less from InserisciAttivitaTicket is treated as
                        ' failure.
                        If KeyAttivitaUltimo <= 0 Then Throw New Exception("er_InserisciAttivita_" & NuovoTicket.Chiave)

                        ' AnnullaAttivita counts as successful only when it returns an empty
                        ' string. Any other text raises an error.
                        If Not AnnullaAttivita(DBdata, DBdataTran, AttivitaTicket.Chiave) = "" Then
                            Throw New Exception("er_AnnullaAttivita_" & AttivitaTicket.Chiave)
                        End If

                        'SetNuoveAssociazioni
                        Select Case AttivitaTicket.TipoRiferimento

                            ' Records linked to a moved activity are re-pointed to the new ticket.
                            ' The update is filtered by the record key and, when UsaDittaNuovo is
                            ' set, by the current company or an empty DITTA. Any result from
                            ' SetFlag other than 1 is treated as failure.
                            Case FunzioniTicket.TipoRiferimentoAttivita.Pratica

                                Dim WhereCond As New Specialized.StringCollection
                                WhereCond.Add("CHIAVE=" & AttivitaTicket.ChiaveTestataRiferimento)
                                If UsaDittaNuovo Then WhereCond.Add("(DITTA='" & Me.Login.Azienda & "' OR DITTA='')")
                                If Not Utility.SetFlag(DBdata, DBdataTran, "dt_cespiti_prat", iChiaveNuovoTicket, "CHIAVETICKET", WhereCond) = 1 Then
                                    Throw New Exception("er_SetNewRifTicket_Pratica_" & AttivitaTicket.ChiaveTestataRiferimento)
                                End If

                            ' Same re-pointing as for Pratica, applied to dt_attr_coman.
                            Case FunzioniTicket.TipoRiferimentoAttivita.ControlloManutenzione

                                Dim WhereCond As New Specialized.StringCollection
                                WhereCond.Add("CHIAVE=" & AttivitaTicket.ChiaveTestataRiferimento)
                                If UsaDittaNuovo Then WhereCond.Add("(DITTA='" & Me.Login.Azienda & "' OR DITTA='')")
                                If Not Utility.SetFlag(DBdata, DBdataTran, "dt_attr_coman", iChiaveNuovoTicket, "CHIAVETICKET", WhereCond) = 1 Then
                                    Throw New Exception("er_SetNewRifTicket_ControlloManutenzione_" & AttivitaTicket.ChiaveTestataRiferimento)
                                End If

                        End Select

                        'copio anche le variazioni attività
                        Dim ListaVariazioniAttivita As ArrayList = RecuperaListaVariazioniAttivitaTicket(DBdata, DBdataTran, AttivitaTicket.Chiave, False)
                        ' Variations are copied with the new parent activity key, then annulled on
                        ' the old ticket with the same empty-string success rule.
                        For Each AttivitaVar As FunzioniTicket.AttivitaTicket In ListaVariazioniAttivita

                            If InserisciAttivitaTicket(DBdata, DBdataTran,
                                                       NuovoTicket.Chiave,
                                                       AttivitaVar.Utente,
                                                       AttivitaVar.Data,
                                                       AttivitaVar.Nota,
                                                       AttivitaVar.Tipo,
                                                       AttivitaVar.UtenteAssegnatoOrigine,
                                                       AttivitaVar.UtenteAssegnato,
                                                       AttivitaVar.GruppoAssegnato,
                                                       AttivitaVar.StatoTicketOrigine,
                                                       AttivitaVar.StatoTicket,
                                                       AttivitaVar.Avanzamento,
                                                       AttivitaVar.Esito,
                                                       langDict,
                                                       AttivitaVar.TipoRiferimento,
                                                       AttivitaVar.ChiaveTestataRiferimento,
                                                       AttivitaVar.ChiaveRigaRiferimento,
                                                       KeyAttivitaUltimo,
                                                       AttivitaVar.PrioritaOrigine,
                                                       AttivitaVar.Priorita,
                                                       FunzioniTicket.approvazioneProject.inAttesa,
                                                       Nothing) <= 0 Then

                                Throw New Exception("er_InserisciAttivita_" & NuovoTicket.Chiave)

                            End If

                            If Not AnnullaAttivita(DBdata, DBdataTran, AttivitaVar.Chiave) = "" Then
                                Throw New Exception("er_AnnullaAttivita_" & AttivitaVar.Chiave)
                            End If

                        Next

                    Next

                End If

                'obsoleto il ticket attuale
                Dim SKNote As String = ""
                ' Blank or missing notes leave SKNote empty for the versioning activity.
                If (NoteVersione Is Nothing OrElse NoteVersione.Trim = "") Then

                Else
                    SKNote = NoteVersione
                End If

                ' The old ticket gets a VersionaturaProject activity that moves it to Chiuso and
                ' points to the new ticket through its Ticket reference. After that its state is
                ' changed and it is annulled, in that order.
                If (InserisciAttivitaTicket(DBdata, DBdataTran, VecchioTicket.Chiave, Me.Login.Utente,
                                            DateTime.Now, SKNote, FunzioniTicket.TipoAttivita.VersionaturaProject,
                                            VecchioTicket.UtenteAssegnato, VecchioTicket.UtenteAssegnato, VecchioTicket.GruppoAssegnato,
                                            VecchioTicket.StatoTicket, StatiDefTicket(VecchioTicket.Argomento, VecchioTicket.Tipo).Chiuso,
                                            VecchioTicket.Avanzamento, FunzioniTicket.Esito.NessunEsito, langDict,
                                            FunzioniTicket.TipoRiferimentoAttivita.Ticket,
                                            iChiaveNuovoTicket,
                                            0,
                                            0,
                                            VecchioTicket.Priorita,
                                            VecchioTicket.Priorita,
                                            FunzioniTicket.approvazioneProject.inAttesa,
                                            Nothing) <= 0) Then
                    Throw New Exception("er_InserisciAttivita_" & VecchioTicket.Chiave)
                End If

                ' The state change keeps the old ticket's progress and progress type while setting
                ' the Chiuso state of its type.
                If CambiaStatoTicket(DBdata, DBdataTran, VecchioTicket.Chiave, StatiDefTicket(VecchioTicket.Argomento, VecchioTicket.Tipo).Chiuso, VecchioTicket.Avanzamento, VecchioTicket.TipoAvanzamento) <= 0 Then
                    Throw New Exception("er_ChiudiTicket_" & VecchioTicket.Chiave)
                End If

                ' As with activities, AnnullaTicket counts as successful only when it returns an
                ' empty string.
                If Not AnnullaTicket(DBdata, DBdataTran, VecchioTicket.Chiave) = "" Then
                    Throw New Exception("er_AnnullaTicket_" & VecchioTicket.Chiave)
                End If


            End If

            ' The normal path returns the new key directly. iReturn is reached only through the
            ' Catch.
            Return iChiaveNuovoTicket

        Catch ex As Exception
            ' The exception is logged with the current user. The method then returns -1 instead of
            ' throwing, so a failing recursive call does not stop its parent on its own.
            Utility.LogRecord(ex, Me.Login.Utente)
            iReturn = -1
        End Try

        Return iReturn

    End Function

End Class
