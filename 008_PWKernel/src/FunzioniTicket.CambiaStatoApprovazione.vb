' Records an approval, rejection or pending decision on one ticket and carries it to the records
' the ticket stands for: guest access with group and badge, multi-level leave requests, asset
' practices that spawn new products and assets, mobile dashboard and portal access, documents, and
' supplier invoices with their due dates. The method first updates the ticket row and its
' scheduling and builds an HTML note. It then logs activities on the ticket and its parent, and
' closes the ticket unless the decision is pending. Last, it dispatches on the ticket's category.
' Work for the current company runs on the caller's connections and transactions. Work for a
' ticket or practice of another company runs on connections opened here, each with a transaction
' committed at the end of its own block, and failing steps are raised as exceptions tagged with
' the step and key, logged, and turned into False.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniTicket
#Region "Api"
    ''' <param name="CodiceOspite">Viene utilizzato solo caso di Ticket di approvazione accesso "dt_ticket_pa_GDA"</param>
    ''' <param name="GruppoAccesso">Viene utilizzato solo caso di Ticket di approvazione accesso "dt_ticket_pa_GDA"</param>
    Public Function CambiaStatoApprovazioneTicket(ByVal DBData As OdbcConnection,
                                                  ByVal DBDataTran As OdbcTransaction,
                                                  ByVal DBSys As OdbcConnection,
                                                  ByVal DBSysTran As OdbcTransaction,
                                                  ByVal DBAuth As OdbcConnection,
                                                  ByVal DBAuthTran As OdbcTransaction,
                                                  ByVal Chiave As Integer,
                                                  ByVal Approvato As approvazioneProject,
                                                  ByVal UsaDittaPerCespiti As Boolean,
                                                  ByVal Language As Dictionary(Of String, String),
                                                  Optional ByVal CodiceOspite As String = "",
                                                  Optional ByVal GruppoAccesso As String = "",
                                                  Optional ByVal EntitaCollegate As List(Of Tuple(Of String, String)) = Nothing,
                                                  Optional ByVal Extra As LinkApprovalExtra = Nothing,
                                                  Optional ByVal NotaUtente As String = "") As Boolean
        ' Applies an approve, reject or pending decision to ticket Chiave and to what the ticket
        ' governs. It returns True only when every step succeeds. Any exception is logged and
        ' turned into False. DBDataTran, DBSysTran and DBAuthTran are never committed or rolled
        ' back here, so the caller owns that outcome and must roll back on False.
        Dim ConnectionLogin As New OdbcConnection

        ' Inside this block, a helper that reports failure by returning False, an empty code or a
        ' key of zero or less is turned into an exception. Its message names the step and the key,
        ' for example er_update_dt_ticket_57 for ticket 57, so the logged message shows where the
        ' decision stopped.
        Try
            ' A separate connection on the company database, used by the approval-level
            ' calculation and the request release. It is created earlier so the Finally block
            ' never sees Nothing.
            ConnectionLogin = New OdbcConnection(Login.DBAziendaString)
            ' Opened before the ticket is read, so an unreachable company database ends the call
            ' with False before any row is touched. It is passed as the login connection on the
            ' same-company path of the leave-request calculation and release, and the Finally
            ' block closes it.
            ConnectionLogin.Open()
            ' Used only to resolve, through RecuperaAzienda, the other company named on a ticket
            ' or practice. Helpers for the current company are created where they are needed.
            Dim FunzioniPW As New FunzioniPegasoWeb(Login)
            ' Parameter sets are read once and reused for every practice row below.
            Dim parRow As Dictionary(Of String, String) = Utility.GetParameters("GestioneProdotti", "", True)
            ' parRowCes is handed unchanged to each ModificaAttivitaPratica call. parRow supplies
            ' the short-description length for new products.
            Dim parRowCes As Dictionary(Of String, String) = Utility.GetParameters("GestioneCespiti", "", True)
            ' Read even when the ticket is not an access ticket. Only GIORNI_ASSEGNAZIONE_BADGE is
            ' looked up in it, during badge assignment on approval.
            Dim parRowAH As Dictionary(Of String, String) = Utility.GetParameters("GestioneAccessiHR", "", True)
            ' These four variables are declared once and reused by every other-company block
            ' below. Each block assigns a new login, connection and transaction before use. The
            ' Rollback guards test the transaction's Connection, so a variable still holding an
            ' earlier, committed transaction is not rolled back again.
            Dim DBDataAS As OdbcConnection = Nothing
            Dim ConnectionLoginAS As OdbcConnection = Nothing
            Dim DBDataTranAS As OdbcTransaction = Nothing
            Dim LoginAS As StrutturaLogin = Nothing

            ' MagCes is passed as the warehouse of every product created for an approved Asset
            ' row, in the same-company and the other-company practice branches alike.
            Dim MagCes As String = ""
            ' MagCes stays empty when MAGAZZINOCESPITI is missing or blank, and new products are
            ' then created with no asset warehouse.
            If Login.ParametriAziendali.ContainsKey("MAGAZZINOCESPITI") AndAlso Login.ParametriAziendali("MAGAZZINOCESPITI") <> "" Then
                ' The value is read from the current login's company parameters even when it later
                ' serves a practice of another company.
                MagCes = CStr(Login.ParametriAziendali("MAGAZZINOCESPITI"))
            End If

            'Recupero dati ticket
            Dim tck As Ticket = RecuperaTicket(DBData, DBDataTran, Chiave)
            ' RecuperaTicket signals a missing ticket with a key of zero or less rather than by
            ' throwing.
            If tck.Chiave <= 0 Then Throw New Exception("er_RecuperaTicket_" & Chiave)
            ' The type record supplies the category that every later branch tests. It is looked up
            ' again from the possibly reloaded ticket before the final category dispatch.
            Dim Tipologia As Tipologia = RecuperaTipologia(DBData, DBDataTran, tck.Tipo)
            ' A ticket whose type has no code cannot be routed by category, so the decision is
            ' abandoned.
            If If(Tipologia.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaTipologia_" & tck.Tipo)

            ' Builds the involved-users list written back to the ticket. For example,
            ' UTENTICOINVOLTI u1,u2 with current user u3 becomes u1,u2,u3, while a current user
            ' already listed leaves the text unchanged. A Nothing value starts as empty text.
            Dim Utenti As String = If(tck.UtentiCoinvolti, "")
            ' Each comma-separated entry is trimmed before an exact, case-sensitive comparison. An
            ' entry written as " u1 " therefore matches user u1, and no duplicate is appended.
            If Not Utenti.Split(","c).Any(Function(u) u.Trim = Login.Utente) Then
                Utenti = Utenti & "," & Login.Utente
            End If
            ' An empty starting list gives ,u3 after the append. Trimming the leading comma leaves
            ' u3.
            If If(Utenti, "").StartsWith(",") Then Utenti = If(Utenti, "").TrimStart(","c)

            'CREO STRINGA AGGIORNAMENTO STATO DEL TICKET
            Dim strUpd As String = "UPDATE dt_ticket SET"
            ' The modification time comes from the database clock, while user and program come
            ' from the login through parameters.
            strUpd &= " PWDATA=CURRENT_TIMESTAMP,"
            strUpd &= " PWUTENTE=?,"
            strUpd &= " PWPROGRAMMA=?,"
            strUpd &= " UTENTICOINVOLTI=?,"
            ' Approvato and Chiave are concatenated as integers, and the remaining values go
            ' through parameters. Approvato is stored as the enum's numeric value.
            strUpd &= " APPROVATO=" & CInt(Approvato)
            ' Both concatenated values are integers, so no quoting is involved. The company filter
            ' appended next adds one more parameter marker.
            strUpd &= " WHERE CHIAVE=" & Chiave
            ' Rows with no company set match as well as rows of the login company.
            If UsaDittaNuovo Then strUpd &= " AND (DITTA IS NULL OR DITTA = '' OR DITTA=?)"

            'AGGIORNO STATO NEL DATABASE
            Dim cmdUpd As New OdbcCommand(strUpd, DBData, DBDataTran)
            ' ODBC parameters are positional, so they must be added in the order of the ? marks in
            ' strUpd: PWUTENTE, PWPROGRAMMA, UTENTICOINVOLTI, then DITTA only when UsaDittaNuovo
            ' adds that condition.
            cmdUpd.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            ' Nothing values for user, program and involved users are replaced by empty text, so
            ' each marker receives a string.
            cmdUpd.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' UTENTICOINVOLTI receives the list built above, which includes the current user.
            cmdUpd.Parameters.AddWithValue("UTENTICOINVOLTI", If(Utenti, ""))
            ' Added only together with the DITTA condition, which keeps the count of values equal
            ' to the count of ? marks. An extra or missing value would make the positional binding
            ' fail.
            If UsaDittaNuovo Then cmdUpd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            ' Exactly one row must change. Zero means no ticket with this key, or one belonging to
            ' another company when the DITTA filter is on. Either way the decision is abandoned.
            If cmdUpd.ExecuteNonQuery <> 1 Then Throw New Exception("er_update_dt_ticket_" & Chiave)

            'CREO MESSAGGIO x attività
            'x adesso utilizzo nota utente
            Dim msgAtt As String = ""
            ' NotaUtente is the only source of the opening text of the activity note. A blank or
            ' Nothing note leaves msgAtt empty, and the parent ticket then gets no activity unless
            ' the access branch adds text.
            If If(NotaUtente, "").Trim <> "" Then
                ' Only a non-blank note is kept, passed through both validations in turn. Group,
                ' badge or rejection lines are appended after it.
                msgAtt &= Utility.ValidateString(Utility.ValidateString(NotaUtente, CType(10, MatchType)), CType(12, MatchType))
            End If

            'Forza recupero lista notifiche ticket utente connesso
            LeggiNotificheNonBloccante(New List(Of Integer) From {Chiave}, New List(Of String) From {Login.Utente}, Nothing, 0)

            'Elimino da schedulazione in quanto non devo ricevere avviso
            'per tutto albero del ticket
            If EliminaAlberoTicketDaSchedulazione(DBData, DBDataTran, Chiave) = False Then
                ' Thrown before any access, leave, practice or closing step runs, so a scheduling
                ' failure leaves only the ticket row update pending.
                Throw New Exception("er_EliminaAlberoTicketDaSchedulazione_" & Chiave)
            End If

            ' TxtNota receives the access group's description for the note. It is filled only in
            ' the approval branch of access tickets.
            Dim TxtNota As String = ""
            ' Starts as an empty badge record. Later reads of BadgeOsp.Codice, in the extra-field
            ' table and in the guest approval state, then give empty text when no badge was read
            ' or assigned, for instance on rejection or on a pending decision.
            Dim BadgeOsp As New FunzioniGestioneAccessiHR.AnagraficaBadgeOspite

            ' CodiceOspite and GruppoAccesso matter only for access-approval tickets. A missing
            ' guest aborts the decision.
            If Tipologia.Categoria = PWKernel.FunzioniTicket.Categoria.ApprovazioneAccesso Then
                ' The guest, its enrolment and its badge are read and changed on the caller's
                ' connection DBData, even when the ticket belongs to another company.
                Dim FunzAccessi As New FunzioniGestioneAccessiHR(Login)
                ' CodiceOspite identifies the guest. An empty or unknown code gives a record with
                ' a blank Codice, and the call ends with False.
                Dim Ospite As FunzioniGestioneAccessiHR.AnagraficaOspite = FunzAccessi.PrelevaAnagraficaOspite(DBData, DBDataTran, CodiceOspite)
                If If(Ospite.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaOspite_" & CodiceOspite)
                ' The guest's current enrolment. A blank CodiceGruppo means the guest is in no
                ' access group, and each branch below tests for that.
                Dim AbilitazioniOsp As FunzioniGestioneAccessiHR.OspitiGruppi = FunzAccessi.RecuperaAbilitazioniOspite(DBData, DBDataTran, Ospite.Codice)
                ' A pending decision matches neither case. On an access ticket it therefore leaves
                ' badge and group as they are and adds no label to the note.
                Select Case Approvato
                    Case approvazioneProject.Approvato
                        ' Badge rules on approval. An existing badge on the guest is reused.
                        ' Otherwise, when GIORNI_ASSEGNAZIONE_BADGE is set, a badge is assigned
                        ' only for a long enough stay. When the parameter is missing or blank, a
                        ' badge is always assigned.
                        If If(Ospite.CodiceBadge, "").Trim <> "" Then
                            ' The guest already points to a badge, and that badge is read back
                            ' instead of a new one being assigned.
                            BadgeOsp = FunzAccessi.PrelevaAnagraficaBadgeOspite(DBData, DBDataTran, Ospite.CodiceBadge)
                            ' A badge code on the guest that does not resolve to a badge record
                            ' stops the decision before any group change.
                            If If(BadgeOsp.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaBadgeOspite_" & Ospite.CodiceBadge)
                        ElseIf parRowAH.ContainsKey("GIORNI_ASSEGNAZIONE_BADGE") AndAlso If(parRowAH("GIORNI_ASSEGNAZIONE_BADGE"), "").Trim <> "" Then
                            ' ValiditaA and ValiditaDa must read as yyyyMMdd. Anything else makes
                            ' ParseExact throw and the whole call return False.
                            Dim DataValiditaA As Date = Date.ParseExact(CStr(Ospite.ValiditaA), "yyyyMMdd", New Globalization.DateTimeFormatInfo())
                            Dim DataValiditaDa As Date = Date.ParseExact(CStr(Ospite.ValiditaDa), "yyyyMMdd", New Globalization.DateTimeFormatInfo())
                            ' The stay counts both ends. From day 1 to day 3 of a month gives 2 +
                            ' 1 = 3 days, so a parameter of 3 assigns a badge and 4 does not. A
                            ' non-numeric parameter makes CDbl throw.
                            If (DataValiditaA - DataValiditaDa).TotalDays + 1 >= CDbl(parRowAH("GIORNI_ASSEGNAZIONE_BADGE")) Then
                                ' When the stay is shorter than the threshold, BadgeOsp keeps its
                                ' empty Codice and the note below shows the red failure label.
                                BadgeOsp = FunzAccessi.AssegnaBadgeOspite(DBData, DBDataTran, Ospite.Codice)
                            End If
                        Else
                            ' With no threshold configured, assignment does not depend on the stay
                            ' dates, and they are not parsed at all.
                            BadgeOsp = FunzAccessi.AssegnaBadgeOspite(DBData, DBDataTran, Ospite.Codice)
                        End If

                        ' The access group comparison ignores case. A guest already in
                        ' GruppoAccesso is left as is. A guest in another group is removed from it
                        ' before being added. A guest with no group is simply added.
                        If If(AbilitazioniOsp.CodiceGruppo, "").Trim <> "" Then
                            ' For a guest already in another group, the old enrolment is deleted
                            ' first and the new one inserted, so the guest moves from the old
                            ' group to GruppoAccesso.
                            If Not AbilitazioniOsp.CodiceGruppo.Equals(GruppoAccesso, StringComparison.InvariantCultureIgnoreCase) Then
                                ' Deletion uses the group and guest codes exactly as read from the
                                ' enrolment record.
                                If FunzAccessi.EliminaAbilitazioniOspitiGruppi(DBData, DBDataTran, AbilitazioniOsp.CodiceGruppo, AbilitazioniOsp.CodiceOspite) = False Then
                                    Throw New Exception("er_EliminaAbilitazioniOspitiGruppi_" & AbilitazioniOsp.CodiceGruppo & "_" & AbilitazioniOsp.CodiceOspite)
                                End If
                                ' Insertion uses the guest code read from the guest record, so the
                                ' new enrolment refers to the same guest found above.
                                If FunzAccessi.InserisciAbilitazioniOspitiGruppi(DBData, DBDataTran, GruppoAccesso, Ospite.Codice) = False Then
                                    Throw New Exception("er_InserisciAbilitazioniOspitiGruppi_" & GruppoAccesso & "_" & CodiceOspite)
                                End If
                            End If
                        Else
                            ' A guest with no current group gets only the insertion, since there
                            ' is nothing to delete.
                            If FunzAccessi.InserisciAbilitazioniOspitiGruppi(DBData, DBDataTran, GruppoAccesso, Ospite.Codice) = False Then
                                Throw New Exception("er_InserisciAbilitazioniOspitiGruppi_" & GruppoAccesso & "_" & CodiceOspite)
                            End If
                        End If

                        ' Looks up DESCRIZIONE by CODICE in an_accessi_gruppi through the company
                        ' connection string. The concatenation with empty text turns a Nothing
                        ' result into empty text before CStr.
                        TxtNota = CStr(Utility.GetCodeValue(Login.DBAziendaString, "an_accessi_gruppi", If(GruppoAccesso, "").Trim, "CODICE", "DESCRIZIONE", UsaDittaNuovo, Nothing, "") & "")
                        ' Separates the user note from the group line only when a note is present,
                        ' so the message never starts with a line break.
                        If If(msgAtt, "").Trim <> "" Then msgAtt &= "<br/>"
                        ' A missing translation falls back to the key text itself. The same rule
                        ' applies to the other labels below.
                        If Language.ContainsKey("gruppoaccesso") Then
                            ' The label dictionary is consulted per key. A partial translation
                            ' therefore mixes translated labels and raw keys in one note.
                            msgAtt &= Language("gruppoaccesso")
                        Else
                            msgAtt &= "gruppoaccesso"
                        End If
                        ' Each label line ends with a line break, so the badge line that follows
                        ' starts on its own line.
                        msgAtt &= ": " & If(TxtNota, "").Trim & "<br/>"
                        ' BadgeOsp.Codice is empty here when the stay was too short or assignment
                        ' produced no badge. The note then reports the failure in red, while
                        ' approval still goes ahead.
                        If If(BadgeOsp.Codice, "").Trim <> "" Then
                            If Language.ContainsKey("badgeassociato") Then
                                msgAtt &= Language("badgeassociato")
                            Else
                                msgAtt &= "badgeassociato"
                            End If
                            ' Shows the badge description, not its code. A badge with no
                            ' description yields empty text after the colon.
                            msgAtt &= ": " & If(BadgeOsp.Descrizione, "").Trim & "<br/>"
                        Else
                            ' The red span holds only the label, with no trailing line break, so
                            ' it ends the note.
                            msgAtt &= "<span style='color:#c00'>"
                            If Language.ContainsKey("impossibileassociarebadge") Then
                                msgAtt &= Language("impossibileassociarebadge")
                            Else
                                msgAtt &= "impossibileassociarebadge"
                            End If
                            msgAtt &= "</span>"
                        End If
                    ' Rejection removes the guest from any current group and detaches the badge by
                    ' associating it with an empty guest code.
                    Case approvazioneProject.NonApprovvato
                        ' Only a guest currently enrolled in a group has an enrolment to delete. A
                        ' guest in no group skips this step.
                        If If(AbilitazioniOsp.CodiceGruppo, "").Trim <> "" Then
                            If FunzAccessi.EliminaAbilitazioniOspitiGruppi(DBData, DBDataTran, AbilitazioniOsp.CodiceGruppo, AbilitazioniOsp.CodiceOspite) = False Then
                                Throw New Exception("er_EliminaAbilitazioniOspitiGruppi_" & AbilitazioniOsp.CodiceGruppo & "_" & AbilitazioniOsp.CodiceOspite)
                            End If
                        End If
                        ' A guest with no badge code has nothing to detach.
                        If If(Ospite.CodiceBadge, "").Trim <> "" Then
                            ' The badge is detached by associating it with an empty guest code.
                            If FunzAccessi.AssociaOspiteBadge(DBData, DBDataTran, If(Ospite.CodiceBadge, "").Trim, "") = False Then
                                Throw New Exception("er_SlegaOspiteBadge_" & If(Ospite.CodiceBadge, "").Trim)
                            End If
                        End If
                        ' As in the approval branch, a separator is added only after an existing
                        ' user note.
                        If If(msgAtt, "").Trim <> "" Then msgAtt &= "<br/>"
                        msgAtt &= "<span style='color:#c00'>"
                        If Language.ContainsKey("accessononapprovato") Then
                            msgAtt &= Language("accessononapprovato")
                        Else
                            msgAtt &= "accessononapprovato"
                        End If
                        msgAtt &= "</span>"
                End Select
            ElseIf Tipologia.Categoria <> PWKernel.FunzioniTicket.Categoria.ApprovazioneAccessoDashBoard Then
                ' For any category other than the two access ones, the passed group is discarded.
                ' For the dashboard category it is kept as passed.
                GruppoAccesso = ""
            End If

            ' This second test on the same category runs after the badge and group changes, so the
            ' extra-field row sees the final badge code and group.
            If Tipologia.Categoria = PWKernel.FunzioniTicket.Categoria.ApprovazioneAccesso Then
                ' Extra fields are kept in a table named after the category code. For example,
                ' code GDA gives dt_ticket_pa_GDA. Nothing is written when that table does not
                ' exist.
                Dim TabellaPA As String = "dt_ticket_pa_" & Tipologia.Codice
                ' TabellaPA is built from the type code and checked for existence before any read
                ' or write on it.
                If Utility.DoesTableExists(DBData, DBDataTran, TabellaPA, True) Then
                    Dim FunzParAgg As New FunzioniParametriAggiuntivi(Login)
                    Dim ListaPar As New ArrayList
                    ' The configuration list names the fields of TabellaPA. The row written below
                    ' has one entry per configured field, in the order of this list.
                    Dim ListaConf As ArrayList = FunzParAgg.RecuperaListaConfigurazioneParametriAggDiTabella(DBData, DBDataTran, TabellaPA, True)
                    Dim SingPar As New FunzioniParametriAggiuntivi.SingoloParametro
                    Dim ConfPar As New FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg
                    For Each ConfPar In ListaConf
                        ' A new instance for each field keeps every list entry distinct.
                        SingPar = New FunzioniParametriAggiuntivi.SingoloParametro
                        SingPar.Campo = ConfPar.Campo
                        SingPar.Tipo = ConfPar.Tipo
                        ' Only CODICEOSPITE, GRUPPOACCESSO and CODICEBADGE receive values. Any
                        ' other configured field is written with Valore left unset.
                        Select Case If(ConfPar.Campo, "").Trim
                            Case "CODICEOSPITE"
                                ' The guest code is stored exactly as passed, untrimmed, while
                                ' group and badge are trimmed.
                                SingPar.Valore = CodiceOspite
                            Case "GRUPPOACCESSO"
                                ' On access tickets the group is never cleared above, so this is
                                ' the caller's value, trimmed.
                                SingPar.Valore = If(GruppoAccesso, "").Trim
                            Case "CODICEBADGE"
                                ' Empty text when no badge was read or assigned.
                                SingPar.Valore = If(BadgeOsp.Codice, "").Trim
                        End Select
                        ' The length is copied unchanged from the field configuration.
                        SingPar.Lunghezza = ConfPar.Lunghezza
                        ListaPar.Add(SingPar)
                    Next
                    ' Update the ticket's row when present, otherwise insert it, so repeated
                    ' decisions keep one row per ticket.
                    If FunzParAgg.PresenzaParametriAgg(DBData, DBDataTran, TabellaPA, FunzioniParametriAggiuntivi.keyType.chiave, tck.Chiave, UsaDittaNuovo) Then
                        If FunzParAgg.ModificaParametriAgg(DBData, DBDataTran, TabellaPA, FunzioniParametriAggiuntivi.keyType.chiave, tck.Chiave, ListaPar, UsaDittaNuovo, 1) = False Then
                            Throw New Exception("er_ModificaParametriAgg_" & tck.Chiave)
                        End If
                    Else
                        ' The first decision recorded on this ticket inserts the row.
                        If FunzParAgg.InserisciParametriAgg(DBData, DBDataTran, TabellaPA, FunzioniParametriAggiuntivi.keyType.chiave, tck.Chiave, ListaPar, UsaDittaNuovo) = False Then
                            Throw New Exception("er_InserisciParametriAgg_" & tck.Chiave)
                        End If
                    End If
                End If
            End If

            ' Starts True only on rejection. On approval it becomes True just when the multi-level
            ' check below says more levels follow. It stays False for a pending decision and for a
            ' final approval, where the request is released instead.
            Dim AggiornaStatoRichiesta As Boolean = (Approvato = approvazioneProject.NonApprovvato)

            'Se è approvato provo a calcorale per scoprire se si tratta di un'approvazione 
            'con più livelli gestiti con Ticket
            If Tipologia.Categoria = PWKernel.FunzioniTicket.Categoria.ApprovazionePermessi AndAlso Approvato = approvazioneProject.Approvato Then
                ' DBSys is required only when approving leave requests.
                If DBSys Is Nothing Then Throw New Exception("er_DBSYS CambiaStatoApprovazioneTicket")
                ' FunzHR and FunzioniPWAS are bound to the login of whichever company owns the
                ' ticket. The same-company path binds them to the current login.
                Dim FunzHR As FunzioniHR = Nothing
                Dim FunzioniPWAS As FunzioniPegasoWeb = Nothing
                ' Set True only after a request has been released, and that triggers the ticket
                ' reload further down.
                Dim AbilitaAttivitaDiRitorno As Boolean = False

                ' A ticket from another company is processed with that company's login and its own
                ' connections and transaction, carrying over the current user's identity.
                If tck.DittaOrigine <> Login.Azienda Then
                    ' This inner handler logs the error and rolls back the other company's
                    ' transaction. Its Finally block closes the connections before the error
                    ' reaches the outer handler.
                    Try
                        ' An unknown company code yields a record with a blank Codice and stops
                        ' the decision.
                        Dim Ditta As FunzioniPegasoWeb.StrutturaAzienda = FunzioniPW.RecuperaAzienda(tck.DittaOrigine)
                        If Ditta.Codice = "" Then Throw New Exception("er_RecuperaAzienda_" & tck.DittaOrigine)

                        LoginAS = Nothing
                        ' Loads the other company's login. The four copied fields make the work
                        ' there run under the current user's identity and HR employee.
                        LoginAS = Utility.CaricaLoginEseguibili(Ditta.Codice, New Hashtable, "")
                        LoginAS.Utente = Login.Utente
                        LoginAS.DipendenteHR = Login.DipendenteHR
                        LoginAS.NomeUtente = Login.NomeUtente
                        LoginAS.CognomeUtente = Login.CognomeUtente
                        FunzHR = New FunzioniHR(LoginAS)
                        FunzioniPWAS = New FunzioniPegasoWeb(LoginAS)

                        ' Two connections go to the same company database. ConnectionLoginAS takes
                        ' the role ConnectionLogin has for the current company and carries no
                        ' transaction. DBDataAS carries the transaction that the calculation, the
                        ' responsible update and the release share.
                        ConnectionLoginAS = New OdbcConnection
                        ConnectionLoginAS.ConnectionString = LoginAS.DBAziendaString
                        ConnectionLoginAS.Open()
                        DBDataAS = New OdbcConnection
                        DBDataAS.ConnectionString = LoginAS.DBAziendaString
                        DBDataAS.Open()
                        ' The transaction is started before any call that writes, so every change
                        ' in this block can be committed or rolled back together.
                        DBDataTranAS = DBDataAS.BeginTransaction

                        ' Nothing here is an error. TrovataApprovazione False leaves the leave
                        ' request untouched. ContinuaApprovazione defers the state update to the
                        ' ApprovazionePermessi case below. Otherwise this was the last level: the
                        ' responsible is updated and the request released.
                        Dim CDGAppr As FunzioniHR.NuovoLivelloApprovazione = FunzHR.CalcolaProssimaApprovazioneDaTicket(DBSys, DBSysTran, ConnectionLoginAS, DBDataAS, DBDataTranAS, tck.Chiave, Login.Utente)

                        If CDGAppr Is Nothing Then Throw New Exception("er_CalcolaProssimaApprovazioneDaTicket_" & tck.Chiave)

                        ' With TrovataApprovazione True and ContinuaApprovazione True, only the
                        ' flag is set, and the ApprovazionePermessi case below writes Approvata on
                        ' the request. With ContinuaApprovazione False, the responsible update and
                        ' the release run here and AggiornaStatoRichiesta stays False, so that
                        ' later case writes nothing.
                        If CDGAppr.TrovataApprovazione Then
                            If CDGAppr.ContinuaApprovazione Then
                                AggiornaStatoRichiesta = True
                            Else
                                'FINITA APPROVAZIONE
                                If FunzHR.AggiornaResponsabileRichiesta(DBDataAS, DBDataTranAS, CDGAppr.ChiaveRichiesta, CDGAppr.NuovoResponsabile) = False Then
                                    ' The responsible is updated before the release and in the
                                    ' same transaction, so a failed release rolls the responsible
                                    ' change back as well.
                                    Throw New Exception("er_AggiornaResponsabileRichiesta_" & CDGAppr.ChiaveRichiesta)
                                End If
                                'Rilascio Richiesta
                                If FunzHR.RilasciaRichiestaPermesso(DBSys, DBSysTran, ConnectionLoginAS, DBDataAS, DBDataTranAS, DBAuth, DBAuthTran, CDGAppr.ChiaveRichiesta, tck.Chiave) = False Then
                                    ' The release receives the system, company and authorisation
                                    ' connections with their transactions. Only DBDataTranAS is
                                    ' finished in this block; the other transactions stay with the
                                    ' caller.
                                    Throw New Exception("er_RilasciaRichiestaPermesso_" & CDGAppr.ChiaveRichiesta)
                                End If
                                AbilitaAttivitaDiRitorno = True
                            End If
                        End If
                        ' This commit is independent of DBDataTran. If a later step fails and the
                        ' method returns False, the other company's changes made here stay
                        ' committed.
                        DBDataTranAS.Commit()
                        ' Closed right after the commit. The Finally block closes them again only
                        ' if they are still open.
                        DBDataAS.Close()
                        ConnectionLoginAS.Close()
                    Catch ex As Exception
                        'Provvedo a localizzare al viewer log l'errore perchè lo ispeziono ottenendo il messaggio e lo stacktrace approfondito
                        Utility.LogRecord(ex, Login.Utente)
                        ' After Commit the transaction's Connection is Nothing. This guard
                        ' therefore skips Rollback when the failure happened after a successful
                        ' commit, for example while closing.
                        If DBDataTranAS IsNot Nothing AndAlso DBDataTranAS.Connection IsNot Nothing Then DBDataTranAS.Rollback()
                        ' Rethrown so that the outer handler logs it a second time and returns
                        ' False.
                        Throw ex
                    Finally
                        ' Runs on both paths. On success the connections are already closed and
                        ' nothing happens here.
                        If DBDataAS IsNot Nothing AndAlso DBDataAS.State <> ConnectionState.Closed Then
                            DBDataAS.Close()
                        End If
                        If ConnectionLoginAS IsNot Nothing AndAlso ConnectionLoginAS.State <> ConnectionState.Closed Then
                            ConnectionLoginAS.Close()
                        End If
                    End Try
                Else
                    ' Same-company path: the calculation and the release use the caller's
                    ' connections and transactions, so the caller commits or rolls back their
                    ' changes together with the ticket update.
                    FunzHR = New FunzioniHR(Login)
                    FunzioniPWAS = New FunzioniPegasoWeb(Login)
                    ' ConnectionLogin, opened at the start, serves as the login connection here.
                    Dim CDGAppr As FunzioniHR.NuovoLivelloApprovazione = FunzHR.CalcolaProssimaApprovazioneDaTicket(DBSys, DBSysTran, ConnectionLogin, DBData, DBDataTran, tck.Chiave, Login.Utente)
                    ' Same checks and outcomes as in the other-company path above.
                    If CDGAppr Is Nothing Then Throw New Exception("er_CalcolaProssimaApprovazioneDaTicket_" & tck.Chiave)

                    If CDGAppr.TrovataApprovazione Then
                        If CDGAppr.ContinuaApprovazione Then
                            AggiornaStatoRichiesta = True
                        Else
                            'FINITA APPROVAZIONE
                            If FunzHR.AggiornaResponsabileRichiesta(DBData, DBDataTran, CDGAppr.ChiaveRichiesta, CDGAppr.NuovoResponsabile) = False Then
                                ' On the caller's transaction, a failed release leaves the
                                ' responsible update pending until the caller rolls back.
                                Throw New Exception("er_AggiornaResponsabileRichiesta_" & CDGAppr.ChiaveRichiesta)
                            End If
                            'Rilascio Richiesta
                            If FunzHR.RilasciaRichiestaPermesso(DBSys, DBSysTran,
                                                                ConnectionLogin, DBData, DBDataTran,
                                                                DBAuth, DBAuthTran,
                                                                CDGAppr.ChiaveRichiesta, tck.Chiave) = False Then
                                Throw New Exception("er_RilasciaRichiestaPermesso_" & CDGAppr.ChiaveRichiesta)
                            End If
                            AbilitaAttivitaDiRitorno = True
                        End If
                    End If
                End If

                ' Only a completed release reloads the ticket. An intermediate level, or a ticket
                ' that is not a leave ticket, keeps the copy read at the start.
                If AbilitaAttivitaDiRitorno Then
                    ' Reloaded after a release so that the activity and the closing below work
                    ' from the ticket's state, progress and priority as they stand now.
                    tck = RecuperaTicket(DBData, DBDataTran, Chiave)
                    ' A reloaded ticket that can no longer be found aborts the decision.
                    If tck.Chiave <= 0 Then Throw New Exception("er_RecuperaTicket_" & Chiave)
                End If
            End If

            'INSERISCO ATTIVITA CHE COINVOLGE TUTTI GLI UTENTI COINVOLTI
            Dim ResInsAtt As Integer = InserisciAttivitaTicket(DBData, DBDataTran, tck.Chiave, Login.Utente, Date.Now, msgAtt,
                                                              TipoAttivita.ApprovazioneTicket, "", "", "",
                                                              tck.StatoTicket, tck.StatoTicket, tck.Avanzamento,
                                                              Esito.NessunEsito, Language, TipoRiferimentoAttivita.Nessuno, 0, 0, 0,
                                                              tck.Priorita, tck.Priorita, Approvato, Nothing)
            ' InserisciAttivitaTicket returns the new activity key. Zero or less means nothing was
            ' inserted.
            If ResInsAtt <= 0 Then Throw New Exception("er_InsAttivita_" & tck.Chiave)

            'IN CASO DI TICKET FIGLIO ATTIVITA ANCHE SU TICKET PADRE
            Dim tckpadre As New Ticket
            ' Without a parent, tckpadre keeps the values of a new Ticket. The parent gets an
            ' activity only when there is a note to log.
            If tck.TicketOrigine > 0 Then
                ' The parent is read whenever the ticket has one, even when there is no note. The
                ' practice branch below later reassigns this same parent through tckpadre.
                tckpadre = RecuperaTicket(DBData, DBDataTran, tck.TicketOrigine)
                If tckpadre.Chiave <= 0 Then Throw New Exception("er_RecuperaTicket_" & tck.TicketOrigine)
                If If(msgAtt, "").Trim <> "" Then
                    ' The parent's activity records the child ticket as its reference and carries
                    ' the child's state, progress and priority, not the parent's.
                    If InserisciAttivitaTicket(DBData, DBDataTran, tckpadre.Chiave, Login.Utente, Date.Now, msgAtt,
                                                              TipoAttivita.ApprovazioneTicketFiglio, "", "", "",
                                                              tck.StatoTicket, tck.StatoTicket, tck.Avanzamento,
                                                              Esito.NessunEsito, Language, TipoRiferimentoAttivita.Ticket, tck.Chiave, 0, 0,
                                                              tck.Priorita, tck.Priorita, Approvato, Nothing) <= 0 Then
                        Throw New Exception("er_InsAttivita_PADRE_" & tck.Chiave)
                    End If
                End If
            End If

            '-------------------------------------------
            'ANCHE SUL'ATTIVITA PRATICA E
            'SU RICHIESTA
            '-------------------------------------------
            Dim naz As Integer = 0

            ' Only activities of type RifOggettoApprovazione with a positive
            ' ChiaveTestataRiferimento and a Pratica reference are acted on. Others are ignored.
            Dim ListaAtt As ArrayList = RecuperaListaAttivitaTicket(DBData, DBDataTran, tck.Chiave, True, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", Nothing, Date.MinValue)
            ' PraticaAppr and RichiestaAppr start as empty instances and are reassigned for each
            ' linked practice.
            Dim PraticaAppr As New FunzioniCespiti.Pratica
            Dim RichiestaAppr As New FunzioniCespiti.NuovaRichiesta
            ' xCdC and xVdC collect the cost centre and the cost item. xCdA and xCSV collect the
            ' standard purchase and sales accounts that new products receive. All four are reset
            ' at the start of each approved practice.
            Dim xCdC As String = "", xVdC As String = "", xCdA As String = "", xCSV As String = ""
            ' ListaAttRif and ListaColCent are rebuilt for each approved practice.
            Dim ListaAttRif As ArrayList = Nothing
            Dim ListaColCent As Specialized.StringCollection = Nothing
            ' utenordine receives the user found in dt_ces_scabud for the practice's cost centre,
            ' the cost item and the ticket topic. Empty text means no match.
            Dim utenordine As String = ""
            ' CespitiAzioni is rebuilt for each practice and bound to the login of the company
            ' that owns it.
            Dim CespitiAzioni As FunzioniCespiti = Nothing
            Dim CompAssegnatoPrecedente As String = ""
            ' The list is read with the ticket key after any reload above. Each matching activity
            ' is handled on its own, so one call can decide several practices.
            For Each att As AttivitaTicket In ListaAtt
                If att.Tipo = TipoAttivita.RifOggettoApprovazione AndAlso
                        att.ChiaveTestataRiferimento > 0 Then
                    ' Pratica is the only reference type handled. Activities with other reference
                    ' types pass through the loop untouched.
                    Select Case att.TipoRiferimento
                        Case PWKernel.FunzioniTicket.TipoRiferimentoAttivita.Pratica
                            ' The practice belongs to another company and is handled on that
                            ' company's database within its own transaction.
                            If att.DittaOrigine <> Login.Azienda Then
                              ' Each practice of another company gets its own connection,
                              ' transaction and handler. A failure rolls back only the practice in
                              ' progress, and practices handled earlier in the loop keep their
                              ' commits.
                              Try
                                ' Resetting both for each practice means the Rollback guard in
                                ' this handler never sees the transaction of a previous practice.
                                DBDataAS = New OdbcConnection
                                DBDataTranAS = Nothing
                                Dim Ditta As FunzioniPegasoWeb.StrutturaAzienda = FunzioniPW.RecuperaAzienda(att.DittaOrigine)
                                If Ditta.Codice = "" Then Throw New Exception("er_RecuperaAzienda_" & att.DittaOrigine)

                                LoginAS = Nothing
                                ' The practice's own company, not the ticket's, selects the login
                                ' used here.
                                LoginAS = Utility.CaricaLoginEseguibili(Ditta.Codice, New Hashtable, "")
                                LoginAS.Utente = Login.Utente
                                LoginAS.DipendenteHR = Login.DipendenteHR
                                LoginAS.NomeUtente = Login.NomeUtente
                                LoginAS.CognomeUtente = Login.CognomeUtente
                                ' All helpers are built on LoginAS, so the lookups and inserts for
                                ' practices, requests, cost items and products go to the
                                ' practice's company database.
                                CespitiAzioni = New FunzioniCespiti(LoginAS)
                                Dim FunzConti As New FunzioniAnagraficheCoge(LoginAS)
                                Dim FunzProdotti As New FunzioniProdotti(LoginAS)
                                DBDataAS.ConnectionString = LoginAS.DBAziendaString
                                ' The connection string comes from the practice company's login.
                                DBDataAS.Open()
                                DBDataTranAS = DBDataAS.BeginTransaction

                                ' The practice key comes from the activity's
                                ' ChiaveTestataRiferimento. A blank result aborts the decision and
                                ' rolls back this practice.
                                PraticaAppr = CespitiAzioni.RecuperaPratica(DBDataAS, DBDataTranAS, att.ChiaveTestataRiferimento, UsaDittaPerCespiti)
                                If PraticaAppr.Chiave <= 0 Then Throw New Exception("er_RecuperaPratica_" & att.ChiaveTestataRiferimento)
                                ' A practice with no linked request (ChiaveRichiesta <= 0) is left
                                ' unchanged.
                                If PraticaAppr.ChiaveRichiesta > 0 Then
                                    ' The request's current fields are read so that they can be
                                    ' written back unchanged, with only the state replaced.
                                    RichiestaAppr = CespitiAzioni.RecuperaNuovaRichiesta(DBDataAS, DBDataTranAS, PraticaAppr.ChiaveRichiesta, UsaDittaPerCespiti)
                                    If RichiestaAppr.Chiave <= 0 Then Throw New Exception("er_RecuperaRichiesta_" & PraticaAppr.ChiaveRichiesta)

                                    ' A pending decision matches no case. The practice and the
                                    ' request then stay as they are, and the transaction is
                                    ' committed with no writes from this branch.
                                    Select Case Approvato
                                        Case approvazioneProject.Approvato
                                            'Approvo Richiesta
                                            If CespitiAzioni.ModificaNuovaRichiesta(DBDataAS, DBDataTranAS, RichiestaAppr.Chiave,
                                                           RichiestaAppr.Oggetto, RichiestaAppr.Descrizione,
                                                           FunzioniCespiti.StatoRichiesta.Approvata,
                                                           RichiestaAppr.UtenteAssegnato, RichiestaAppr.DataAssegnazione,
                                                           RichiestaAppr.DataRilascio, RichiestaAppr.UtenteRilascio,
                                                           RichiestaAppr.UtenteImmissione, UsaDittaNuovo) = False Then
                                                Throw New Exception("er_ModificaNuovaRichiesta_" & RichiestaAppr.Chiave)
                                            End If

                                            'CAMBIO STATO PRATICA
                                            If CespitiAzioni.CambiaStatoPratica(DBDataAS, DBDataTranAS, PraticaAppr.Chiave, FunzioniCespiti.StatoPratica.Approvata, UsaDittaPerCespiti, False) = False Then
                                                Throw New Exception("er_CambiaStatoPratica_" & PraticaAppr.Chiave)
                                            End If
                                            'INS ATT di approvazione
                                            If InserisciAttivitaCambioStatoPratica(DBDataAS, DBDataTranAS, tck, 0, PraticaAppr.ChiaveTicket, FunzioniCespiti.StatoPratica.Approvata, att, Nothing, Nothing) = False Then
                                                ' The state-change activity is written through the
                                                ' other company's transaction, while it refers to
                                                ' the ticket read from the caller's database.
                                                Throw New Exception("er_InserisciAttivitaCambioStatoPratica_" & tck.Chiave)
                                            End If
                                            'SE NN ESISTE RECUPERO PRIMA CENTRO E VOCE DEL PRIMM ATTIVITA CHE HO APPROVATO
                                            'E LO METTO SULLA FATTURA DI VENDITA E SU ATTIVO
                                            xCdC = ""
                                            xVdC = ""
                                            xCdA = ""
                                            xCSV = ""
                                            ' The practice rows are read after the practice state
                                            ' change, in the same transaction.
                                            ListaAttRif = CespitiAzioni.RecuperaListaAttivitaPratica(DBDataAS, DBDataTranAS, PraticaAppr.Chiave, UsaDittaPerCespiti, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                                            ' A practice with no rows creates nothing and looks up
                                            ' the order user with a blank cost centre and cost
                                            ' item.
                                            If ListaAttRif.Count > 0 Then
                                                ' The first approved row with a cost centre sets
                                                ' both xCdC and xVdC. beck stops later rows from
                                                ' replacing them.
                                                Dim beck As Boolean = False
                                                For Each attAtt As FunzioniCespiti.Attivita In ListaAttRif
                                                    ' Cost centre and cost item are taken together from
                                                    ' one row. A later row with a different cost centre
                                                    ' does not replace them.
                                                    If attAtt.Approvata = PWKernel.FunzioniCespiti.ApprovazioneAttivitaPratica.Approvata AndAlso
                                                            attAtt.CentroDiCosto <> "" AndAlso beck = False Then
                                                        xCdC = attAtt.CentroDiCosto
                                                        xVdC = attAtt.VoceDiCosto
                                                        beck = True
                                                    End If
                                                    ' Every approved Asset row gets a newly coded
                                                    ' product and asset. A row naming an existing asset
                                                    ' only supplies cost centre, cost item and accounts
                                                    ' that are still blank.
                                                    If attAtt.Approvata = PWKernel.FunzioniCespiti.ApprovazioneAttivitaPratica.Approvata AndAlso
                                                            attAtt.TipoRiga = PWKernel.FunzioniCespiti.TipoRigaPratica.Asset Then
                                                        ' Stays a single space, not empty, when no cost item
                                                        ' is known yet.
                                                        Dim CatZ As String = " "
                                                        ' The asset category follows the cost item known at
                                                        ' this point, so row order matters. With rows [Asset
                                                        ' A with no cost centre, Classica with cost centre
                                                        ' C1 and cost item V1], A is processed before V1 is
                                                        ' known and gets category " ". With the order
                                                        ' reversed, A gets the category of V1.
                                                        If If(xVdC, "").Trim <> "" Then
                                                            CatZ = If(FunzConti.RecuperaVoceDiCosto(DBDataAS, DBDataTranAS, If(xVdC, "").Trim, True).CodCategContCesp, "").Trim
                                                        End If

                                                        'CERCO SE CESPITE ESISTE
                                                        Dim CesExst As New PWKernel.FunzioniProdotti.Prodotto
                                                        ' A row that names an existing asset must point to a
                                                        ' product that exists, and a missing product aborts
                                                        ' the decision.
                                                        If If(attAtt.Cespite, "").Trim <> "" Then
                                                            CesExst = FunzProdotti.PrelevaProdotto(DBDataAS, DBDataTranAS, If(attAtt.Cespite, "").Trim, False, False)
                                                            If If(CesExst.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & If(attAtt.Cespite, "").Trim)
                                                            ' Values already collected win. The existing product
                                                            ' only fills blanks, and what it fills stays for the
                                                            ' later rows of the same practice.
                                                            If If(xCdC, "").Trim = "" Then xCdC = If(CesExst.CentroDiCosto, "").Trim
                                                            If If(xVdC, "").Trim = "" Then xVdC = If(CesExst.VoceDiCosto, "").Trim
                                                            If If(xCdA, "").Trim = "" Then xCdA = If(CesExst.ContoStandardAcquisti, "").Trim
                                                            If If(xCSV, "").Trim = "" Then xCSV = If(CesExst.ContoStandardVendite, "").Trim
                                                        End If 'SE CESPITE SPECIFICATO

                                                        'DEVO CREARE UN CESPITE
                                                        Dim xCod As String = ""
                                                        Dim trovato As Boolean = False
                                                        Dim CesNoEx As New PWKernel.FunzioniProdotti.Prodotto
                                                        ' Codes are drawn until one has no existing product.
                                                        ' An empty code throws instead of looping.
                                                        While trovato = False
                                                            ' Codes come from CostruisciCodiceAsset for the
                                                            ' ticket's company of origin. Each candidate is
                                                            ' checked against existing products before use.
                                                            xCod = CostruisciCodiceAsset(DBDataAS, DBDataTranAS, tck.DittaOrigine)
                                                            If If(xCod, "").Trim = "" Then Throw New Exception("er_CostruisciCodiceAsset")
                                                            ' A blank Codice means no product has this code,
                                                            ' which ends the loop with xCod free.
                                                            CesNoEx = FunzProdotti.PrelevaProdotto(DBDataAS, DBDataTranAS, xCod, False, False)
                                                            If If(CesNoEx.Codice, "").Trim = "" Then trovato = True
                                                        End While
                                                        ' xCodi repeats the same new code for another
                                                        ' argument of the product insert.
                                                        Dim xCodi As String = xCod
                                                        ' xDesCod starts as the row's product text. Only
                                                        ' this copy is trimmed and shortened, while
                                                        ' attAtt.Prodotto is also passed unchanged.
                                                        Dim xDesCod As String = attAtt.Prodotto
                                                        ' The short description defaults to 255 characters
                                                        ' unless LNGMAX_PRODOTTI_DESCRIZIONEBREVE sets
                                                        ' another length. For example, a 300-character name
                                                        ' with a limit of 255 keeps its first 255 characters
                                                        ' after trimming. A non-numeric parameter makes CInt
                                                        ' throw.
                                                        Dim MaxLNGDescrizioneBreve As Integer = 255
                                                        If parRow.ContainsKey("LNGMAX_PRODOTTI_DESCRIZIONEBREVE") AndAlso
                                                              If(parRow("LNGMAX_PRODOTTI_DESCRIZIONEBREVE"), "").Trim <> "" Then
                                                            MaxLNGDescrizioneBreve = CInt(parRow("LNGMAX_PRODOTTI_DESCRIZIONEBREVE"))
                                                        End If
                                                        If If(xDesCod, "").Trim.Length > MaxLNGDescrizioneBreve Then
                                                            ' Shortening happens only when the trimmed text
                                                            ' exceeds the limit. Shorter text keeps its original
                                                            ' spacing.
                                                            xDesCod = If(xDesCod, "").Trim.Substring(0, MaxLNGDescrizioneBreve)
                                                        End If
                                                        ' The product insert takes a long positional
                                                        ' argument list. It includes the new code, the row's
                                                        ' product text and unit of measure, MagCes, the
                                                        ' collected accounts xCdA and xCSV, the cost item
                                                        ' xVdC and the cost centre xCdC. A change to this
                                                        ' call must keep every argument in its exact
                                                        ' position.
                                                        If FunzProdotti.InserisciProdotto(DBDataAS, DBDataTranAS, xCod,
                                                                                 xCod, "", "", "", xCodi, 0,
                                                                                 attAtt.Prodotto, "", attAtt.UM, "", "", "", "", 0, "",
                                                                                 "CE", "", xDesCod, "", attAtt.UM, 1, "",
                                                                                 "", "", False, "", "", "", "",
                                                                                 "", "", "", "", 0, False, MagCes, xCdA, xCSV, 0, 0, 0, 0, "", True,
                                                                                UsaDittaPerCespiti, False, 0, "", 0, False, FunzioniProdotti.LivelloProdotto.NonImpostato,
                                                                                "", "", "", "", FunzioniProdotti.UtilizzaRae.NonImpostato, FunzioniProdotti.UtilizzaConfezione.NoUtilizzo, xVdC,
                                                                                0, "", False, "", "", 0, FunzioniProdotti.UtilizzareAdr.NonImpostato, "", 0, 0, "", 0, 0, "",
                                                                                xCdC, FunzioniProdotti.OriginePreferenziale.NonImpostato, "", "", "") = False Then
                                                            Throw New Exception("erInserisciProdotto_" & xCod)
                                                        End If
                                                        ' The asset is created with the same code as the
                                                        ' product, together with the row's product text, the
                                                        ' category CatZ and the row's family.
                                                        If CespitiAzioni.InserisciCespite(DBDataAS, DBDataTranAS, xCod, xCod, "", attAtt.Prodotto,
                                                                                   False, 0, "", "", False, "", "", 0, 0, 0, CatZ, "",
                                                                                   "", 0, 0, 0, 0, 0, "",
                                                                                   "", False, 0, "", attAtt.Famiglia, "", UsaDittaNuovo) = False Then
                                                            ' A failed asset insert rolls back the product
                                                            ' inserted just before it, because both are in this
                                                            ' practice's transaction.
                                                            Throw New Exception("er_InserisciCespite_" & xCod)
                                                        End If
                                                        ' The row gets the new code and becomes Classica, so
                                                        ' a later pass over this practice no longer treats
                                                        ' it as an Asset row to create.
                                                        If CespitiAzioni.ModificaAttivitaPratica(DBDataAS, DBDataTranAS, attAtt.Chiave, attAtt.Note, xCod,
                                                                                            FunzioniCespiti.TipoRigaPratica.Classica, attAtt.Cespite, attAtt.TipoAtt,
                                                                                            attAtt.CentroDiCosto, attAtt.VoceDiCosto, attAtt.Fornitore, attAtt.DescFornitore, attAtt.Componenti,
                                                                                            attAtt.QTANecessaria, attAtt.CUPrevisto, attAtt.DataConsPrevista,
                                                                                            attAtt.PeriodoConsPrevisto, attAtt.Oggetto, attAtt.Valuta, attAtt.IncrementoVita,
                                                                                            attAtt.ConfermaPrz, attAtt.Approvata, attAtt.UM, UsaDittaPerCespiti, attAtt.Rateale,
                                                                                           attAtt.PeriodoRate, attAtt.NumRate, attAtt.DataInizioRate, attAtt.Famiglia, parRowCes) = False Then
                                                            ' If the row update fails after the product and the
                                                            ' asset were created, all three changes are rolled
                                                            ' back in this practice's transaction.
                                                            Throw New Exception("er_Modificaattivitapratica_" & attAtt.Chiave)
                                                        End If
                                                    End If
                                                Next
                                            End If
                                            'ho ricavato il centro di costo
                                            'adesso imposto l'utente che ha emesso l'ordine
                                            ListaColCent = New Specialized.StringCollection
                                            ' These are raw SQL fragments, so quotes are doubled.
                                            ' A value A'B becomes 'A''B'. Only budget rows with an
                                            ' empty STATO and matching cost centre and topic
                                            ' qualify.
                                            ListaColCent.Add("(STATO IS NULL OR STATO = '')")
                                            ListaColCent.Add("CENTRODICOSTO='" & If(xCdC, "").Replace("'", "''") & "' AND ARGOMENTO='" & If(tck.Argomento, "").Replace("'", "''") & "'")
                                            ' Finds UTENTEORDINE in dt_ces_scabud where
                                            ' VOCEDICOSTO equals xVdC and the two conditions above
                                            ' hold, using the practice company's connection
                                            ' string. For example, cost item V1, cost centre C1
                                            ' and topic T match a row with those three values and
                                            ' an empty STATO.
                                            utenordine = CStr(Utility.GetCodeValue(LoginAS.DBAziendaString, "dt_ces_scabud", xVdC, "VOCEDICOSTO", "UTENTEORDINE", False, ListaColCent, ""))
                                            'verifica esistenza utente che ha emesso l'ordine
                                            If utenordine <> "" Then
                                                ' The parent ticket is reassigned on the caller's
                                                ' connection DBData. This change therefore stays in
                                                ' the caller's transaction even though the practice
                                                ' itself is committed in its own company.
                                                CompAssegnatoPrecedente = utenordine
                                                ' The parent's current involved users and state are
                                                ' passed along with the new assignee.
                                                If AssegnaTicket(DBData, DBDataTran, tckpadre.Chiave, utenordine, "", tckpadre.UtentiCoinvolti, tckpadre.StatoTicket) = False Then
                                                    Throw New Exception("er_AssegnaTicket_" & tckpadre.Chiave)
                                                End If
                                            Else
                                                'se non esiste assegna a operatore responsabile 
                                                CompAssegnatoPrecedente = tck.UtenteImmissione
                                                ' Without an order user, the creator of the approval
                                                ' ticket becomes the parent's assignee.
                                                If AssegnaTicket(DBData, DBDataTran, tckpadre.Chiave, tck.UtenteImmissione, "", tckpadre.UtentiCoinvolti, tckpadre.StatoTicket) = False Then
                                                    Throw New Exception("er_AssegnaTicket_" & tckpadre.Chiave)
                                                End If
                                            End If
                                        ' Rejection only marks request and practice as not
                                        ' approved. No assets are created and no reassignment
                                        ' happens.
                                        Case approvazioneProject.NonApprovvato
                                            'Non Approvo Richiesta
                                            If CespitiAzioni.ModificaNuovaRichiesta(DBDataAS, DBDataTranAS, RichiestaAppr.Chiave,
                                                           RichiestaAppr.Oggetto, RichiestaAppr.Descrizione,
                                                           FunzioniCespiti.StatoRichiesta.NonApprovata,
                                                           RichiestaAppr.UtenteAssegnato, RichiestaAppr.DataAssegnazione,
                                                           RichiestaAppr.DataRilascio, RichiestaAppr.UtenteRilascio,
                                                           RichiestaAppr.UtenteImmissione, UsaDittaPerCespiti) = False Then
                                                ' Rejection writes NonApprovata on the request and
                                                ' keeps its other fields as read.
                                                Throw New Exception("er_ModificaNuovaRichiesta_" & RichiestaAppr.Chiave)
                                            End If

                                            'CAMBIO STATO PRATICA
                                            If CespitiAzioni.CambiaStatoPratica(DBDataAS, DBDataTranAS, PraticaAppr.Chiave, FunzioniCespiti.StatoPratica.NonApprovata, UsaDittaPerCespiti, False) = False Then
                                                Throw New Exception("er_CambiaStatoPratica_" & PraticaAppr.Chiave)
                                            End If

                                            'INS ATT di non approvazione
                                            If InserisciAttivitaCambioStatoPratica(DBDataAS, DBDataTranAS, tck, 0, PraticaAppr.ChiaveTicket, FunzioniCespiti.StatoPratica.NonApprovata, att, Nothing, Nothing) = False Then
                                                ' The rejection is recorded as a state-change
                                                ' activity, as approval is.
                                                Throw New Exception("er_InserisciAttivitaCambioStatoPratica_" & tck.Chiave)
                                            End If
                                    End Select
                                End If
                                ' Each practice of another company is committed on its own,
                                ' independent of DBDataTran.
                                DBDataTranAS.Commit()
                                ' Closed right after the commit. The Finally block closes it only
                                ' when an exception left it open.
                                DBDataAS.Close()
                              Catch ex As Exception
                                ' No logging in this handler. The outer handler logs the rethrown
                                ' error and returns False.
                                If DBDataTranAS IsNot Nothing AndAlso DBDataTranAS.Connection IsNot Nothing Then DBDataTranAS.Rollback()
                                ' Throw without an argument passes the same exception on with its
                                ' original stack trace.
                                Throw
                              Finally
                                If DBDataAS IsNot Nothing AndAlso DBDataAS.State <> ConnectionState.Closed Then
                                    DBDataAS.Close()
                                End If
                              End Try
                            Else
                                ' Same-company practice: everything below runs on the caller's
                                ' connection and transaction, so no commit happens here.
                                Dim FunzConti As New FunzioniAnagraficheCoge(Login)
                                Dim FunzProdotti As New FunzioniProdotti(Login)
                                CespitiAzioni = New FunzioniCespiti(Login)
                                PraticaAppr = CespitiAzioni.RecuperaPratica(DBData, DBDataTran, att.ChiaveTestataRiferimento, UsaDittaPerCespiti)
                                If PraticaAppr.Chiave <= 0 Then Throw New Exception("er_RecuperaPratica_" & att.ChiaveTestataRiferimento)
                                ' A practice without a linked request is skipped, as in the
                                ' other-company branch.
                                If PraticaAppr.ChiaveRichiesta > 0 Then
                                    RichiestaAppr = CespitiAzioni.RecuperaNuovaRichiesta(DBData, DBDataTran, PraticaAppr.ChiaveRichiesta, UsaDittaPerCespiti)
                                    If RichiestaAppr.Chiave <= 0 Then Throw New Exception("er_RecuperaRichiesta_" & PraticaAppr.ChiaveRichiesta)

                                    Select Case Approvato
                                        Case approvazioneProject.Approvato
                                            'Approvo Richiesta
                                            If CespitiAzioni.ModificaNuovaRichiesta(DBData, DBDataTran, RichiestaAppr.Chiave,
                                                           RichiestaAppr.Oggetto, RichiestaAppr.Descrizione,
                                                           FunzioniCespiti.StatoRichiesta.Approvata,
                                                           RichiestaAppr.UtenteAssegnato, RichiestaAppr.DataAssegnazione,
                                                           RichiestaAppr.DataRilascio, RichiestaAppr.UtenteRilascio,
                                                           RichiestaAppr.UtenteImmissione, UsaDittaNuovo) = False Then
                                                Throw New Exception("er_ModificaNuovaRichiesta_" & RichiestaAppr.Chiave)
                                            End If

                                            'CAMBIO STATO PRATICA
                                            If CespitiAzioni.CambiaStatoPratica(DBData, DBDataTran, PraticaAppr.Chiave, FunzioniCespiti.StatoPratica.Approvata, UsaDittaPerCespiti, True) = False Then
                                                Throw New Exception("er_CambiaStatoPratica_" & PraticaAppr.Chiave)
                                            End If

                                            'SE NN ESISTE RECUPERO PRIMA CENTRO E VOCE DEL PRIMM ATTIVITA CHE HO APPROVATO
                                            'E LO METTO SULLA FATTURA DI VENDITA E SU ATTIVO
                                            xCdC = ""
                                            xVdC = ""
                                            xCdA = ""
                                            xCSV = ""
                                            ListaAttRif = CespitiAzioni.RecuperaListaAttivitaPratica(DBData, DBDataTran, PraticaAppr.Chiave, UsaDittaPerCespiti, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                                            If ListaAttRif.Count > 0 Then
                                                Dim beck As Boolean = False
                                                For Each attAtt As FunzioniCespiti.Attivita In ListaAttRif
                                                    If attAtt.Approvata = PWKernel.FunzioniCespiti.ApprovazioneAttivitaPratica.Approvata AndAlso
                                                            attAtt.CentroDiCosto <> "" AndAlso beck = False Then
                                                        xCdC = attAtt.CentroDiCosto
                                                        xVdC = attAtt.VoceDiCosto
                                                        beck = True
                                                    End If
                                                    ' Approved Asset rows are turned into new products
                                                    ' and assets on the caller's connection.
                                                    If attAtt.Approvata = PWKernel.FunzioniCespiti.ApprovazioneAttivitaPratica.Approvata AndAlso attAtt.TipoRiga = FunzioniCespiti.TipoRigaPratica.Asset Then

                                                        ' Starts as a single space and takes the category of
                                                        ' the cost item known so far, with the same
                                                        ' row-order effect as in the other-company branch.
                                                        Dim CatZ As String = " "
                                                        If If(xVdC, "").Trim <> "" Then
                                                            CatZ = If(FunzConti.RecuperaVoceDiCosto(DBData, DBDataTran, If(xVdC, "").Trim, True).CodCategContCesp, "").Trim
                                                        End If

                                                        'CERCO SE CESPITE ESISTE
                                                        Dim CesExst As New PWKernel.FunzioniProdotti.Prodotto
                                                        If If(attAtt.Cespite, "").Trim <> "" Then

                                                            CesExst = FunzProdotti.PrelevaProdotto(DBData, DBDataTran, If(attAtt.Cespite, "").Trim, False, False)
                                                            If If(CesExst.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & If(attAtt.Cespite, "").Trim)
                                                            If If(xCdC, "").Trim = "" Then xCdC = If(CesExst.CentroDiCosto, "").Trim
                                                            If If(xVdC, "").Trim = "" Then xVdC = If(CesExst.VoceDiCosto, "").Trim
                                                            If If(xCdA, "").Trim = "" Then xCdA = If(CesExst.ContoStandardAcquisti, "").Trim
                                                            If If(xCSV, "").Trim = "" Then xCSV = If(CesExst.ContoStandardVendite, "").Trim
                                                        End If 'SE CESPITE SPECIFICATO

                                                        'DEVO CREARE UN CESPITE
                                                        Dim xCod As String = ""
                                                        Dim trovato As Boolean = False
                                                        Dim CesNoEx As New PWKernel.FunzioniProdotti.Prodotto
                                                        While trovato = False
                                                            ' Codes here are built for the current company
                                                            ' rather than for the ticket's company of origin.
                                                            xCod = CostruisciCodiceAsset(DBData, DBDataTran, Login.Azienda)
                                                            If If(xCod, "").Trim = "" Then Throw New Exception("er_CostruisciCodiceAsset")
                                                            ' The loop ends at the first code with no existing
                                                            ' product.
                                                            CesNoEx = FunzProdotti.PrelevaProdotto(DBData, DBDataTran, xCod, False, False)
                                                            If If(CesNoEx.Codice, "").Trim = "" Then trovato = True
                                                        End While
                                                        Dim xCodi As String = xCod
                                                        Dim xDesCod As String = attAtt.Prodotto
                                                        Dim MaxLNGDescrizioneBreve As Integer = 255
                                                        If parRow.ContainsKey("LNGMAX_PRODOTTI_DESCRIZIONEBREVE") AndAlso
                                                                 If(parRow("LNGMAX_PRODOTTI_DESCRIZIONEBREVE"), "").Trim <> "" Then
                                                            MaxLNGDescrizioneBreve = CInt(parRow("LNGMAX_PRODOTTI_DESCRIZIONEBREVE"))
                                                        End If
                                                        If If(xDesCod, "").Trim.Length > MaxLNGDescrizioneBreve Then
                                                            xDesCod = If(xDesCod, "").Trim.Substring(0, MaxLNGDescrizioneBreve)
                                                        End If

                                                        ' Same positional product insert as in the
                                                        ' other-company branch, on the caller's transaction.
                                                        If FunzProdotti.InserisciProdotto(DBData, DBDataTran, xCod,
                                                                                 xCod, "", "", "", xCodi, 0,
                                                                                 attAtt.Prodotto, "", attAtt.UM, "", "", "", "", 0, "",
                                                                                 "CE", "", xDesCod, "", attAtt.UM, 1, "",
                                                                                 "", "", False, "", "", "", "",
                                                                                 "", "", "", "", 0, False, MagCes, xCdA, xCSV, 0, 0, 0, 0, "", True,
                                                                                UsaDittaPerCespiti, False, 0, "", 0, False, FunzioniProdotti.LivelloProdotto.NonImpostato,
                                                                                "", "", "", "", FunzioniProdotti.UtilizzaRae.NonImpostato, FunzioniProdotti.UtilizzaConfezione.NoUtilizzo, xVdC,
                                                                                0, "", False, "", "", 0, FunzioniProdotti.UtilizzareAdr.NonImpostato, "", 0, 0, "", 0, 0, "",
                                                                                xCdC, FunzioniProdotti.OriginePreferenziale.NonImpostato, "", "", "") = False Then
                                                            Throw New Exception("erInserisciProdotto_" & xCod)
                                                        End If

                                                        ' The asset reuses the product code.
                                                        If CespitiAzioni.InserisciCespite(DBData, DBDataTran, xCod, xCod, "", attAtt.Prodotto,
                                                                                   False, 0, "", "", False, "", "", 0, 0, 0, CatZ, "",
                                                                                   "", 0, 0, 0, 0, 0, "",
                                                                                   "", False, 0, "", attAtt.Famiglia, "", UsaDittaNuovo) = False Then
                                                            Throw New Exception("er_InserisciCespite_" & xCod)
                                                        End If
                                                        ' The row is rewritten with all of its own values
                                                        ' except the new code and the Classica row type.
                                                        If CespitiAzioni.ModificaAttivitaPratica(DBData, DBDataTran, attAtt.Chiave, attAtt.Note, xCod,
                                                                                            FunzioniCespiti.TipoRigaPratica.Classica, attAtt.Cespite, attAtt.TipoAtt,
                                                                                            attAtt.CentroDiCosto, attAtt.VoceDiCosto, attAtt.Fornitore, attAtt.DescFornitore, attAtt.Componenti,
                                                                                            attAtt.QTANecessaria, attAtt.CUPrevisto, attAtt.DataConsPrevista,
                                                                                            attAtt.PeriodoConsPrevisto, attAtt.Oggetto, attAtt.Valuta, attAtt.IncrementoVita,
                                                                                            attAtt.ConfermaPrz, attAtt.Approvata, attAtt.UM, UsaDittaPerCespiti, attAtt.Rateale,
                                                                                           attAtt.PeriodoRate, attAtt.NumRate, attAtt.DataInizioRate, attAtt.Famiglia, parRowCes) = False Then
                                                            Throw New Exception("er_Modificaattivitapratica_" & attAtt.Chiave)
                                                        End If

                                                    End If
                                                Next
                                            End If
                                            'ho ricavato il centro di costo
                                            'adesso imposto l'utente che ha emesso l'ordine
                                            ListaColCent = New Specialized.StringCollection
                                            ListaColCent.Add("(STATO IS NULL OR STATO = '')")
                                            ListaColCent.Add("CENTRODICOSTO='" & If(xCdC, "").Replace("'", "''") & "' AND ARGOMENTO='" & If(tck.Argomento, "").Replace("'", "''") & "'")
                                            ' Passes True in the position where the other-company
                                            ' branch passes False and the group lookup passes
                                            ' UsaDittaNuovo, and uses the current company's
                                            ' connection string.
                                            utenordine = CStr(Utility.GetCodeValue(Login.DBAziendaString, "dt_ces_scabud", xVdC, "VOCEDICOSTO", "UTENTEORDINE", True, ListaColCent, ""))
                                            'verifica esistenza utente che ha emesso l'ordine
                                            If utenordine <> "" Then
                                                CompAssegnatoPrecedente = utenordine
                                                ' As above, the parent is reassigned within the
                                                ' caller's transaction.
                                                If AssegnaTicket(DBData, DBDataTran, tckpadre.Chiave, utenordine, "", tckpadre.UtentiCoinvolti, tckpadre.StatoTicket) = False Then
                                                    Throw New Exception("er_AssegnaTicket_" & tckpadre.Chiave)
                                                End If
                                            Else
                                                'se non esiste assegna a operatore responsabile 
                                                CompAssegnatoPrecedente = tck.UtenteImmissione
                                                If AssegnaTicket(DBData, DBDataTran, tckpadre.Chiave, tck.UtenteImmissione, "", tckpadre.UtentiCoinvolti, tckpadre.StatoTicket) = False Then
                                                    Throw New Exception("er_AssegnaTicket_" & tckpadre.Chiave)
                                                End If
                                            End If
                                        ' Rejection of a same-company practice changes only the
                                        ' request and practice states, and no activity is
                                        ' inserted.
                                        Case approvazioneProject.NonApprovvato
                                            'Non Approvo Richiesta
                                            If CespitiAzioni.ModificaNuovaRichiesta(DBData, DBDataTran, RichiestaAppr.Chiave,
                                                           RichiestaAppr.Oggetto, RichiestaAppr.Descrizione,
                                                           FunzioniCespiti.StatoRichiesta.NonApprovata,
                                                           RichiestaAppr.UtenteAssegnato, RichiestaAppr.DataAssegnazione,
                                                           RichiestaAppr.DataRilascio, RichiestaAppr.UtenteRilascio,
                                                           RichiestaAppr.UtenteImmissione, UsaDittaNuovo) = False Then
                                                Throw New Exception("er_ModificaNuovaRichiesta_" & RichiestaAppr.Chiave)
                                            End If

                                            'CAMBIO STATO PRATICA
                                            If CespitiAzioni.CambiaStatoPratica(DBData, DBDataTran, PraticaAppr.Chiave, FunzioniCespiti.StatoPratica.NonApprovata, UsaDittaNuovo, True) = False Then
                                                Throw New Exception("er_CambiaStatoPratica_" & PraticaAppr.Chiave)
                                            End If

                                    End Select
                                End If
                            End If
                    End Select
                End If
            Next

            '-------------------------------------------------------------------------
            'se il ticket non è più in attesa lo chiudo
            '-------------------------------------------------------------------------
            If Approvato <> approvazioneProject.inAttesa Then
                ' Only a rejection passes a specific negative-outcome closed state. It is taken
                ' from the class's default indexer for the ticket's topic and type, and approval
                ' passes Nothing.
                Dim stato As StatoPrj = If(Approvato = approvazioneProject.NonApprovvato, Me(tck.Argomento, tck.Tipo).ChiusoEsitoNeg, Nothing)

                ' Approval and rejection both close the ticket with outcome Risolto and the closed
                ' state for its topic and type.
                Dim ChiudiRes As String = ChiudiTicket(DBData, DBDataTran, tck.Chiave, Me(tck.Argomento, tck.Tipo).Chiuso, Esito.Risolto, Nothing, stato)
                ' ChiudiTicket reports failure as a non-blank string, not False.
                If ChiudiRes.Trim <> "" Then
                    Throw New Exception("er_ChiudiTicket_" & tck.Chiave)
                End If
            End If

            '-------------------------
            'AGGIORNO DATI COGGEST ...
            '-------------------------
            Dim Tip As Tipologia = RecuperaTipologia(DBData, DBDataTran, tck.Tipo)
            ' The type is read again from tck, which may have been reloaded after a leave release.
            ' An empty code aborts just before the category work.
            If If(Tip.Codice, "").Trim = "" Then Throw New Exception("er_TipologiaTicket_" & tck.Tipo)

            ' Categories not listed here, and decisions that a case skips, end the call with True
            ' after the ticket has been closed.
            Select Case Tip.Categoria
                ' Dashboard access acts on approval and rejection only.
                Case PWKernel.FunzioniTicket.Categoria.ApprovazioneAccessoDashBoard
                    'Con Approvato NonApprovvato si entra in questa casistica per rimuovere la dashboard allo stato iniziale a prescindere al valore passato in Extra
                    If Approvato <> approvazioneProject.Approvato AndAlso Approvato <> approvazioneProject.NonApprovvato Then
                        ' A pending decision leaves the dashboard request untouched, and the call
                        ' still returns True.
                        Exit Select
                    End If

                    ' Approval needs Extra. Rejection may pass Nothing, and DirectCast then yields
                    ' Nothing.
                    If Extra Is Nothing AndAlso Approvato = approvazioneProject.Approvato Then
                        ' This exception is caught by the method's own handler like any other, so
                        ' the caller receives False rather than the exception.
                        Throw New ArgumentNullException("Il valore extra deve essere valorizzato ed un'istanza di DashboardApprovalExtra", "Extra")
                    End If

                    ' The type must be exactly DashboardApprovalExtra. A derived type is rejected
                    ' as well.
                    If Extra IsNot Nothing AndAlso Extra.[GetType]() IsNot GetType(DashboardApprovalExtra) Then
                        ' A wrong Extra type is reported the same way and ends the call with
                        ' False.
                        Throw New ArgumentNullException("Il valore extra deve essere un'istanza di DashboardApprovalExtra", "Extra")
                    End If

                    ' On rejection with Extra set to Nothing, dashboardExtra is Nothing and is
                    ' never read, because only the approval call uses its Modules and Functions.
                    Dim dashboardExtra As DashboardApprovalExtra = DirectCast(Extra, DashboardApprovalExtra)

                    Dim WS As New FunzioniWS(Login)
                    ' The ticket's generic extra fields carry the mail, app and device values that
                    ' identify the mobile access request.
                    Dim listaParam As List(Of ParametroAggiuntivoTicket) = RecuperaListaParametriAggGenTicket(DBData, DBDataTran, tck.Chiave)
                    ' First throws when MAIL, APP or DISP is missing from the ticket's extra
                    ' fields, and the call then returns False.
                    Dim email As String = listaParam.First(Function(P) P.Nome = "MAIL").Valore
                    Dim app As String = listaParam.First(Function(P) P.Nome = "APP").Valore
                    Dim disp As String = listaParam.First(Function(P) P.Nome = "DISP").Valore
                    ' The lookup runs on the authorisation connection. Item3 of the result is the
                    ' request whose state is checked below.
                    Dim richiesta As Tuple(Of FunzioniWS.MobileUser, FunzioniWS.MobileDevice, FunzioniWS.MobileRequest) = WS.RecuperaRichiestaAccesso(DBAuth, DBAuthTran, email, disp, app)

                    ' A missing request, or a result without its request part, aborts after the
                    ' ticket has already been closed on the caller's transaction.
                    If richiesta Is Nothing OrElse richiesta.Item3 Is Nothing Then
                        Throw New Exception("er_RecuperaRichiestaAccesso_" & email & "_" & disp & "_" & app)
                    End If

                    ' Only a request still pending is changed. One already approved or rejected is
                    ' left alone, so repeating a decision does not apply it twice.
                    If richiesta.Item3.statoApprovazione <> StatoApprovazioneDoc.Approvato AndAlso richiesta.Item3.statoApprovazione <> StatoApprovazioneDoc.NonApprovato Then
                        ' Both calls act on the request found and use the system and authorisation
                        ' connections inside the caller's transactions.
                        If Approvato = approvazioneProject.NonApprovvato Then
                            'rimuovere dashboard allo stato iniziale del dispositivo
                            WS.RifiutaAccessoDashboard(DBSys, DBSysTran, DBAuth, DBAuthTran, richiesta.Item3)
                        ElseIf Approvato = approvazioneProject.Approvato Then
                            'dare all'utente la possibilità di visualizzare la dashboard
                            WS.ApprovaAccessoDashboard(DBSys, DBSysTran, DBAuth, DBAuthTran, richiesta.Item3, dashboardExtra.Modules, dashboardExtra.Functions)
                        End If
                    End If
                ' Same flow as the dashboard case, without any Extra check. Approval passes
                ' EntitaCollegate, which is Nothing when the caller omits it.
                Case PWKernel.FunzioniTicket.Categoria.ApprovazioneAccessoPortale
                    ' A pending decision leaves the portal request untouched.
                    If Approvato <> approvazioneProject.Approvato AndAlso Approvato <> approvazioneProject.NonApprovvato Then
                        Exit Select
                    End If

                    Dim WS As New FunzioniWS(Login)
                    Dim listaParam As List(Of ParametroAggiuntivoTicket) = RecuperaListaParametriAggGenTicket(DBData, DBDataTran, tck.Chiave)
                    Dim email As String = listaParam.First(Function(P) P.Nome = "MAIL").Valore
                    Dim app As String = listaParam.First(Function(P) P.Nome = "APP").Valore
                    Dim disp As String = listaParam.First(Function(P) P.Nome = "DISP").Valore
                    Dim richiesta As Tuple(Of FunzioniWS.MobileUser, FunzioniWS.MobileDevice, FunzioniWS.MobileRequest) = WS.RecuperaRichiestaAccesso(DBAuth, DBAuthTran, email, disp, app)

                    If richiesta Is Nothing OrElse richiesta.Item3 Is Nothing Then
                        Throw New Exception("er_RecuperaRichiestaAccesso_" & email & "_" & disp & "_" & app)
                    End If

                    ' As for the dashboard, a request that has already been decided is not changed
                    ' again.
                    If richiesta.Item3.statoApprovazione <> StatoApprovazioneDoc.Approvato AndAlso richiesta.Item3.statoApprovazione <> StatoApprovazioneDoc.NonApprovato Then
                        If Approvato = approvazioneProject.NonApprovvato Then
                            WS.RifiutaAccessoPortale(DBSys, DBSysTran, DBAuth, DBAuthTran, richiesta.Item3)
                        ElseIf Approvato = approvazioneProject.Approvato Then
                            WS.ApprovaAccessoPortale(DBSys, DBSysTran, DBAuth, DBAuthTran, richiesta.Item3, EntitaCollegate)
                        End If
                    End If
                ' Acts only when AggiornaStatoRichiesta was set, that is on rejection or on an
                ' approval whose calculation asked to continue. A final approval was already
                ' handled by the release above.
                Case PWKernel.FunzioniTicket.Categoria.ApprovazionePermessi
                    'SE TICKET APPROVAZIONE PRESENZE
                    If AggiornaStatoRichiesta Then
                        ' Stays InAttesa for a pending decision.
                        Dim StatoApp As FunzioniHR.Approvazione = FunzioniHR.Approvazione.InAttesa
                        ' Maps the ticket decision to the HR approval state: approval gives
                        ' Approvata and rejection gives NonApprovata.
                        Select Case Approvato
                            Case approvazioneProject.Approvato
                                StatoApp = FunzioniHR.Approvazione.Approvata
                            Case approvazioneProject.NonApprovvato
                                StatoApp = FunzioniHR.Approvazione.NonApprovata
                        End Select

                        ' The request lives in the ticket's company of origin, so a foreign origin
                        ' opens that company's database with its own transaction.
                        If tck.DittaOrigine <> Login.Azienda Then
                            Try
                                Dim Ditta As FunzioniPegasoWeb.StrutturaAzienda = FunzioniPW.RecuperaAzienda(tck.DittaOrigine)
                                If Ditta.Codice = "" Then Throw New Exception("er_RecuperaAzienda_" & tck.DittaOrigine)

                                LoginAS = Nothing
                                LoginAS = Utility.CaricaLoginEseguibili(Ditta.Codice, New Hashtable, "")
                                LoginAS.Utente = Login.Utente
                                LoginAS.DipendenteHR = Login.DipendenteHR
                                LoginAS.NomeUtente = Login.NomeUtente
                                LoginAS.CognomeUtente = Login.CognomeUtente

                                ' A fresh connection is opened for this block, and nothing opened
                                ' in the earlier leave or practice blocks is reused.
                                DBDataAS = New OdbcConnection
                                DBDataAS.ConnectionString = LoginAS.DBAziendaString
                                DBDataAS.Open()

                                DBDataTranAS = DBDataAS.BeginTransaction

                                Dim FunzHR As New FunzioniHR(LoginAS)
                                ' The request is found by ticket key and stamped with the current
                                ' time and user.
                                If FunzHR.CambiaStatoApprovazioneRichiestaDaTicket(DBDataAS, DBDataTranAS, tck.Chiave, StatoApp, DateTime.Now, Login.Utente) = False Then
                                    Throw New Exception("er_RecuperaAzienda_" & tck.DittaOrigine)
                                End If

                                ' Committed here, independently of the caller's transactions.
                                DBDataTranAS.Commit()

                                DBDataAS.Close()
                            Catch ex As Exception
                                'Provvedo a localizzare al viewer log l'errore perchè lo ispeziono ottenendo il messaggio e lo stacktrace approfondito
                                Utility.LogRecord(ex, Login.Utente)
                                ' Rolls back only this block's transaction, and the rethrown error
                                ' ends the call with False.
                                If DBDataTranAS IsNot Nothing AndAlso DBDataTranAS.Connection IsNot Nothing Then DBDataTranAS.Rollback()
                                Throw ex
                            Finally
                                If DBDataAS IsNot Nothing AndAlso DBDataAS.State <> ConnectionState.Closed Then
                                    DBDataAS.Close()
                                End If
                            End Try
                        Else
                            ' Same-company path: the state change is written within the caller's
                            ' transaction.
                            Dim FunzHR As New FunzioniHR(Login)

                            If FunzHR.CambiaStatoApprovazioneRichiestaDaTicket(DBData, DBDataTran, tck.Chiave, StatoApp, DateTime.Now, Login.Utente) = False Then
                                Throw New Exception("er_RecuperaAzienda_" & tck.DittaOrigine)
                            End If
                        End If
                    End If

                ' Writes the final guest approval state and passes the badge code assigned or read
                ' earlier, or empty text.
                Case PWKernel.FunzioniTicket.Categoria.ApprovazioneAccesso

                    ' Pending decisions keep InAttesa. The badge code passed below is empty when
                    ' no badge was assigned.
                    Dim StatoApp As FunzioniGestioneAccessiHR.StatoApprovazione = FunzioniGestioneAccessiHR.StatoApprovazione.InAttesa
                    Select Case Approvato
                        Case approvazioneProject.Approvato
                            StatoApp = FunzioniGestioneAccessiHR.StatoApprovazione.Confermato
                        Case approvazioneProject.NonApprovvato
                            StatoApp = FunzioniGestioneAccessiHR.StatoApprovazione.Rifiutato
                    End Select

                    ' As in the other blocks, a ticket of another company means a separate
                    ' connection and transaction for this write.
                    If tck.DittaOrigine <> Login.Azienda Then
                        Try
                            Dim Ditta As FunzioniPegasoWeb.StrutturaAzienda = FunzioniPW.RecuperaAzienda(tck.DittaOrigine)
                            If Ditta.Codice = "" Then Throw New Exception("er_RecuperaAzienda_" & tck.DittaOrigine)

                            LoginAS = Nothing
                            LoginAS = Utility.CaricaLoginEseguibili(Ditta.Codice, New Hashtable, "")
                            LoginAS.Utente = Login.Utente
                            LoginAS.DipendenteHR = Login.DipendenteHR
                            LoginAS.NomeUtente = Login.NomeUtente
                            LoginAS.CognomeUtente = Login.CognomeUtente

                            DBDataAS = New OdbcConnection
                            DBDataAS.ConnectionString = LoginAS.DBAziendaString
                            DBDataAS.Open()

                            DBDataTranAS = DBDataAS.BeginTransaction

                            Dim FunzAcc As New FunzioniGestioneAccessiHR(LoginAS)
                            ' CodiceOspite is looked up in the other company's database, not the
                            ' current one.
                            If FunzAcc.ImpostaApprovazioneospite(DBDataAS, DBDataTranAS, CodiceOspite, StatoApp, DateTime.Now, Login.Utente, If(BadgeOsp.Codice, "").Trim) = False Then
                                Throw New Exception("er_ImpostaApprovazioneospite_" & CodiceOspite)
                            End If
                            DBDataTranAS.Commit()
                            DBDataAS.Close()
                        Catch ex As Exception
                            'Provvedo a localizzare al viewer log l'errore perchè lo ispeziono ottenendo il messaggio e lo stacktrace approfondito
                            Utility.LogRecord(ex, Login.Utente)
                            If DBDataTranAS IsNot Nothing AndAlso DBDataTranAS.Connection IsNot Nothing Then DBDataTranAS.Rollback()
                            Throw ex
                        Finally
                            If DBDataAS IsNot Nothing AndAlso DBDataAS.State <> ConnectionState.Closed Then
                                DBDataAS.Close()
                            End If
                        End Try
                    Else
                        Dim FunzAcc As New FunzioniGestioneAccessiHR(Login)
                        ' The same write on the caller's connection and transaction.
                        If FunzAcc.ImpostaApprovazioneospite(DBData, DBDataTran, CodiceOspite, StatoApp, DateTime.Now, Login.Utente, If(BadgeOsp.Codice, "").Trim) = False Then
                            Throw New Exception("er_ImpostaApprovazioneospite_" & CodiceOspite)
                        End If
                    End If
                ' Document approval: the document linked to the ticket receives the mapped state
                ' together with user and time.
                Case PWKernel.FunzioniTicket.Categoria.ApprovazioneDocumenti
                    'SE TICKET APPROVAZIONE DOCUMENTI
                    Dim StatoApp As StatoApprovazioneDoc = StatoApprovazioneDoc.InAttesa
                    ' A pending decision writes InAttesa on the document, unlike the dashboard and
                    ' portal cases, which skip it.
                    Select Case Approvato
                        Case approvazioneProject.Approvato
                            StatoApp = StatoApprovazioneDoc.Approvato
                        Case approvazioneProject.NonApprovvato
                            StatoApp = StatoApprovazioneDoc.NonApprovato
                    End Select

                    If tck.DittaOrigine <> Login.Azienda Then
                        Try
                            Dim Ditta As FunzioniPegasoWeb.StrutturaAzienda = FunzioniPW.RecuperaAzienda(tck.DittaOrigine)
                            If Ditta.Codice = "" Then Throw New Exception("er_RecuperaAzienda_" & tck.DittaOrigine)

                            LoginAS = Nothing
                            LoginAS = Utility.CaricaLoginEseguibili(Ditta.Codice, New Hashtable, "")
                            LoginAS.Utente = Login.Utente
                            LoginAS.DipendenteHR = Login.DipendenteHR
                            LoginAS.NomeUtente = Login.NomeUtente
                            LoginAS.CognomeUtente = Login.CognomeUtente

                            DBDataAS = New OdbcConnection
                            DBDataAS.ConnectionString = LoginAS.DBAziendaString
                            DBDataAS.Open()

                            DBDataTranAS = DBDataAS.BeginTransaction

                            Dim FunzDocumentale As New FunzioniDocumentale(LoginAS)
                            ' The document is found by ticket key. A key of zero or less aborts
                            ' and rolls back this block.
                            Dim doc As FunzioniDocumentale.DocumentProperty = FunzDocumentale.RecuperaDocumentoDaApprovareDaTicket(DBDataAS, DBDataTranAS, tck.Chiave)
                            If doc.Codice <= 0 Then
                                Throw New Exception("er_RecuperaDocumentoDaApprovareDaTicket_" & tck.Chiave)
                            End If
                            ' Stamped with the current user and time.
                            If FunzDocumentale.AggiornaApprovazioneDocumento(DBDataAS, DBDataTranAS, doc.Codice, StatoApp, Login.Utente, DateTime.Now) = False Then
                                Throw New Exception("er_AggiornaApprovazioneDocumento_" & doc.Codice)
                            End If
                            DBDataTranAS.Commit()
                            DBDataAS.Close()
                        Catch ex As Exception
                            'Provvedo a localizzare al viewer log l'errore perchè lo ispeziono ottenendo il messaggio e lo stacktrace approfondito
                            Utility.LogRecord(ex, Login.Utente)
                            If DBDataTranAS IsNot Nothing AndAlso DBDataTranAS.Connection IsNot Nothing Then DBDataTranAS.Rollback()
                            Throw ex
                        Finally
                            If DBDataAS IsNot Nothing AndAlso DBDataAS.State <> ConnectionState.Closed Then
                                DBDataAS.Close()
                            End If
                        End Try
                    Else
                        Dim FunzDocumentale As New FunzioniDocumentale(Login)
                        ' The same lookup and update on the caller's transaction.
                        Dim doc As FunzioniDocumentale.DocumentProperty = FunzDocumentale.RecuperaDocumentoDaApprovareDaTicket(DBData, DBDataTran, tck.Chiave)
                        If doc.Codice <= 0 Then
                            Throw New Exception("er_RecuperaDocumentoDaApprovareDaTicket_" & tck.Chiave)
                        End If
                        If FunzDocumentale.AggiornaApprovazioneDocumento(DBData, DBDataTran, doc.Codice, StatoApp, Login.Utente, DateTime.Now) = False Then
                            Throw New Exception("er_AggiornaApprovazioneDocumento_" & doc.Codice)
                        End If
                    End If

                    '   SE TICKET GENERICO DI APPROVAZIONE
                Case PWKernel.FunzioniTicket.Categoria.Approvazione
                    ' The mapped state goes to the electronic invoice notification, to the
                    ' supplier invoice and to their due dates. A pending decision writes InAttesa
                    ' on each of them.
                    Dim StatoApp As StatoApprovazioneDoc = StatoApprovazioneDoc.InAttesa
                    Select Case Approvato
                        Case approvazioneProject.Approvato
                            StatoApp = StatoApprovazioneDoc.Approvato
                        Case approvazioneProject.NonApprovvato
                            StatoApp = StatoApprovazioneDoc.NonApprovato
                    End Select

                    If tck.DittaOrigine <> Login.Azienda Then
                        Try
                            Dim Ditta As FunzioniPegasoWeb.StrutturaAzienda = FunzioniPW.RecuperaAzienda(tck.DittaOrigine)
                            If Ditta.Codice = "" Then Throw New Exception("er_RecuperaAzienda_" & tck.DittaOrigine)

                            LoginAS = Nothing
                            LoginAS = Utility.CaricaLoginEseguibili(Ditta.Codice, New Hashtable, "")
                            LoginAS.Utente = Login.Utente
                            LoginAS.DipendenteHR = Login.DipendenteHR
                            LoginAS.NomeUtente = Login.NomeUtente
                            LoginAS.CognomeUtente = Login.CognomeUtente

                            DBDataAS = New OdbcConnection
                            DBDataAS.ConnectionString = LoginAS.DBAziendaString
                            DBDataAS.Open()

                            DBDataTranAS = DBDataAS.BeginTransaction

                            ' Invoice and due-date helpers bound to the other company's login.
                            Dim FunzioniFF As New FunzioniFattureFornitore(LoginAS)
                            Dim FunzioniScad As New FunzioniScadenziari(LoginAS)

                            'aggiorno notifica fattura elettronica se esiste
                            Dim kRegCoge As Integer = 0
                            ' The electronic invoice notification is optional. When present, its
                            ' accounting registration key decides which due dates are updated.
                            Dim nfe As FunzioniFattureFornitore.NotificaFattEleSuppl = FunzioniFF.RecuperaNotificaSupplDaKTicketApprovazione(DBDataAS, DBDataTranAS, tck.Chiave)
                            ' A notification key of zero or less means no notification is linked
                            ' to the ticket, and kRegCoge stays 0.
                            If nfe.Chiave > 0 Then
                                If FunzioniFF.ModificaStatoApprovazioneNotificaFattura(DBDataAS, DBDataTranAS, nfe.Chiave, StatoApp) = False Then
                                    Throw New Exception("er_ModificaStatoApprovazioneNotificaFattura_" & nfe.Chiave)
                                End If
                                ' Kept to choose the due-date source below.
                                kRegCoge = nfe.KRegCoge
                            End If

                            'Aggiorno fattura
                            Dim fatt As FunzioniFattureFornitore.TestataFatturaFornitore = FunzioniFF.RecuperaFatturaFornitoreDaKTicketApprovaz(DBDataAS, DBDataTranAS, tck.Chiave)
                            ' The invoice is updated independently of the notification, and both,
                            ' one or neither may be linked to the ticket.
                            If fatt.Chiave > 0 Then
                                If FunzioniFF.ModificaStatoApprovazioneFattura(DBDataAS, DBDataTranAS, fatt.Chiave, StatoApp) = False Then
                                    Throw New Exception("er_ModificaStatoApprovazioneFattura_" & fatt.Chiave)
                                End If
                            End If
                            Dim ListaScad As ArrayList = Nothing
                            ' Due dates come from the registration when the notification gave one,
                            ' otherwise from the invoice. For example, a notification with
                            ' KRegCoge 42 uses registration 42. With neither a notification nor an
                            ' invoice, no due date is touched.
                            If kRegCoge > 0 Then
                                ' The due dates of the accounting registration named by the
                                ' notification.
                                ListaScad = FunzioniScad.PrelevaListaScadenzeDaKRegContabile(DBDataAS, DBDataTranAS, kRegCoge)
                            ElseIf fatt.Chiave > 0 Then
                                ' The supplier due dates of the invoice, used when no registration
                                ' key was found.
                                ListaScad = FunzioniScad.PrelevaListaScadenzeDaChiaveFattura(DBDataAS, DBDataTranAS, fatt.Chiave, FunzioniScadenziari.TipoScadenziario.Fornitore)
                            End If

                            ' Nothing or an empty list leaves the due dates as they are.
                            If ListaScad IsNot Nothing AndAlso ListaScad.Count > 0 Then
                                For Each scad As FunzioniScadenziari.Scadenza In ListaScad
                                    ' Each due date is updated by its key converted to Integer,
                                    ' and the first failure aborts the whole block.
                                    If FunzioniScad.ModificaStatoApprDoc(DBDataAS, DBDataTranAS, CInt(scad.Chiave), StatoApp) = False Then
                                        Throw New Exception("er_ModificaStatoApprDoc_KScad_" & scad.Chiave)
                                    End If
                                Next
                            End If

                            ' The notification, the invoice and the due dates are committed
                            ' together.
                            DBDataTranAS.Commit()

                            DBDataAS.Close()
                        Catch ex As Exception
                            'Provvedo a localizzare al viewer log l'errore perchè lo ispeziono ottenendo il messaggio e lo stacktrace approfondito
                            Utility.LogRecord(ex, Login.Utente)
                            If DBDataTranAS IsNot Nothing AndAlso DBDataTranAS.Connection IsNot Nothing Then DBDataTranAS.Rollback()
                            Throw ex
                        Finally
                            If DBDataAS IsNot Nothing AndAlso DBDataAS.State <> ConnectionState.Closed Then
                                DBDataAS.Close()
                            End If
                        End Try
                    Else
                        ' Same-company path: the same three updates run on the caller's
                        ' transaction.
                        Dim FunzioniFF As New FunzioniFattureFornitore(Login)
                        Dim FunzioniScad As New FunzioniScadenziari(Login)

                        'aggiorno notifica fattura elettronica se esiste
                        Dim kRegCoge As Integer = 0
                        Dim nfe As FunzioniFattureFornitore.NotificaFattEleSuppl = FunzioniFF.RecuperaNotificaSupplDaKTicketApprovazione(DBData, DBDataTran, tck.Chiave)
                        If nfe.Chiave > 0 Then
                            If FunzioniFF.ModificaStatoApprovazioneNotificaFattura(DBData, DBDataTran, nfe.Chiave, StatoApp) = False Then
                                Throw New Exception("er_ModificaStatoApprovazioneNotificaFattura_" & nfe.Chiave)
                            End If
                            kRegCoge = nfe.KRegCoge
                        End If

                        'Aggiorno fattura
                        Dim fatt As FunzioniFattureFornitore.TestataFatturaFornitore = FunzioniFF.RecuperaFatturaFornitoreDaKTicketApprovaz(DBData, DBDataTran, tck.Chiave)
                        If fatt.Chiave > 0 Then
                            If FunzioniFF.ModificaStatoApprovazioneFattura(DBData, DBDataTran, fatt.Chiave, StatoApp) = False Then
                                Throw New Exception("er_ModificaStatoApprovazioneFattura_" & fatt.Chiave)
                            End If
                        End If
                        Dim ListaScad As ArrayList = Nothing
                        ' The registration key is tried first and the invoice key second, as in
                        ' the other-company path.
                        If kRegCoge > 0 Then
                            ListaScad = FunzioniScad.PrelevaListaScadenzeDaKRegContabile(DBData, DBDataTran, kRegCoge)
                        ElseIf fatt.Chiave > 0 Then
                            ListaScad = FunzioniScad.PrelevaListaScadenzeDaChiaveFattura(DBData, DBDataTran, fatt.Chiave, FunzioniScadenziari.TipoScadenziario.Fornitore)
                        End If

                        If ListaScad IsNot Nothing AndAlso ListaScad.Count > 0 Then
                            For Each scad As FunzioniScadenziari.Scadenza In ListaScad
                                If FunzioniScad.ModificaStatoApprDoc(DBData, DBDataTran, CInt(scad.Chiave), StatoApp) = False Then
                                    Throw New Exception("er_ModificaStatoApprDoc_KScad_" & scad.Chiave)
                                End If
                            Next
                        End If
                    End If
            End Select

            ' Closed before returning so the connection does not outlive a successful call.
            ConnectionLogin.Close()
            ' Returned after all category work. The changes on the caller's connections are still
            ' uncommitted at this point.
            Return True
        Catch ex As Exception
            'Provvedo a localizzare al viewer log l'errore perchè lo ispeziono ottenendo il messaggio e lo stacktrace approfondito
            Utility.LogRecord(ex, Login.Utente)
            ' On False every change on the caller's connections is still pending. Only the
            ' other-company transactions above may already be committed.
            Return False
        Finally
            ' Closes the login connection when an exception skipped the Close above.
            If ConnectionLogin.State <> ConnectionState.Closed Then
                ' Also runs after a successful return, when the connection is already closed and
                ' nothing happens.
                ConnectionLogin.Close()
            End If
        End Try
    End Function

#End Region

End Class
