' Creates one ticket from a node of a template tree and then recursively creates a ticket for each
' child node, linking every child to its parent through KTicketOri. For each node the method works
' out dates and planned hours, resolves the additional parameters, computes the ticket number,
' inserts the ticket and then handles saved parameters, user assignment, the number counter and
' the per-type parameter table. HashPA and AssModelliTicket are the same dictionaries at every
' recursion level. Each child gets its own copy of the parent's parameter dictionaries. All writes
' go through the caller's DBDataTran, and no commit or rollback happens here.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web

Partial Public Class FunzioniTicket

    ''' <summary>
    ''' Returns the key of the new ticket, or -1 after logging if this node or any node below it
    ''' fails. DataInizio and DataFine are yyyyMMdd integers, and children receive 0 for both so
    ''' that their dates come from the parent's dates. HashObjPAPadri and HashValoriPAPadri are
    ''' changed in place for this node, while AssModelliTicket collects a template-node to
    ''' ticket-key mapping for the whole tree.
    ''' </summary>
    Private Function CreaTicketDaModello(ByRef DBDataRead As Odbc.OdbcConnection, ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction,
                                               Attuale As AlberoModelliTicketCreazione, DataInizio As Integer, DataFine As Integer,
                                               Priorita As Priorita, ForzaPriorita As Boolean, UtentiCoinvolti As IEnumerable(Of String),
                                               Entita As String, CodProdotto As String, CodReparto As String, CodImpianto As String, CodLotto As Integer,
                                               ForzaRiferimentiSuFigli As Boolean, DatiAlbero As List(Of AlberoModelliTicketCreazione),
                                               HashPA As Dictionary(Of String, Object), HashObjPAPadri As Dictionary(Of String, Object), HashValoriPAPadri As Dictionary(Of String, String),
                                               TutteConfParam As List(Of ParametroAggiuntivoTicketSave), AssModelliTicket As Dictionary(Of String, Integer),
                                               Optional KTicketOri As Integer = 0,
                                               Optional DataInizioPrevistaPadre As DateTime = Nothing, Optional DataFinePrevistaPadre As DateTime = Nothing,
                                               Optional DescPrj As String = Nothing) As Integer
        Dim KPadre As Integer
        ' This second connection is used only for stringifying parameter values. It is opened
        ' before the parameter loop, closed after it, and closed again in Finally if an exception
        ' left it open.
        Dim DBDataPA As New Odbc.OdbcConnection
        Try
            DBDataPA.ConnectionString = Login.DBString
            Dim FunzNewsLetter As New FunzioniPegasoWeb(Login)
            Dim FunzioniCalendario As New FunzioniCalendario(Login)
            Dim CodContatore As String = CodContatoreTicket
            ' The numbering configuration depends on the template's argument and type, and it is
            ' reused both to compute the number and to update the counter later.
            Dim TipNumDoc As ArrayList = RecuperaConfCodiceTicket(DBData, DBDataTran, Attuale.ObjModello.Argomento, Attuale.ObjModello.Tipo)
            Dim DtInizioImpostata As DateTime = Nothing
            Dim DtFineImpostata As DateTime = Nothing
            Dim DtInizioCalcolata As DateTime = Nothing
            Dim DtFineCalcolata As DateTime = Nothing
            ' Each date is parsed only when the integer passes Utility.IsDate, so a 0 passed for
            ' children leaves the calculated date as Nothing.
            If Utility.IsDate(DataInizio) Then
                DtInizioCalcolata = Date.ParseExact(DataInizio, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
            End If
            If Utility.IsDate(DataFine) Then
                DtFineCalcolata = Date.ParseExact(DataFine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
            End If
            ' DtInizioImpostata and DtFineImpostata get values only through this call, which also
            ' receives the parent's planned dates. A False result throws, which ends in the catch
            ' and returns -1.
            If Not CalcolaDateInizioFineTicketDaModello(DBDataRead, DBData, DBDataTran, Attuale.ObjModello, DtInizioCalcolata, DtFineCalcolata, DtInizioImpostata, DtFineImpostata, DataInizioPrevistaPadre, DataFinePrevistaPadre) Then _
            Throw New Exception("er_CalcolaDateInizioFineTicketDaModello_" & Attuale.ObjModello.Chiave)
            Dim TipoTicket As Tipologia = RecuperaTipologia(DBDataRead, Attuale.ObjModello.Tipo)
            If String.IsNullOrWhiteSpace(TipoTicket.Codice) Then _
            Throw New Exception("er_RecuperaTipologia_" & Attuale.ObjModello.Tipo)
            Dim Hpianificata As Decimal = Attuale.ObjModello.OreTeoriche
            ' Comparing with Nothing means both dates are later than DateTime.MinValue. Only then
            ' is the template's theoretical hours value replaced. With a non-negative daily load,
            ' working days times minutes are divided by 60, so 5 days at 480 minutes give 40
            ' hours. The end date is moved forward one day when passed to the day count. A
            ' negative daily load uses the calendar's working hours instead.
            If DtInizioImpostata > Nothing AndAlso DtFineImpostata > Nothing Then
                If TipoTicket.MinutiCaricoGiornaliero >= 0 Then
                    Hpianificata = CDec(CDbl((FunzioniCalendario.RecuperaGGlavorativiTraDate(DtInizioImpostata, DtFineImpostata.AddDays(1)) * TipoTicket.MinutiCaricoGiornaliero) / 60))
                Else
                    Hpianificata = FunzioniCalendario.RecuperaHHLavorativeTraDate(DtInizioImpostata, DtFineImpostata, False)
                End If
            End If
            ' A value of 0 is passed to InserisciTicket when a date is unset.
            Dim iDataInizio As Integer = 0
            Dim iDataFine As Integer = 0
            If DtInizioImpostata <> Nothing Then
                iDataInizio = CInt(DtInizioImpostata.ToString("yyyyMMdd"))
            End If
            If DtFineImpostata <> Nothing Then
                iDataFine = CInt(DtFineImpostata.ToString("yyyyMMdd"))
            End If

            DBDataPA.Open()
            Dim FunzParAgg As New FunzioniParametriAggiuntivi(Login)
            ' Only the parameters of the template's main configuration are resolved below. The
            ' combined list also includes the CHK configuration and is used only to compute the
            ' ticket number.
            Dim ConfParamAgg As List(Of ParametroAggiuntivoTicketSave) = TutteConfParam.Where(Function(P) P.CodiceConf = Attuale.ObjModello.CnsParametroAgg).ToList
            Dim ConfParamComb As New List(Of ParametroAggiuntivoTicketSave)(ConfParamAgg)
            ConfParamComb.AddRange(TutteConfParam.Where(Function(P) P.CodiceConf = Attuale.ObjModello.CnsParametroAggCHK))
            '-- Impostazione dei parametri aggiuntivi
            Dim HashValoriPA As New Dictionary(Of String, String)
            ' Each parameter value is taken from the ancestors' objects keyed by Nome_CodiceConf,
            ' then from HashPA keyed by this node and field, and otherwise it is either a
            ' mandatory-parameter error or an empty string. The resulting text is written to both
            ' HashValoriPA and HashValoriPAPadri under Nome.
            For Each ConfigurazioneParamAgg As ParametroAggiuntivoTicketSave In ConfParamAgg
                If HashObjPAPadri.ContainsKey(ConfigurazioneParamAgg.Nome & "_" & ConfigurazioneParamAgg.CodiceConf) Then
                    ' The flag tells Stringify whether the configured conditions contain the {D}
                    ' marker.
                    HashValoriPA.Add(ConfigurazioneParamAgg.Nome, FunzParAgg.Stringify(DBDataRead, DBDataPA, ConfigurazioneParamAgg.Conf, HashObjPAPadri(ConfigurazioneParamAgg.Nome & "_" & ConfigurazioneParamAgg.CodiceConf), ConfigurazioneParamAgg.Conf.Condizioni.Contains("{D}"), 2, False))
                Else
                    Dim ParSing As New FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg
                    ParSing.NomeTabella = Attuale.IDUnico
                    ParSing.Campo = ConfigurazioneParamAgg.Conf.Campo
                    ' This key is built from the node's unique ID used as table name and from the
                    ' field, so a value entered for one node does not match another node's field.
                    Dim ParSingKey As String = ParSing.KConf
                    '-- Se non sono in lista dei parametri del Ticket, ma presenti su HashPA, allora è un figlio
                    '   che su puntatore padre usa il parametro aggiuntivo del padre
                    If HashPA.ContainsKey(ParSingKey) Then
                        HashValoriPA.Add(ConfigurazioneParamAgg.Nome, FunzParAgg.Stringify(DBDataRead, DBDataPA, ConfigurazioneParamAgg.Conf, HashPA(ParSingKey), ConfigurazioneParamAgg.Conf.Condizioni.Contains("{D}"), 2, False))
                    Else
                        '-- Se non ho il valore del parametro signigica che non è stato utilizzata parametro del padre
                        '   e quindi ha il valore HashPAPadri impostato con la funzione "SetValoriParametriPadri"
                        '   Se il parametro è obbligatorio allora do errore.
                        If ConfigurazioneParamAgg.Obbligatorio Then
                            Throw New Exception("er_PA_obbl_" & ConfigurazioneParamAgg.Nome)
                        Else
                            HashValoriPA.Add(ConfigurazioneParamAgg.Nome, "")
                            ' Writing the empty value into the shared HashPA makes the lookup just
                            ' below find the key. Without it, that lookup would throw
                            ' KeyNotFoundException.
                            HashPA(ParSingKey) = ""
                        End If
                    End If
                    ' The raw value is stored under Nome_CodiceConf so that descendants with the
                    ' same configuration take the first branch at the top of the loop. It also
                    ' guarantees the key exists when the parameters are saved after insertion.
                    HashObjPAPadri(ConfigurazioneParamAgg.Nome & "_" & ConfigurazioneParamAgg.CodiceConf) = HashPA(ParSingKey)
                End If
                HashValoriPAPadri(ConfigurazioneParamAgg.Nome) = HashValoriPA(ConfigurazioneParamAgg.Nome)
            Next
            DBDataPA.Close()
            '-- Calcolo del numero Ticket su DBDataPadre
            Dim NumeroTicket As String = CalcolaNumeroTicket(DBData, DBDataTran, TipNumDoc, ConfParamComb, HashObjPAPadri)
            If CStr(NumeroTicket & "").Trim = "" Then _
                Throw New Exception("er_calcolaNumDoc_Contatore_" & CodContatore)

            Dim DescrizioneTicket As String = GeneraDescrizioneTicketModello(Attuale.ObjModello.Oggetto, DtInizioImpostata, DtFineImpostata, HashValoriPAPadri)
            ' The ticket description is cut to its first 50 characters, so a 62-character
            ' description loses its last 12. The project description below is not cut.
            If DescrizioneTicket.Length > 50 Then
                DescrizioneTicket = DescrizioneTicket.Substring(0, 50)
            End If
            ' A caller-supplied project description replaces the template's description. Children
            ' always pass Nothing, so they use their own template's description.
            Dim DescrizioneTicketPrj As String = If(DescPrj, Attuale.ObjModello.Descrizione)
            DescrizioneTicketPrj = GeneraDescrizioneTicketModello(DescrizioneTicketPrj, DtInizioImpostata, DtFineImpostata, HashValoriPAPadri)
            Dim PriorPadreTicket As Priorita = Attuale.ObjModello.Priorita
            '-- Se prima volta, allora uso definita nel padre, altrimenti se forzata utilizzo quella dalla maschera
            If Priorita <> Priorita.NonVariare AndAlso (KTicketOri = 0 OrElse (KTicketOri > 0 AndAlso ForzaPriorita)) Then
                PriorPadreTicket = Priorita
            End If

            Dim NumOrdine As Integer = 0
            If KTicketOri > 0 Then
                ' The completion order is one more than the highest among tickets with the same
                ' origin. The first child gets COALESCE(NULL,0)+1 = 1, the next one gets 2, and
                ' the root stays at 0.
                Dim Sql As String = "SELECT COALESCE(MAX(ORDINECOMPLETAMENTO),0)+1 FROM dt_ticket WHERE TICKETORIGINE = " & KTicketOri
                Dim cmd = New Odbc.OdbcCommand(Sql, DBData, DBDataTran)
                Dim strNumOrd As String = cmd.ExecuteScalar() & ""
                If strNumOrd.Trim <> "" Then
                    NumOrdine = Integer.Parse(strNumOrd)
                End If
            End If

            ' inserimento ticket
            KPadre = InserisciTicket(DBData, DBDataTran, NumeroTicket, PriorPadreTicket, Attuale.ObjModello.Argomento, Attuale.ObjModello.Tipo, DescrizioneTicket, DescrizioneTicketPrj, CodImpianto, Entita, CodProdotto, CodLotto, CodReparto, 0, False, KTicketOri, iDataFine, iDataInizio, NumOrdine,
                                     0, 0, Attuale.ObjModello.ListaGGLavorativiConfAlert, Attuale.ObjModello.Ricorsivo, 0, Hpianificata, 0, Attuale.ObjModello.Milestone, Attuale.ObjModello.ConteggioOreManuale, TipoTicket.TipoAvanz)
            ' A key of zero or less means the insert failed.
            If KPadre <= 0 Then
                Throw New Exception("er_InserisciTicket")
            Else
                ' The mapping is recorded only after a successful insert, keyed by the template
                ' node's unique ID.
                AssModelliTicket(Attuale.IDUnico) = KPadre
                Dim TicketPadre As Ticket = RecuperaTicket(DBData, DBDataTran, KPadre)
                If TicketPadre.Chiave <= 0 Then Throw New Exception("er_RecuperaTicket_" & KPadre)
                '-- Salvataggio dei parametri aggiuntivi da mantenere su progetto
                For Each ParAggTicket In ConfParamAgg.Where(Function(P) P.MantieniSuPrj AndAlso (P.TipoSpecial = TipoPASpecial.Normale OrElse P.TipoSpecial = TipoPASpecial.ListaCustom))
                    If InserisciParametriAggTicket(DBData, DBDataTran, KPadre, ParAggTicket, Utility.ValidateString(FunzioniParametriAggiuntivi.ToSql(HashObjPAPadri(ParAggTicket.Nome & "_" & ParAggTicket.CodiceConf), ParAggTicket.Conf.Tipo), TelnoVan.TelnoVan.MatchType.TuttoMaiuscolo), HashValoriPA(ParAggTicket.Nome)) <= 0 Then Throw New Exception("er_InserisciParametriAggTicket_" & ParAggTicket.Conf.KConf)
                Next

                '-- Coinvolgimento e assegnazione degli utenti
                '-- Impostazione lingua per assegnazione
                Dim cnsGestioneTicket = Utility.GetParameters("GestioneTicket", "", True)
                ' The assignment language defaults to the login language and is replaced by
                ' CODLINGUAATTIVITALINK from the GestioneTicket parameters when that setting is
                ' present and not blank.
                Dim CodLinguaAttService As String = Login.Lingua
                If cnsGestioneTicket.ContainsKey("CODLINGUAATTIVITALINK") AndAlso (cnsGestioneTicket("CODLINGUAATTIVITALINK") & "").Trim <> "" Then
                    CodLinguaAttService = cnsGestioneTicket("CODLINGUAATTIVITALINK")
                End If
                Dim DictAppl As Dictionary(Of String, String) = Utility.GetDictionary(CodLinguaAttService, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")

                Dim DoInsertAutomaticRecipient As Boolean
                ' Assignment runs whenever the template names an assigned user, a group or
                ' involved users. Otherwise it runs only if the caller passed at least one
                ' involved user. The involved users are the template's comma-separated list joined
                ' by Union with the caller's list, so duplicates appear once.
                If (Attuale.ObjModello.UtenteAssegnato & "").Trim = "" AndAlso (Attuale.ObjModello.GruppoAssegnato & "").Trim = "" AndAlso (Attuale.ObjModello.UtentiCoinvolti & "").Trim = "" Then
                    DoInsertAutomaticRecipient = If(UtentiCoinvolti, New String() {}).Count > 0
                Else
                    DoInsertAutomaticRecipient = True
                End If
                If DoInsertAutomaticRecipient Then
                    If Not AssegnaECoinvolgiSuTicket(DBData, DBDataTran, TicketPadre.Chiave, (Attuale.ObjModello.UtenteAssegnato & "").Trim, (Attuale.ObjModello.GruppoAssegnato & "").Trim, (Attuale.ObjModello.UtentiCoinvolti & "").Trim.Split(CChar(",")).Union(If(UtentiCoinvolti, New String() {})), Me(Attuale.ObjModello.Argomento, Attuale.ObjModello.Tipo).Assegnato, True, If(UtentiCoinvolti, New String() {}), "", cnsGestioneTicket, Nothing) Then _
                        Throw New Exception("er_AssegnaTicket")
                End If

                '-- Setto il contatore del numero documento per il ticket (aggionato poi col numero assegnato dalla pagina)
                If Not FunzNewsLetter.SettaContatoreNumeroDoc(DBData, DBDataTran, NumeroTicket, Date.Now.Year, TipNumDoc) Then _
                    Throw New Exception("er_SettaContatoreNumeroDoc")

                ' Template values are copied only when both the per-type parameter table and its
                ' _save companion exist, and the table names are built from the ticket's type.
                Dim TabellaParTicket As String = "dt_ticket_pa_" & TicketPadre.Tipo
                Dim TabellaParTicketSave As String = TabellaParTicket & "_save"
                '-- Copia dei valori dal modello alla nuova classifica
                If Utility.DoesTableExists(DBData, DBDataTran, TabellaParTicket, True) AndAlso
                        Utility.DoesTableExists(DBData, DBDataTran, TabellaParTicketSave, True) Then
                    Dim ListaCNS As New ArrayList
                    Dim CnsAggTicket As ArrayList = FunzParAgg.RecuperaListaConfigurazioneParametriAggDiTabella(DBData, DBDataTran, TabellaParTicket, True)
                    ' The rows are read by the template's key. A Nothing result aborts, while an
                    ' empty list copies nothing.
                    Dim ArrCmpPAModello As ArrayList = FunzParAgg.RecuperaListaCampoValoreParametri(DBData, DBDataTran, TabellaParTicketSave, FunzioniParametriAggiuntivi.keyType.chiave, Attuale.ObjModello.Chiave, UsaDittaNuovo, 0, "")
                    If ArrCmpPAModello Is Nothing Then
                        Throw New Exception("er_RecuperaListaCampoValoreParametri_" & TabellaParTicketSave & "_" & Attuale.ObjModello.Chiave)
                    Else
                        Dim Valore As Object = Nothing
                        ' Each saved row becomes one insert of all configured fields for the new
                        ' ticket. Blank d, i and vl values become 0, and blank or non-date dt
                        ' values also become 0.
                        For Each Tabb As Hashtable In ArrCmpPAModello
                            ListaCNS = New ArrayList
                            For Each Par As FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg In CnsAggTicket
                                Dim ConfPA As New FunzioniParametriAggiuntivi.SingoloParametro
                                ConfPA.Campo = Par.Campo
                                ConfPA.Tipo = Par.Tipo
                                Valore = Tabb.Item(Par.Campo)
                                Select Case ConfPA.Tipo
                                    Case "d", "i"
                                        If Valore.ToString.Trim = "" Then Valore = 0
                                    Case "dt"
                                        If Valore.ToString.Trim = "" OrElse Not Utility.IsDate(Valore.ToString) Then Valore = 0
                                    ' A vl field adds two entries: the value itself, and then a
                                    ' second entry for the field name plus _VALUTA, filled from
                                    ' the row's column of that name by the common code after the
                                    ' Select.
                                    Case "vl"
                                        If Valore.ToString.Trim = "" Then Valore = 0
                                        ConfPA.Valore = Valore
                                        ConfPA.Lunghezza = Par.Lunghezza
                                        ListaCNS.Add(ConfPA)
                                        ' aggiunto per gestire i parametri aggiuntivi "_VALUTA"
                                        ConfPA = New FunzioniParametriAggiuntivi.SingoloParametro
                                        ConfPA.Campo = Par.Campo & "_VALUTA"
                                        ConfPA.Tipo = Par.Tipo
                                        Valore = Tabb.Item(Par.Campo & "_VALUTA")
                                End Select
                                ConfPA.Valore = Valore
                                ConfPA.Lunghezza = Par.Lunghezza
                                ListaCNS.Add(ConfPA)
                            Next
                            If Not FunzParAgg.InserisciParametriAgg(DBData, DBDataTran, TabellaParTicket, FunzioniParametriAggiuntivi.keyType.chiave, TicketPadre.Chiave, ListaCNS, UsaDittaNuovo) Then
                                ' The error text includes the template key and the row's
                                ' NUMRIGAVALORE so the failing row can be found.
                                Throw New Exception("er_InserisciParametriAggCopiaTicket_Korigine_" & Attuale.ObjModello.Chiave & "_NUMRIGAVALORE_" & (Tabb.Item("NUMRIGAVALORE") & "").Trim)
                            End If
                        Next
                    End If
                End If

                '-- Richiamo la funzione per ogni figlio
                '   Al momento non verifico la condizione perche solo figli devo verificare se la condizione prevedeva 
                '   l'utilizzo di Parametri Aggiuntivi del padre, se cosi lo fosse devo:
                '      1) Recuperare i valori di HashPAPadre per impostare OBJPADRI
                '   A tutti i figli, se hanno PA da figlioSotteso, settare lo stesso valore
                For Each KDipendente As String In Attuale.Figli
                    Dim BloccoFiglio = Function(P As AlberoModelliTicketCreazione) (P.IDUnico = KDipendente)
                    Dim FiglioDL = (From ObjModello In DatiAlbero Where BloccoFiglio(ObjModello)).First
                    '-- Cambio riferimenti su parametri aggiuntivi
                    Dim EntitaFiglio As String = (FiglioDL.ObjModello.CodiceElemento & "").Trim
                    Dim CodProdottoFiglio As String = (FiglioDL.ObjModello.CodiceProdotto & "").Trim
                    ' Child references start from the child template, except the lot, which always
                    ' starts at "0". With ForzaRiferimentiSuFigli they are all replaced by this
                    ' node's received values.
                    Dim CodLottoFiglio As String = "0"
                    Dim CodImpiantoFiglio As String = (FiglioDL.ObjModello.Impianto & "").Trim
                    Dim CodRepartoFiglio As String = (FiglioDL.ObjModello.Reparto & "").Trim
                    If ForzaRiferimentiSuFigli Then
                        EntitaFiglio = (Entita & "").Trim
                        CodProdottoFiglio = (CodProdotto & "").Trim
                        CodLottoFiglio = CodLotto & ""
                        CodImpiantoFiglio = (CodImpianto & "").Trim
                        CodRepartoFiglio = (CodReparto & "").Trim
                    End If
                    '-- Verifico i parametri su lista (Entita, CodProdotto e Impianto)
                    Dim PAEntita As String = (From CnsParamFiglio In TutteConfParam Where CnsParamFiglio.CodiceConf = FiglioDL.ObjModello.CnsParametroAgg
                                              Select CnsParamFiglio.Nome).FirstOrDefault & ""
                    If HashPA.ContainsKey(PAEntita) Then EntitaFiglio = HashPA(PAEntita)
                    Dim PACodProdotto As String = (From CnsParamFiglio In TutteConfParam Where CnsParamFiglio.CodiceConf = FiglioDL.ObjModello.CnsParametroAggCHK
                                                   Select CnsParamFiglio.Nome).FirstOrDefault & ""
                    If HashPA.ContainsKey(PACodProdotto) Then CodProdottoFiglio = HashPA(PACodProdotto)
                    Dim PAImpianto As String = (From CnsParamFiglio In TutteConfParam Where CnsParamFiglio.CodiceConf = FiglioDL.ObjModello.CnsParametroAggINC
                                                Select CnsParamFiglio.Nome).FirstOrDefault & ""
                    If HashPA.ContainsKey(PAImpianto) Then CodImpiantoFiglio = HashPA(PAImpianto)
                    Dim PAReparto As String = (From CnsParamFiglio In TutteConfParam Where CnsParamFiglio.CodiceConf = FiglioDL.ObjModello.CnsParametroAggRIF
                                               Select CnsParamFiglio.Nome).FirstOrDefault & ""
                    If HashPA.ContainsKey(PAReparto) Then CodRepartoFiglio = HashPA(PAReparto)
                    Dim PALotto As String = (From CnsParamFiglio In TutteConfParam Where CnsParamFiglio.CodiceConf = FiglioDL.ObjModello.CnsParametroAggSER
                                             Select CnsParamFiglio.Nome).FirstOrDefault & ""
                    ' The leading "0" keeps CInt working on an empty value: "" becomes "0" and
                    ' gives 0, while "12" becomes "012" and gives 12.
                    If HashPA.ContainsKey(PALotto) Then CodLottoFiglio = "0" & HashPA(PALotto)
                    ' The child gets dates of 0 plus this ticket's planned dates, copies of the
                    ' parent dictionaries so siblings do not see each other's changes, the shared
                    ' HashPA and AssModelliTicket, and this ticket as its origin. A failing child
                    ' makes this call throw as well, so the failure travels up to the root.
                    If CreaTicketDaModello(DBDataRead, DBData, DBDataTran, FiglioDL, 0, 0,
                                           Priorita, ForzaPriorita, (Attuale.ObjModello.UtentiCoinvolti & "").Trim.Split(CChar(",")).Union(If(UtentiCoinvolti, New String() {})),
                                           EntitaFiglio, CodProdottoFiglio, CodRepartoFiglio, CodImpiantoFiglio, CInt(CodLottoFiglio),
                                           ForzaRiferimentiSuFigli, DatiAlbero, HashPA, New Dictionary(Of String, Object)(HashObjPAPadri), New Dictionary(Of String, String)(HashValoriPAPadri),
                                           TutteConfParam, AssModelliTicket, TicketPadre.Chiave, DtInizioImpostata, DtFineImpostata, Nothing) <= 0 Then
                        Throw New Exception("er_CreaTicketDaModello_" & FiglioDL.ObjModello.Chiave)
                    End If
                Next
            End If
            Return KPadre
        Catch ex As Exception
            ' Errors are logged and reported as -1. Rows already written in the transaction are
            ' not undone here.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBDataPA.State <> ConnectionState.Closed Then DBDataPA.Close()
        End Try
    End Function
End Class
