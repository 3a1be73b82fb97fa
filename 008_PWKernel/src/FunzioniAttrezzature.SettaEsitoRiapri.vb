' Records the result of an equipment check or maintenance job, reopens a finished one, deletes
' one, and archives a document for one, all over ODBC. Each overload that takes a connection and
' transaction works inside the caller's transaction. On any failure it logs the exception and
' returns False, or 0 for the archive, without rolling back its own earlier writes. The overloads
' that take only a key open their own connection on Login.DBAziendaString, start a transaction,
' delegate to the matching overload, and commit only on success. Setting a result updates
' dt_attr_coman, advances the owning plan's last cycle, then either queues a new pending check or
' changes the equipment state, stores the production cycle, and logs a ticket activity. Reopening
' undoes the result fields, deletes the plan's pending checks after moving their ticket links onto
' the reopened check, and puts the equipment back into the matching in-progress state with usage
' blocked.
Imports System.IO
Imports System.Web
Imports Ionic.Zip


Partial Public Class FunzioniAttrezzature

    ''' <summary>
    ''' Esito controllo
    ''' </summary>
    ''' <param name="Chiave">chiave control manuten</param>
    ''' <param name="Esito">esito</param>
    ''' <param name="DataFine">data fine controllo</param>
    ''' <param name="DipendenteFine">dipendente fine con</param>
    ''' <param name="NewStatoAttrezzatura">nuovo stato attrezzatura</param>
    ''' <param name="NewUtilizzoBloccato">controlla se utilizzo attrezzatura bloccato</param>
    ''' <param name="ModalitaStampa">modalita stampa GALDANEX</param>
    ''' <returns>boolean</returns>
    Public Function SettaEsitoContrManutenAttrezzatura(ByRef DBdata As Odbc.OdbcConnection,
                                                       ByRef DBdataTran As Odbc.OdbcTransaction,
                                                       ByRef DBConnLettura As Odbc.OdbcConnection,
                                                Chiave As Integer,
                                                Esito As String,
                                                DataFine As Integer,
                                                DipendenteFine As String,
                                                NewStatoAttrezzatura As StatoAttrezzatura,
                                                NewUtilizzoBloccato As Boolean,
                                                ModalitaStampa As String) As Boolean

        ' Every failure below is raised as an exception carrying a short error code, caught at the
        ' end, logged and turned into False. Writes already run stay pending in the caller's
        ' transaction, so a caller receiving False must roll back.
        Try
            ' The orders helper is used only to read the equipment's total completed prints: once
            ' for a usage-based plan and again in GALDANEX print mode, so the total can be
            ' computed twice in one call.
            Dim MyOrd As New FunzioniOrdiniProduzione(Login)

            ' A returned check whose Chiave is zero or negative is treated as not found.
            Dim ContrAttr As ContrManutenAttrezzatura = RecuperaContrManutenAttrezzatura(DBdata, DBdataTran, Chiave)
            If Not ContrAttr.Chiave > 0 Then
                Throw New Exception("er_RecuperaContrManutenAttrezzatura")
            End If

            ' The equipment is found through the check's product code, and a null or blank code on
            ' the result means the lookup failed.
            Dim Attr As Attrezzatura = RecuperaAttrezzatura(DBdata, DBdataTran, ContrAttr.CodiceProdotto)
            If If(Attr.CodiceProdotto, "").Trim = "" Then
                Throw New Exception("er_RecuperaAttrezzatura")
            End If


            ' These stay 0 unless a later branch sets them, so with no GALDANEX mode and no stored
            ' cycle the check is saved with cycle 0.
            Dim CicloProdultControllo As Integer = 0
            Dim TotStamp As Decimal = 0
            'modifico dati principali controllo manutenzione
            Dim Qry As String
            ' DataFine and Chiave are integers appended straight into the SQL, while the text
            ' values use ? placeholders. ODBC binds placeholders by position, so the AddWithValue
            ' calls below must stay in the order PWUTENTE, PWPROGRAMMA, ESITO, DIPENDENTEFINE; the
            ' "@" names play no part in binding.
            Qry = "UPDATE dt_attr_coman"
            Qry = Qry & " SET PWDATA=CURRENT_TIMESTAMP,"
            Qry = Qry & " PWUTENTE=?,"
            Qry = Qry & " PWPROGRAMMA=?,"
            Qry = Qry & " ESITO=?,"
            Qry = Qry & " DATAFINE=" & DataFine & ","
            Qry = Qry & " DIPENDENTEFINE=?"
            Qry = Qry & " WHERE CHIAVE=" & Chiave


            Dim cmd10 As New Odbc.OdbcCommand(Qry, DBdata, DBdataTran)
            ' Null user, program, outcome and employee values are sent as empty strings rather
            ' than NULL.
            cmd10.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmd10.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            cmd10.Parameters.AddWithValue("@ESITO", If(Esito, ""))
            cmd10.Parameters.AddWithValue("@DIPENDENTEFINE", If(DipendenteFine, ""))
            ' Exactly one row must change; an unknown key (0 rows) or a key matching several rows
            ' aborts the whole operation.
            If cmd10.ExecuteNonQuery() <> 1 Then
                Throw New Exception("er_ModificaContrManutenAttrezzatura")
            End If

            'se ci sono pianificazioni aggrnato dataultimaattuazione sul piano di controllo cui appartiene il contr
            If ContrAttr.ChiavePianoContrManuten > 0 Then

                ' If the check names a plan, that plan must load, otherwise the result is refused.
                Dim PianoContrAttr As PianoContrManutenAttrezzatura = RecuperaPianoContrManutenAttrezzatura(DBdata, DBdataTran, ContrAttr.ChiavePianoContrManuten)
                If PianoContrAttr.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaPianoContrManutenAttrezzatura")
                End If
                ' Date-driven plans (AllaData and Temporale) store the check's end date as their
                ' last cycle, usage-driven plans store a print count, and any other plan type
                ' leaves the plan untouched.
                If PianoContrAttr.TipoCicloControllo = TipoCicloContrManutenAttrezzatura.AllaData OrElse
                    PianoContrAttr.TipoCicloControllo = TipoCicloContrManutenAttrezzatura.Temporale Then

                    If Not AggiornaUltimoCicloPianoContrManutenAttrezzatura(DBdata, DBdataTran, ContrAttr.ChiavePianoContrManuten, DataFine) Then
                        Throw New Exception("er_AggiornaUltimoCicloPianoContrManutenAttrezzatura")
                    End If

                ElseIf PianoContrAttr.TipoCicloControllo = TipoCicloContrManutenAttrezzatura.Utilizzo Then

                    ' TotStamp is the equipment's total completed prints, read inside the same
                    ' transaction.
                    TotStamp = MyOrd.CalcolaTotStampateEffettuate(DBdata, DBdataTran, Attr.CodiceProdotto)

                    ' CInt rounds halves to even, so 1250.5 prints is stored as 1250 and 1251.5 as
                    ' 1252; the same plan column thus holds a date value or a print count
                    ' depending on the plan type.
                    If Not AggiornaUltimoCicloPianoContrManutenAttrezzatura(DBdata, DBdataTran, ContrAttr.ChiavePianoContrManuten, CInt(TotStamp)) Then
                        Throw New Exception("er_AggiornaUltimoCicloPianoContrManutenAttrezzatura")
                    End If
                End If


            End If

            'CONTROLLO MANUTENZIONE DA EFFETTUARE
            Select Case NewStatoAttrezzatura

                ' Each of the eight Necessita states creates a new pending check of the matching
                ' type, dated today as an eight-digit yyyyMMdd integer, with the finished check's
                ' description. It passes on the requested state and blocked-usage flag, so in
                ' these cases the state change goes through InserisciContrManutenDaEffettuare
                ' instead of AggiornaStatoAttrezzatura.
                Case StatoAttrezzatura.NecessitaControlloInternoOrdinario

                    'aggiorno stato attrezzatura
                    Dim ChiaveProg As Integer = InserisciContrManutenDaEffettuare(DBdata, DBdataTran, 0, Attr.CodiceProdotto,
                                                                                  TipoContrManutenAttrezzatura.ControlloInternoOrdinario,
                                                                                  If(ContrAttr.Descrizione, ""),
                                                                                  CInt(System.DateTime.Now.ToString("yyyyMMdd")),
                                                                                  DipendenteFine, NewStatoAttrezzatura, NewUtilizzoBloccato,
                                                                                  False, 0)
                    ' A positive key means the pending check was inserted; zero or less aborts.
                    If Not ChiaveProg > 0 Then
                        Throw New Exception("er_InserisciContrManutenDaEffettuare")
                    End If


                ' Same pattern as the ordinary internal check, with the straordinario type mapped
                ' to ControlloInternoStraordinario.
                Case StatoAttrezzatura.NecessitaControlloInternoStraordinario

                    'aggiorno stato attrezzatura
                    Dim ChiaveProg As Integer = InserisciContrManutenDaEffettuare(DBdata, DBdataTran, 0, Attr.CodiceProdotto,
                                                                                  TipoContrManutenAttrezzatura.ControlloInternoStraordinario,
                                                                                  If(ContrAttr.Descrizione, ""),
                                                                                  CInt(System.DateTime.Now.ToString("yyyyMMdd")),
                                                                                  DipendenteFine, NewStatoAttrezzatura, NewUtilizzoBloccato,
                                                                                  False, 0)
                    If Not ChiaveProg > 0 Then
                        Throw New Exception("er_InserisciContrManutenDaEffettuare")
                    End If

                ' External checks map one to one in the same way, ordinary here and extraordinary
                ' in the next case.
                Case StatoAttrezzatura.NecessitaControlloEsternoOrdinario
                    'aggiorno stato attrezzatura
                    Dim ChiaveProg As Integer = InserisciContrManutenDaEffettuare(DBdata, DBdataTran, 0, Attr.CodiceProdotto,
                                                                                  TipoContrManutenAttrezzatura.ControlloEsternoOrdinario,
                                                                                  If(ContrAttr.Descrizione, ""),
                                                                                  CInt(System.DateTime.Now.ToString("yyyyMMdd")),
                                                                                  DipendenteFine, NewStatoAttrezzatura, NewUtilizzoBloccato,
                                                                                  False, 0)
                    If Not ChiaveProg > 0 Then
                        Throw New Exception("er_InserisciContrManutenDaEffettuare")
                    End If

                Case StatoAttrezzatura.NecessitaControlloEsternoStraordinario
                    'aggiorno stato attrezzatura
                    Dim ChiaveProg As Integer = InserisciContrManutenDaEffettuare(DBdata, DBdataTran, 0, Attr.CodiceProdotto,
                                                                                  TipoContrManutenAttrezzatura.ControlloEsternoStraordinario,
                                                                                  If(ContrAttr.Descrizione, ""),
                                                                                  CInt(System.DateTime.Now.ToString("yyyyMMdd")),
                                                                                  DipendenteFine, NewStatoAttrezzatura, NewUtilizzoBloccato,
                                                                                  False, 0)
                    If Not ChiaveProg > 0 Then
                        Throw New Exception("er_InserisciContrManutenDaEffettuare")
                    End If

                ' The four maintenance states follow the same pattern, each mapped to its
                ' ManutenzioneInterna or ManutenzioneEsterna type of the same ordinary or
                ' extraordinary kind.
                Case StatoAttrezzatura.NecessitaManutenzioneInternaOrdinario
                    'aggiorno stato attrezzatura
                    Dim ChiaveProg As Integer = InserisciContrManutenDaEffettuare(DBdata, DBdataTran, 0, Attr.CodiceProdotto,
                                                                                  TipoContrManutenAttrezzatura.ManutenzioneInternaOrdinaria,
                                                                                  If(ContrAttr.Descrizione, ""),
                                                                                  CInt(System.DateTime.Now.ToString("yyyyMMdd")),
                                                                                  DipendenteFine, NewStatoAttrezzatura, NewUtilizzoBloccato,
                                                                                  False, 0)
                    If Not ChiaveProg > 0 Then
                        Throw New Exception("er_InserisciContrManutenDaEffettuare")
                    End If


                Case StatoAttrezzatura.NecessitaManutenzioneInternaStraordinario
                    'aggiorno stato attrezzatura
                    Dim ChiaveProg As Integer = InserisciContrManutenDaEffettuare(DBdata, DBdataTran, 0, Attr.CodiceProdotto,
                                                                                  TipoContrManutenAttrezzatura.ManutenzioneInternaStraordinaria,
                                                                                  If(ContrAttr.Descrizione, ""),
                                                                                  CInt(System.DateTime.Now.ToString("yyyyMMdd")),
                                                                                  DipendenteFine, NewStatoAttrezzatura, NewUtilizzoBloccato,
                                                                                  False, 0)
                    If Not ChiaveProg > 0 Then
                        Throw New Exception("er_InserisciContrManutenDaEffettuare")
                    End If

                Case StatoAttrezzatura.NecessitaManutenzioneEsternaOrdinario
                    'aggiorno stato attrezzatura
                    Dim ChiaveProg As Integer = InserisciContrManutenDaEffettuare(DBdata, DBdataTran, 0, Attr.CodiceProdotto,
                                                                                  TipoContrManutenAttrezzatura.ManutenzioneEsternaOrdinaria,
                                                                                  If(ContrAttr.Descrizione, ""),
                                                                                  CInt(System.DateTime.Now.ToString("yyyyMMdd")),
                                                                                  DipendenteFine, NewStatoAttrezzatura, NewUtilizzoBloccato,
                                                                                  False, 0)
                    If Not ChiaveProg > 0 Then
                        Throw New Exception("er_InserisciContrManutenDaEffettuare")
                    End If


                Case StatoAttrezzatura.NecessitaManutenzioneEsternaStraordinario
                    'aggiorno stato attrezzatura
                    Dim ChiaveProg As Integer = InserisciContrManutenDaEffettuare(DBdata, DBdataTran, 0, Attr.CodiceProdotto,
                                                                                  TipoContrManutenAttrezzatura.ManutenzioneEsternaStraordinaria,
                                                                                  If(ContrAttr.Descrizione, ""),
                                                                                  CInt(System.DateTime.Now.ToString("yyyyMMdd")),
                                                                                  DipendenteFine, NewStatoAttrezzatura, NewUtilizzoBloccato,
                                                                                  False, 0)
                    If Not ChiaveProg > 0 Then
                        Throw New Exception("er_InserisciContrManutenDaEffettuare")
                    End If

                ' Any state outside the eight Necessita values creates no pending check and is
                ' written directly onto the equipment, together with the blocked-usage flag.
                Case Else
                    'aggiorno stato attrezzatura
                    If Not AggiornaStatoAttrezzatura(DBdata, DBdataTran, Attr.CodiceProdotto, NewStatoAttrezzatura, NewUtilizzoBloccato) Then
                        Throw New Exception("er_AggiornaStatoAttrezzatura")
                    End If

            End Select


            'setto contr manuten 
            '---------------------------------------------------------------------


            If If(ModalitaStampa, "").Trim <> "" AndAlso If(ModalitaStampa, "").Trim = "GALDANEX" Then
                ' In GALDANEX print mode the production cycle of this check is the equipment's total
                ' completed prints. CInt rounds the Decimal to the nearest integer and throws past
                ' Integer.MaxValue, which is caught below and gives False.
                CicloProdultControllo = CInt(MyOrd.CalcolaTotStampateEffettuate(DBdata, DBdataTran, Attr.CodiceProdotto))
            Else
                ' Outside GALDANEX mode the cycle is one past the highest cycle already stored for this
                ' product code. For example, a MAX of 41 gives 42.
                Qry = "SELECT MAX(CICLOPRODULTCONTROLLO) FROM an_prod_attr WHERE CODICEPRODOTTO=?"
                ' MAX scans every row of an_prod_attr with this product code inside the current
                ' transaction. When there is no such row MAX is NULL, and appending "" turns the
                ' result into an empty string, so the cycle stays 0.
                Dim cmd4 As Odbc.OdbcCommand = New Odbc.OdbcCommand(Qry, DBdata, DBdataTran)
                cmd4.Parameters.AddWithValue("@CODICEPRODOTTO", If(Attr.CodiceProdotto, ""))
                Dim CicloProdult As String = cmd4.ExecuteScalar & ""
                If CicloProdult.Trim <> "" Then
                    ' Integer.Parse throws on any text that is not a plain integer; the exception
                    ' is caught below and the method returns False.
                    CicloProdultControllo = Integer.Parse(CicloProdult) + 1
                End If
            End If

            ' Stores the end date, the employee and the computed cycle against this check's key;
            ' the error code carries the key to help trace the failure.
            If Not SettaUltimoContrManutenAttrezzatura(DBdata, DBdataTran, ContrAttr.Chiave, DataFine, DipendenteFine, CicloProdultControllo) Then
                Throw New Exception("ER_SettaUltimoContrManutenAttrezzatura_" & ContrAttr.Chiave)
            End If

            'gestisco ticket
            If ContrAttr.ChiaveTicket > 0 Then

                ' Ditta defaults to True and is overridden only by a non-empty USADITTA setting;
                ' Boolean.Parse accepts only True or False in any letter case, and any other value
                ' throws and ends in False.
                Dim Ditta As Boolean = True
                Dim parametri As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneTicket", "", True)
                If parametri.ContainsKey("USADITTA") AndAlso parametri("USADITTA") <> "" Then
                    Ditta = Boolean.Parse(parametri("USADITTA"))
                End If

                ' The activity text uses the user's language unless CODLINGUAATTIVITALINK holds a
                ' non-blank language code.
                Dim LinguaInLinkAttivita As String = Login.Lingua
                If parametri.ContainsKey("CODLINGUAATTIVITALINK") AndAlso If(parametri("CODLINGUAATTIVITALINK"), "").Trim <> "" Then
                    LinguaInLinkAttivita = parametri("CODLINGUAATTIVITALINK")
                End If

                ' If the dictionary has no "settatoesito" entry, the key itself is used as the
                ' activity text.
                Dim Dizionario As Generic.Dictionary(Of String, String) = Utility.GetDictionary(LinguaInLinkAttivita, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")
                Dim DesAttivitaTicket As String = ""
                If Dizionario.ContainsKey("settatoesito") Then
                    DesAttivitaTicket = Dizionario("settatoesito")
                Else
                    DesAttivitaTicket = "settatoesito"
                End If

                ' The outcome's description is appended after a colon, giving text of the form
                ' "<translated label>: <outcome description>".
                Dim EsitoAttr As EsitoContrManutenAttrezzatura = RecuperaEsitoContrManutenAttrezzatura(DBdata, DBdataTran, Esito)
                DesAttivitaTicket = DesAttivitaTicket & ": " & EsitoAttr.Descrizione

                Dim MyFunzTick As New FunzioniTicket(Login, Ditta)
                ' The linked ticket must exist; its key goes into the error code.
                Dim Tick As FunzioniTicket.Ticket = MyFunzTick.RecuperaTicket(DBdata, DBdataTran, ContrAttr.ChiaveTicket)
                If Not Tick.Chiave > 0 Then
                    Throw New Exception("Er_RecuperaTicket_" & ContrAttr.ChiaveTicket)
                End If

                ' Finds the activity that created this check's link on the ticket, in HTML note
                ' form; its key is attached to the new activity as the referenced note.
                Dim NoteAttivitaInserimento As FunzioniTicket.AttivitaTicket = MyFunzTick.RecuperaAttivitaCreazioneRiferimentoTicket(DBdata, DBdataTran, ContrAttr.Chiave, FunzioniTicket.TipoRiferimentoAttivita.ControlloManutenzione, FunzioniTicket.TipoAttivita.ControlloManutezione, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                ' The new activity passes the ticket's current state, progress and priority as
                ' both old and new values, so it records an event without changing the ticket. A
                ' key of zero or less counts as failure.
                If Not MyFunzTick.InserisciAttivitaTicket(DBdata, DBdataTran, Tick.Chiave, Login.Utente, Date.Now, DesAttivitaTicket, FunzioniTicket.TipoAttivita.VariazioneContrManut, "", "", "", Tick.StatoTicket, Tick.StatoTicket, Tick.Avanzamento, FunzioniTicket.Esito.NessunEsito, Dizionario, FunzioniTicket.TipoRiferimentoAttivita.ControlloManutenzione, 0, 0, CInt(NoteAttivitaInserimento.Chiave), Tick.Priorita, Tick.Priorita, FunzioniTicket.approvazioneProject.inAttesa, Nothing) > 0 Then
                    Throw New Exception("er_InserisciAttivitaTicket")
                End If

            End If

            'FINE GESTIONE TICKET

            Return True

        Catch ex As Exception
            ' The exception is logged under the current user and the caller gets False.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Owns the whole unit of work: opens a connection, starts a transaction, delegates to the
    ''' transactional overload, and commits only when it returns True.
    ''' </summary>
    Public Function RiapriContrManutenAttrezzatura(Chiave As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If Not RiapriContrManutenAttrezzatura(DBData, DBDataTran, Chiave) Then
                Throw New Exception("er_RiapriContrManutenAttrezzatura")
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' DBDataTran is still Nothing when Open or BeginTransaction failed, so a rollback is
            ' tried only after a transaction was started.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on every failure path; on success it was already closed before
            ' Return.
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Riapertura Contr Manuten
    ''' </summary>
    ''' <returns>boolean</returns>
    Public Function RiapriContrManutenAttrezzatura(ByRef DBdata As Odbc.OdbcConnection,
                                                   ByRef DBdataTran As Odbc.OdbcTransaction,
                                                   ByVal Chiave As Integer) As Boolean

        Try

            Dim Parametri As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneAttrezzature", "", True)
            Dim Ditta As Boolean = True
            ' The ticket settings are read once here and used both for the ticket helper and later
            ' for the activity language.
            Dim params As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneTicket", "", True)
            If params.ContainsKey("USADITTA") AndAlso params("USADITTA") <> "" Then
                Ditta = Boolean.Parse(params("USADITTA"))
            End If
            ' The ticket helper is built up front because both the pending-check loop and the
            ' ticket steps need it.
            Dim MyFuncT As New FunzioniTicket(Login, Ditta)


            ' The check must exist and point to existing equipment before anything is changed.
            Dim ContrAttr As ContrManutenAttrezzatura = RecuperaContrManutenAttrezzatura(DBdata, DBdataTran, Chiave)
            If Not ContrAttr.Chiave > 0 Then
                Throw New Exception("er_RecuperaContrManutenAttrezzatura")
            End If

            Dim Attr As Attrezzatura = RecuperaAttrezzatura(DBdata, DBdataTran, ContrAttr.CodiceProdotto)
            If If(Attr.CodiceProdotto, "").Trim = "" Then
                Throw New Exception("er_RecuperaAttrezzatura")
            End If

            Dim Qry As String

            'modifico dati principali controllo manutenzione
            Qry = "UPDATE dt_attr_coman"
            ' Resets the fields that SettaEsitoContrManutenAttrezzatura fills: outcome to empty,
            ' end date to 0, closing employee to empty. Only user and program are bound, so the
            ' two AddWithValue calls must stay in placeholder order.
            Qry = Qry & " SET PWDATA=CURRENT_TIMESTAMP,"
            Qry = Qry & " PWUTENTE=?,"
            Qry = Qry & " PWPROGRAMMA=?,"
            Qry = Qry & " ESITO='',"
            Qry = Qry & " DATAFINE=0,"
            Qry = Qry & " DIPENDENTEFINE=''"
            Qry = Qry & " WHERE CHIAVE=" & Chiave


            Dim cmd2 As New Odbc.OdbcCommand(Qry, DBdata, DBdataTran)
            cmd2.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmd2.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Exactly one row must be reset, otherwise the reopen is refused.
            If cmd2.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_RiapriContrManutenAttrezzatura")
            End If

            'cancello controllo da effettuare collegato al piano di manutenzione
            If ContrAttr.ChiavePianoContrManuten > 0 Then
                ' Pending checks are found through the plan key, not through this check, so every
                ' pending check of the plan is removed.
                Dim ListaContrDaEffettuare As ArrayList = RecuperaListaContrManutenDaEffettuareDaChiavePiano(DBdata, DBdataTran, ContrAttr.ChiavePianoContrManuten)

                For Each ContrManutenDaEffettuare As ContrManutenDaEffettuare In ListaContrDaEffettuare
                    ' Ticket links are moved from the pending check's key to the reopened check's
                    ' key before that pending check is deleted. Reversing the order would leave
                    ' tickets pointing at a deleted record.
                    If Not MyFuncT.AggiornaChiaveControlloManutenzioneSuTicket(DBdata, DBdataTran, ContrManutenDaEffettuare.Chiave, Chiave) Then
                        Throw New Exception("Er_AggiornaChiaveControlloManutenzioneSuTicket_OldK_" & ContrManutenDaEffettuare.Chiave & "_NewK_" & Chiave)
                    End If

                    If Not EliminaContrManutenDaEffettuare(DBdata, DBdataTran, ContrManutenDaEffettuare.Chiave) Then
                        Throw New Exception("er_EliminaContrManutenDaEffettuare")
                    End If
                Next

            End If

            'aggiorno stato attrezzatura
            Dim NewStatoAttr As StatoAttrezzatura
            ' Maps the check type to the matching in-progress state, for example
            ' ManutenzioneEsternaOrdinaria to InManutenzioneEsternaOrdinario. A type matching no
            ' case leaves NewStatoAttr at the enum's default value.
            Select Case ContrAttr.TipoControllo

                Case TipoContrManutenAttrezzatura.ControlloInternoOrdinario
                    NewStatoAttr = StatoAttrezzatura.InControlloInternoOrdinario
                Case TipoContrManutenAttrezzatura.ControlloInternoStraordinario
                    NewStatoAttr = StatoAttrezzatura.InControlloInternoStraordinario
                Case TipoContrManutenAttrezzatura.ControlloEsternoOrdinario
                    NewStatoAttr = StatoAttrezzatura.InControlloEsternoOrdinario
                Case TipoContrManutenAttrezzatura.ControlloEsternoStraordinario
                    NewStatoAttr = StatoAttrezzatura.InControlloEsternoStraordinario
                Case TipoContrManutenAttrezzatura.ManutenzioneInternaOrdinaria
                    NewStatoAttr = StatoAttrezzatura.InManutenzioneInternaOrdinario
                Case TipoContrManutenAttrezzatura.ManutenzioneInternaStraordinaria
                    NewStatoAttr = StatoAttrezzatura.InManutenzioneInternaStraordinario
                Case TipoContrManutenAttrezzatura.ManutenzioneEsternaOrdinaria
                    NewStatoAttr = StatoAttrezzatura.InManutenzioneEsternaOrdinario
                Case TipoContrManutenAttrezzatura.ManutenzioneEsternaStraordinaria
                    NewStatoAttr = StatoAttrezzatura.InManutenzioneEsternaStraordinario
            End Select

            'aggiorno stato attrezzatura
            If Not AggiornaStatoAttrezzatura(DBdata, DBdataTran, Attr.CodiceProdotto, NewStatoAttr, True) Then
                Throw New Exception("er_AggiornaStatoAttrezzatura")
            End If

            '-----------------------------------------------------------------------------------

            'gestisco ticket
            If ContrAttr.ChiaveTicket > 0 Then

                ' The language rule is the same as when a result is set: the user's language
                ' unless CODLINGUAATTIVITALINK is non-blank.
                Dim LinguaInLinkAttivita As String = Login.Lingua
                If params.ContainsKey("CODLINGUAATTIVITALINK") AndAlso If(params("CODLINGUAATTIVITALINK"), "").Trim <> "" Then
                    LinguaInLinkAttivita = params("CODLINGUAATTIVITALINK")
                End If

                Dim Dizionario As Generic.Dictionary(Of String, String) = Utility.GetDictionary(LinguaInLinkAttivita, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")
                Dim DesAttivitaTicket As String = ""
                ' If the "riaperto" entry is missing, the key itself is used as the activity text.
                If Dizionario.ContainsKey("riaperto") Then
                    DesAttivitaTicket = Dizionario("riaperto")
                Else
                    DesAttivitaTicket = "riaperto"
                End If

                Dim Tick As FunzioniTicket.Ticket = MyFuncT.RecuperaTicket(DBdata, DBdataTran, ContrAttr.ChiaveTicket)
                If Not Tick.Chiave > 0 Then
                    Throw New Exception("Er_RecuperaTicket_" & ContrAttr.ChiaveTicket)
                End If

                Dim NoteAttivitaInserimento As FunzioniTicket.AttivitaTicket = MyFuncT.RecuperaAttivitaCreazioneRiferimentoTicket(DBdata, DBdataTran, ContrAttr.Chiave, FunzioniTicket.TipoRiferimentoAttivita.ControlloManutenzione, FunzioniTicket.TipoAttivita.ControlloManutezione, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                ' As with a recorded result, the activity keeps the ticket's state, progress and
                ' priority, and a key of zero or less aborts.
                If Not MyFuncT.InserisciAttivitaTicket(DBdata, DBdataTran, Tick.Chiave, Login.Utente, Date.Now, DesAttivitaTicket, FunzioniTicket.TipoAttivita.VariazioneContrManut, "", "", "", Tick.StatoTicket, Tick.StatoTicket, Tick.Avanzamento, FunzioniTicket.Esito.NessunEsito, Dizionario, FunzioniTicket.TipoRiferimentoAttivita.ControlloManutenzione, 0, 0, CInt(NoteAttivitaInserimento.Chiave), Tick.Priorita, Tick.Priorita, FunzioniTicket.approvazioneProject.inAttesa, Nothing) > 0 Then
                    Throw New Exception("er_InserisciAttivitaTicket")
                End If

            End If

            'FINE GESTIONE TICKET
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Elimina ContrManuten
    ''' </summary>
    ''' <param name="Chiave">chiava contr manut</param> 
    ''' <returns>boolean</returns>
    Public Function EliminaContrManutenAttrezzatura(Chiave As Integer) As Boolean
        ' Owns its own connection and transaction around the transactional delete and commits only
        ' when it returns True.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If Not EliminaContrManutenAttrezzatura(DBData, DBDataTran, Chiave) Then
                Throw New Exception("er_EliminaContrManutenAttrezzatura")
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' Rolls back only when a transaction was started, then logs and returns False; Finally
            ' closes the connection.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Elimina ContrManuten
    ''' </summary>
    ''' <param name="DBdata">DBDati</param>
    ''' <param name="DBdataTran">DataTran</param>
    ''' <param name="Chiave">chiave contr manut</param> 
    ''' <returns>boolean</returns>
    Public Function EliminaContrManutenAttrezzatura(ByRef DBdata As Odbc.OdbcConnection,
                                                    ByRef DBdataTran As Odbc.OdbcTransaction,
                                                    Chiave As Integer) As Boolean

        Try

            ' Each filter is a literal "column=value" condition built from the integer key.
            Dim filters As New Specialized.StringCollection
            filters.Add("CHIAVE=" & Chiave)
            ' The main row must be deleted exactly once; zero rows means the key was not found.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_attr_coman", filters, True) <> 1 Then
                Throw New Exception("er_EliminaContrManutenAttrezzatura_" & Chiave)
            End If

            ' The collection is emptied so the notes delete is filtered only on
            ' CHIAVECONTRMANUTEN.
            filters.Clear()

            'filtro
            filters.Add("CHIAVECONTRMANUTEN=" & Chiave)

            ' A check may have no notes, so a count of 0 is accepted; only a negative return
            ' counts as failure.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_attr_coman_note", filters, True) < 0 Then
                Throw New Exception("er_EliminaContrManutenAttrezzatura_" & Chiave)
            End If

            'recupero gli allegati del ciclo e per ognuno
            ' cancello i dati dell allegato sul db e gli eventuali file associati sul server
            Dim ListaAllegati As ArrayList = RecuperaAllegatiContrManuten(DBdata, DBdataTran, Chiave, Nothing)
            For Each AllegatoContrManuten As AllegatoContrManuten In ListaAllegati
                ' Each attachment is deleted through the overload that takes only its key as text,
                ' not this connection and transaction.
                If Not EliminaAllegatoContrManuten(CStr(AllegatoContrManuten.Chiave)) Then
                    Throw New Exception("er_EliminaAllegatoContrManuten_" & AllegatoContrManuten.Chiave)
                End If
            Next

            ' Ditta follows the same USADITTA rule as in the other methods: True unless a
            ' non-empty value parses otherwise.
            Dim Ditta As Boolean = True
            Dim ParamT As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneTicket", "", True)
            If ParamT.ContainsKey("USADITTA") AndAlso ParamT("USADITTA") <> "" Then
                Ditta = Boolean.Parse(ParamT("USADITTA"))
            End If

            Dim MyFuncT As New FunzioniTicket(Login, Ditta)
            ' Tickets tied to this check are removed last, after the row, notes and attachments;
            ' the key goes into the error code.
            If Not MyFuncT.EliminaTicketDaControlloManutenzione(DBdata, DBdataTran, Chiave, True) Then
                Throw New Exception("er_EliminaTicketDaControlloManutenzione_KCM" & Chiave)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Archivia Doc Contr Manuten
    ''' </summary>
    ''' <param name="ChiaveContrManuten">chiave contr manuten</param>
    ''' <param name="IndirizzoFileTemporaneo">indirizzo file temp</param>   
    ''' <returns>Integer</returns>
    Public Function ArchiviaDocContrManuten(ChiaveContrManuten As String, IndirizzoFileTemporaneo As String, TipoDocumento As String) As Integer

        ' Uses two connections, the company database and the archive database, each with its own
        ' transaction, so the document's data can be written to both.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim DBDataArc As New Odbc.OdbcConnection
        Dim DBDataTranArc As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            DBDataArc.ConnectionString = Login.DBArchivioString
            DBDataArc.Open()
            DBDataTranArc = DBDataArc.BeginTransaction()

            ' The transactional overload returns the new document key; zero or less counts as
            ' failure and rolls back both transactions.
            Dim ChiaveDocContManuten As Integer = ArchiviaDocContrManuten(DBData, DBDataTran, DBDataArc, DBDataTranArc, ChiaveContrManuten, IndirizzoFileTemporaneo, TipoDocumento)
            If Not ChiaveDocContManuten > 0 Then
                Throw New Exception("er_ArchiviaDocContrManuten")
            End If

            ' The company transaction commits first and is set to Nothing at once, so the catch
            ' block does not try to roll it back if the archive commit then fails.
            DBDataTran.Commit()
            DBDataTran = Nothing
            DBDataTranArc.Commit()
            DBData.Close()
            DBDataArc.Close()

            Return ChiaveDocContManuten

        Catch ex As Exception
            ' The failure is logged first, then any transaction not yet committed is rolled back. The method
            ' returns 0 so callers can test for a missing key.
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            If DBDataTranArc IsNot Nothing Then
                DBDataTranArc.Rollback()
            End If

            Return 0
        Finally
            ' Each connection is closed independently if still open, whichever step failed.
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
            If Not DBDataArc.State = ConnectionState.Closed Then
                DBDataArc.Close()
            End If
        End Try

    End Function


End Class
