' Builds the localized HTML sentence that describes one ticket activity, and maintains activity
' rows in dt_ticket_att by updating them, deleting them or clearing their references. To build the
' text, it picks a dictionary key from the activity type and from whether the logged-in user
' performed it. It then replaces {PLACEHOLDER} tokens with values from the activity, the ticket, a
' referenced ticket and code lookups. Updates and deletes come in two overloads: one opens its own
' connection and transaction, calls the overload that takes the caller's connection and
' transaction, and commits only on success. Every public method catches its own exceptions, logs
' them with Utility.LogRecord and returns a sentinel value instead of rethrowing.
Imports System.Data
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports System.Text.RegularExpressions
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions

Partial Public Class FunzioniTicket

#Region "Proprieta"

#End Region

    ''' <summary>
    ''' Returns the description. With SeparaIntestazione set, it puts the generated sentence in
    ''' Intestazione and returns only the activity note, or "". ListaParametri and Language are
    ''' ByRef: when passed as Nothing they are loaded here and handed back, so a caller rendering
    ''' many activities can reuse them. A TicketRif whose Chiave is &lt;= 0 counts as not loaded,
    ''' and the referenced ticket is then fetched by Att.ChiaveTestataRiferimento. On any exception
    ''' the error is logged and the literal "er_GeneraDescrizioneAttivitaTicket" is returned.
    ''' </summary>
    Public Function GeneraDescrizioneAttivitaTicket(ByRef DBSys As OdbcConnection, Att As AttivitaTicket, ObjTicket As Ticket, Optional SeparaIntestazione As Boolean = False, Optional ByRef Intestazione As String = "", Optional ByRef ListaParametri As Dictionary(Of String, String) = Nothing, Optional ByRef Language As Dictionary(Of String, String) = Nothing, Optional TicketRif As Ticket = Nothing, Optional MostraDate As Boolean = True, Optional NascondiAdmin As Boolean = False, Optional NonStampareNota As Boolean = False) As String
        Try
            Dim Descrizione As String = ""
            Dim NotaInclusa As Boolean = False
            Dim FunzLingue As New FunzioniLingue(Login)
            ' UtenteCorrente selects the second-person message keys ("msghai...") and makes
            ' {UTENTE} render as the translated "tu" instead of a name.
            Dim UtenteCorrente As Boolean = (Login.Utente = Att.Utente)

            If ListaParametri Is Nothing Then ListaParametri = Utility.GetParameters("GestioneTicket", "", True)

            Dim Lingua As String = Login.Lingua
            ' A non-blank FORZALINGUAGESTIONE parameter overrides the session language, both for
            ' the dictionary and for the {STATO} lookup.
            If ListaParametri.ContainsKey("FORZALINGUAGESTIONE") AndAlso If(ListaParametri("FORZALINGUAGESTIONE"), "").Trim() <> "" Then Lingua = ListaParametri("FORZALINGUAGESTIONE")

            ' Every dictionary lookup below falls back to the key itself, so a missing translation
            ' shows up as the raw key rather than failing.
            If Language Is Nothing Then Language = Utility.GetDictionary(Lingua, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")

            Dim Testo As String = ""
            ' A ticket with a positive TicketOrigine is treated as a task, otherwise as a project;
            ' this word is used only by the generic fallback text.
            Dim TipoTicket As String = If(ObjTicket.TicketOrigine > 0, "task", "project")
            Dim Messaggio As String = ""
            Dim ChiaveLingua As String = ""

            Select Case Att.Tipo
                Case TipoAttivita.Coinvolgimento
                    ChiaveLingua = If(UtenteCorrente, "msghaiconivolto", "msghacoinvolto")
                    Messaggio = If(Language.ContainsKey(ChiaveLingua), Language(ChiaveLingua), ChiaveLingua)
                Case TipoAttivita.Inserimento
                    ChiaveLingua = If(UtenteCorrente, "msghaiinserito", "msghainserito")
                    Messaggio = If(Language.ContainsKey(ChiaveLingua), Language(ChiaveLingua), ChiaveLingua)
                Case TipoAttivita.Commento
                    ChiaveLingua = If(UtenteCorrente, "msghaicommentato", "msghacommentato")
                    Messaggio = If(Language.ContainsKey(ChiaveLingua), Language(ChiaveLingua), ChiaveLingua)
                Case TipoAttivita.Assegnazione
                    ' Assignment has three outcomes for each point of view. No user and no group
                    ' means the assignment was removed; the logged-in user as assignee means
                    ' taking charge, or being assigned when someone else acted; anything else is a
                    ' plain assignment. Example: another user assigns the logged-in user, so
                    ' UtenteCorrente is False, UtenteAssegnato equals Login.Utente, and the key is
                    ' "msgseistatoassegnato".
                    If UtenteCorrente Then
                        If String.IsNullOrWhiteSpace(Att.UtenteAssegnato) AndAlso String.IsNullOrWhiteSpace(Att.GruppoAssegnato) Then
                            ChiaveLingua = "msghaitoltoassegn"
                        ElseIf Att.UtenteAssegnato = Login.Utente Then
                            ChiaveLingua = "msghaipresoincarico"
                        Else
                            ChiaveLingua = "msghaiassegnato"
                        End If
                    Else
                        If String.IsNullOrWhiteSpace(Att.UtenteAssegnato) AndAlso String.IsNullOrWhiteSpace(Att.GruppoAssegnato) Then
                            ChiaveLingua = "msghatoltoassegn"
                        ElseIf Att.UtenteAssegnato = Login.Utente Then
                            ChiaveLingua = "msgseistatoassegnato"
                        Else
                            ChiaveLingua = "msghaassegnato"
                        End If
                    End If
                    Messaggio = If(Language.ContainsKey(ChiaveLingua), Language(ChiaveLingua), ChiaveLingua)
                Case TipoAttivita.ApprovazioneTicket
                    ChiaveLingua = If(UtenteCorrente, "msghaicambiatoapprovazione", "msghacambiatoapprovazione")
                    Messaggio = If(Language.ContainsKey(ChiaveLingua), Language(ChiaveLingua), ChiaveLingua)
                Case TipoAttivita.CambioStato
                    ChiaveLingua = If(UtenteCorrente, "msghaicambiatostato", "msghacambiatostato")
                    Messaggio = If(Language.ContainsKey(ChiaveLingua), Language(ChiaveLingua), ChiaveLingua)
                    ' For a state change into an in-progress or waiting base state, the progress
                    ' phrase is appended after the state message.
                    If Att.StatoTicket.StatoBase = StatoBaseTicket.InCorso OrElse Att.StatoTicket.StatoBase = StatoBaseTicket.InAttesa Then Messaggio = Messaggio & " " & If(Language.ContainsKey("msgavanzamento"), Language("msgavanzamento"), "msgavanzamento")
                Case TipoAttivita.Chiusura
                    ChiaveLingua = If(UtenteCorrente, "msghaichiuso", "msghachiuso")
                    Messaggio = If(Language.ContainsKey(ChiaveLingua), Language(ChiaveLingua), ChiaveLingua)
                ' These document and order activities carry their text in the note. Messaggio is
                ' still empty here, so the result is " - " followed by the note, and NotaInclusa
                ' stops the note from being appended a second time at the end.
                Case TipoAttivita.Pratica, TipoAttivita.VariazionePratica, TipoAttivita.ControlloManutezione, TipoAttivita.VariazioneContrManut, TipoAttivita.OrdineAcquisto, TipoAttivita.OrdineContoLavoro, TipoAttivita.VariazioneOrdineAcquisto, TipoAttivita.VariazioneOrdineContoLavoro, TipoAttivita.VariazionePeriodoCompletamentoPrevisto, TipoAttivita.DDTFornitore, TipoAttivita.FTTFornitore, TipoAttivita.VariazioneDDTFornitore, TipoAttivita.VariazioneFTTFornitore
                    Messaggio = Messaggio & " - " & Att.Nota
                    NotaInclusa = True
                Case TipoAttivita.ApprovazioneTicketFiglio
                    ' The message is produced only when the referenced ticket exists (Chiave > 0).
                    ' Otherwise Messaggio stays empty, and only the date phrase and the note can
                    ' appear.
                    If If(TicketRif.Chiave <= 0, RecuperaTicket(Att.ChiaveTestataRiferimento), TicketRif).Chiave > 0 Then
                        ChiaveLingua = If(UtenteCorrente, "msghaicambiatoapprovazionefiglio", "msghacambiatoapprovazionefiglio")
                        Messaggio = If(Language.ContainsKey(ChiaveLingua), Language(ChiaveLingua), ChiaveLingua)
                    End If
                Case TipoAttivita.VersionaturaProject
                    If If(TicketRif.Chiave <= 0, RecuperaTicket(Att.ChiaveTestataRiferimento), TicketRif).Chiave > 0 Then Messaggio = If(Language.ContainsKey("msgversionato"), Language("msgversionato"), "msgversionato")
                Case TipoAttivita.CambioPriorita
                    ChiaveLingua = If(UtenteCorrente, "msghaicambiatopriorita", "msghacambiatopriorita")
                    Messaggio = If(Language.ContainsKey(ChiaveLingua), Language(ChiaveLingua), ChiaveLingua)
                Case TipoAttivita.AzioneAutomatica
                    Messaggio = If(Language.ContainsKey("msgazioneauto"), Language("msgazioneauto"), "msgazioneauto")
                Case Else
                    ' Other activity types get a generic HTML block that names the task or project
                    ' by {NUMERO} and by its subject, with each part translated using the key
                    ' fallback.
                    Testo = If(Language.ContainsKey("attivita"), Language("attivita"), "attivita") & " "
                    Testo = Testo & If(Language.ContainsKey(TipoTicket), Language(TipoTicket), TipoTicket) & " "
                    Testo = Testo & If(Language.ContainsKey("numero"), Language("numero"), "numero") & " {NUMERO}.<br/><br/>"
                    Testo = Testo & If(Language.ContainsKey("oggettodel" & TipoTicket), Language("oggettodel" & TipoTicket), "oggettodel" & TipoTicket) & " " & ObjTicket.Oggetto & "<br/><br/>"
                    Messaggio = Testo
            End Select

            ' The date phrase is appended last; the loop below fills any {DATA} or {ORA} tokens it
            ' holds from Att.Data.
            If MostraDate Then Messaggio = Messaggio & " " & If(Language.ContainsKey("msgindataalle"), Language("msgindataalle"), "msgindataalle")

            ' Collects the distinct single-brace tokens made of uppercase letters and digits; the
            ' lookarounds skip doubled braces. For "{UTENTE} and {{X}} and {UTENTE}" the result is
            ' just "{UTENTE}", because the inner {X} is preceded by "{" and followed by "}".
            Dim Segnaposti As IEnumerable(Of String) = Regex.Matches(Messaggio, "(?<!{){[A-Z0-9]+}(?!})", RegexOptions.ExplicitCapture Or RegexOptions.Compiled).Cast(Of Match)().Select(Function(M) M.Value).Distinct()

            Testo = Messaggio
            For Each Segnaposto As String In Segnaposti
                Dim Valore As String = ""
                ' A token not listed here keeps Valore = "" and is therefore removed from the
                ' text.
                Select Case Segnaposto
                    Case "{UTENTE}"
                        ' The author is shown in bold. With NascondiAdmin set, the listed accounts
                        ' show the translated "system" label instead of a name.
                        Valore = "<b>" & If(UtenteCorrente, If(Language.ContainsKey("tu"), Language("tu"), "tu"), GetUserOrSystem(DBSys, NascondiAdmin, Att.Utente, Language.Translate("system", ""))) & "</b>"
                    Case "{NUMERO}"
                        Valore = ObjTicket.Numero
                    Case "{OGGETTO}"
                        Valore = ObjTicket.Oggetto
                    Case "{ASSEGNATO}"
                        ' Uses the assigned user's name if there is one, then the assigned group's
                        ' description from an_gruppi, and otherwise an empty string.
                        Valore = CStr(If(Att.UtenteAssegnato <> "", GetUserOrSystem(DBSys, NascondiAdmin, Att.UtenteAssegnato, Language.Translate("system", "")), If(Att.GruppoAssegnato <> "", Utility.GetCodeValue(DBSys, "an_gruppi", Att.GruppoAssegnato, "CODICE", "DESCRIZIONE", False, Nothing, "", -1), "")))
                    Case "{STATO}"
                        ' Looks up the state description in the chosen language, and falls back to
                        ' the state's own Descrizione when the translation is blank.
                        Valore = If(FunzLingue.RecuperaSingoloValore(Login.DBAziendaString, "an_ticket_stati_desc", Att.StatoTicket.Codice, Lingua, UsaDittaNuovo, Nothing), "").Trim()
                        If String.IsNullOrWhiteSpace(Valore) Then Valore = Att.StatoTicket.Descrizione
                    Case "{PRIORITA}"
                        ' A priority value outside the four cases listed leaves the token empty.
                        Select Case Att.Priorita
                            Case Priorita.Bassa
                                Valore = If(Language.ContainsKey("bassa"), Language("bassa"), "bassa")
                            Case Priorita.Media
                                Valore = If(Language.ContainsKey("media"), Language("media"), "media")
                            Case Priorita.Alta
                                Valore = If(Language.ContainsKey("alta"), Language("alta"), "alta")
                            Case Priorita.Bloccante
                                Valore = If(Language.ContainsKey("bloccante"), Language("bloccante"), "bloccante")
                        End Select
                    Case "{AVANZAMENTO}"
                        Valore = CStr(Att.Avanzamento)
                    Case "{VERSIONETICKETRIF}"
                        ' Each token that needs the referenced ticket repeats the same
                        ' TicketRif-or-fetch choice, so passing an already loaded TicketRif avoids
                        ' repeated RecuperaTicket calls.
                        Dim TicketVersione As Ticket = If(TicketRif.Chiave <= 0, RecuperaTicket(Att.ChiaveTestataRiferimento), TicketRif)
                        If TicketVersione.Chiave > 0 Then Valore = CStr(TicketVersione.VersioneCopia)
                    Case "{NUMEROTICKETRIF}"
                        Dim TicketNumero As Ticket = If(TicketRif.Chiave <= 0, RecuperaTicket(Att.ChiaveTestataRiferimento), TicketRif)
                        If TicketNumero.Chiave > 0 Then Valore = TicketNumero.Numero
                    Case "{APPROVAZIONE}"
                        Select Case ObjTicket.Approvato
                            Case approvazioneProject.Approvato
                                Valore = If(Language.ContainsKey("approvato"), Language("approvato"), "approvato")
                            Case approvazioneProject.inAttesa
                                Valore = If(Language.ContainsKey("inattesaappr"), Language("inattesaappr"), "inattesaappr")
                            Case approvazioneProject.NonApprovvato
                                Valore = If(Language.ContainsKey("nonapprovato"), Language("nonapprovato"), "nonapprovato")
                        End Select
                    Case "{APPROVAZIONEFIGLIO}"
                        Dim TicketFiglio As Ticket = If(TicketRif.Chiave <= 0, RecuperaTicket(Att.ChiaveTestataRiferimento), TicketRif)
                        If TicketFiglio.Chiave > 0 Then
                            Select Case TicketFiglio.Approvato
                                Case approvazioneProject.Approvato
                                    Valore = If(Language.ContainsKey("approvato"), Language("approvato"), "approvato")
                                Case approvazioneProject.inAttesa
                                    Valore = If(Language.ContainsKey("inattesaappr"), Language("inattesaappr"), "inattesaappr")
                                Case approvazioneProject.NonApprovvato
                                    Valore = If(Language.ContainsKey("nonapprovato"), Language("nonapprovato"), "nonapprovato")
                            End Select
                        End If
                    Case "{DATA}"
                        ' The "/" in a custom format pattern is replaced by the current culture's
                        ' date separator; {ORA} below uses a 24-hour clock.
                        Valore = Att.Data.ToString("dd/MM/yyyy")
                    Case "{ORA}"
                        Valore = Att.Data.ToString("HH:mm")
                End Select
                ' String.Replace substitutes every occurrence of the token, which is why the
                ' Distinct list above is enough.
                Testo = Testo.Replace(Segnaposto, Valore)
            Next

            ' In header mode the sentence goes only to Intestazione, leaving Descrizione empty so
            ' that it can hold the note.
            If SeparaIntestazione Then
                Intestazione = Testo
            Else
                Descrizione = Testo
            End If

            ' Appends the trimmed note unless it is already embedded or suppressed. The
            ' "</br></br>" separator is added only when text comes before the note, so in header
            ' mode the return value is the bare note.
            If If(Att.Nota, "").Trim() <> "" AndAlso Not NotaInclusa AndAlso Not NonStampareNota Then Descrizione = Descrizione & If(If(Descrizione, "").Trim() <> "", "</br></br>", "") & If(Att.Nota, "").Trim()

            Return Descrizione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_GeneraDescrizioneAttivitaTicket"
        End Try
    End Function

    ''' <summary>
    ''' When NascondiAdmin is set, returns LangSystem for a fixed list of account codes and for any
    ''' code starting with "admin_". Otherwise it returns the user's NOME and COGNOME, joined by a
    ''' space, from an_utenti via Utility.GetCodeValue.
    ''' </summary>
    Private Function GetUserOrSystem(DBSys As OdbcConnection, NascondiAdmin As Boolean, Codice As String, LangSystem As String) As String
        Dim Risultato As String = ""
        If NascondiAdmin AndAlso (Codice = "system" OrElse Codice = "admetm" OrElse Codice = "jalvevio" OrElse Codice.StartsWith("admin_")) Then
            Risultato = LangSystem
        Else
            Risultato = CStr(Utility.GetCodeValue(DBSys, "an_utenti", Codice, "CODICE", "CONCAT(NOME,' ',COGNOME)", False, Nothing, "", -1))
        End If
        Return Risultato
    End Function

    ''' <summary>
    ''' Opens its own connection and transaction on the company database, runs the inner overload
    ''' and commits. A result not greater than zero is turned into an exception, so the transaction
    ''' rolls back and -1 is returned.
    ''' </summary>
    Public Function ModificaAttivitaTicket(ChiaveAttivita As String, Nota As String, Tipo As TipoAttivita, UtenteAssegnatoOrigine As String, UtenteAssegnato As String, GruppoAssegnato As String, StatoTicketOrigine As StatoPrj, StatoTicket As StatoPrj, ChiaveAllegato As Integer) As Integer
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            Dim Chiave As Integer = ModificaAttivitaTicket(DBdata, DBdataTran, ChiaveAttivita, Nota, Tipo, UtenteAssegnatoOrigine, UtenteAssegnato, GruppoAssegnato, StatoTicketOrigine, StatoTicket, ChiaveAllegato)
            If Not Chiave > 0 Then Throw New Exception("er_ModificaAttivitaTicket_" & CStr(Chiave))
            DBdataTran.Commit()
            DBdata.Close()
            Return Chiave
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates one activity row inside the caller's transaction and returns its key, or -1 after
    ''' logging. ODBC binds "?" markers by position and ignores the parameter names, so the
    ''' AddWithValue calls must stay in the same order as the markers in the SQL.
    ''' </summary>
    Public Function ModificaAttivitaTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveAttivita As String, Nota As String, Tipo As TipoAttivita, UtenteAssegnatoOrigine As String, UtenteAssegnato As String, GruppoAssegnato As String, StatoTicketOrigine As StatoPrj, StatoTicket As StatoPrj, ChiaveAllegato As Integer) As Integer
        Try
            Dim SQL As String = "UPDATE dt_ticket_att SET"
            SQL &= " PWDATA=CURRENT_TIMESTAMP,"
            SQL &= " PWUTENTE=?,"
            SQL &= " PWPROGRAMMA=?,"
            SQL &= " NOTA=?,"
            ' The activity type is written as its integer value; the attachment key and the row
            ' key are also written straight into the statement text.
            SQL &= " TIPO='" & CStr(CInt(Tipo)) & "',"
            SQL &= " UTENTEASSEGNATOORIGINE=?,"
            SQL &= " UTENTEASSEGNATO=?,"
            SQL &= " GRUPPOASSEGNATO=?,"
            SQL &= " STATOTICKETORIGINE=?,"
            SQL &= " STATOTICKET=?,"
            SQL &= " CHIAVEALLEGATO=" & CStr(ChiaveAllegato)
            ' CInt throws when ChiaveAttivita is not numeric, and that exception ends in the -1
            ' return.
            SQL &= " WHERE CHIAVE=" & CStr(CInt(ChiaveAttivita))
            ' With the company filter on, a row matches when its DITTA is null, empty or equal to
            ' the logged-in company. This marker comes last, matching the last parameter added.
            If UsaDittaNuovo Then SQL &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"

            Dim Cmd As New OdbcCommand(SQL, DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            Cmd.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' The note arrives URI-escaped and is unescaped before it is stored, so "a%20b" is
            ' saved as "a b".
            Cmd.Parameters.AddWithValue("NOTA", Uri.UnescapeDataString(Nota))
            Cmd.Parameters.AddWithValue("UTENTEASSEGNATOORIGINE", If(UtenteAssegnatoOrigine, ""))
            Cmd.Parameters.AddWithValue("UTENTEASSEGNATO", If(UtenteAssegnato, ""))
            Cmd.Parameters.AddWithValue("GRUPPOASSEGNATO", If(GruppoAssegnato, ""))
            Cmd.Parameters.AddWithValue("STATOTICKETORIGINE", If(StatoTicketOrigine.Codice, ""))
            Cmd.Parameters.AddWithValue("STATOTICKET", If(StatoTicket.Codice, ""))
            If UsaDittaNuovo Then Cmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))

            ' Exactly one row must change. A missing key, or a row belonging to another company,
            ' gives 0 and is reported as -1.
            If Not Cmd.ExecuteNonQuery() = 1 Then Throw New Exception()
            Return CInt(ChiaveAttivita)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Deletes one activity in its own transaction, and returns True only when the inner overload
    ''' succeeded and the commit went through.
    ''' </summary>
    Public Function EliminaAttivitaTicket(Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            If Not EliminaAttivitaTicket(DBdata, DBdataTran, Chiave) Then Throw New Exception("ER_EliminaAttivitaTicket_" & CStr(Chiave))
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Removes the row from dt_ticket_att through the caller's connection and transaction, so the
    ''' caller decides whether the delete is committed. A separate transaction on the archive
    ''' database is opened here; it is committed when exactly one row was deleted and rolled back
    ''' otherwise.
    ''' </summary>
    Public Function EliminaAttivitaTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef Chiave As Integer) As Boolean
        Dim DBArchivio As New OdbcConnection(Login.DBArchivioString)
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction()
            Dim Condizioni As New StringCollection()
            Condizioni.Add("CHIAVE=" & CStr(Chiave))
            ' Applies the same company filter as the update, built as condition text for
            ' Utility.DeleteRecord.
            If UsaDittaNuovo Then Condizioni.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
            ' Any deleted-row count other than 1 raises the exception that rolls back the archive
            ' transaction and makes the method return False.
            If Not Utility.DeleteRecord(DBdata, DBdataTran, "dt_ticket_att", Condizioni, True) = 1 Then Throw New Exception("er_EliminaAttivitaTicket_" & CStr(Chiave))
            DBArchivioTran.Commit()
            DBArchivio.Close()
            Return True
        Catch ex As Exception
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Clears the reference fields of one activity in its own transaction, and commits only when
    ''' the inner overload returns True.
    ''' </summary>
    Public Function EliminaRiferimentiAttivitaTicket(Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            If Not EliminaRiferimentiAttivitaTicket(DBdata, DBdataTran, Chiave) Then Throw New Exception("ER_EliminaRiferimentiAttivitaTicket_" & CStr(Chiave))
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Resets the reference type and the referenced header and row keys to 0, detaching the
    ''' activity from the record it pointed to. DBdataTran may be Nothing, in which case the command
    ''' runs on the connection without a transaction.
    ''' </summary>
    Public Function EliminaRiferimentiAttivitaTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef Chiave As Integer) As Boolean
        Try
            Dim SQL As String = " UPDATE dt_ticket_att "
            SQL &= " SET TIPORIFERIMENTO = " & CStr(0) & ","
            SQL &= "  CHIAVETESTATARIFERIMENTO = 0,"
            SQL &= "  CHIAVERIGARIFERIMENTO = 0"
            SQL &= " WHERE CHIAVE = " & CStr(Chiave)
            If UsaDittaNuovo Then SQL &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"

            Dim Cmd As New OdbcCommand()
            If DBdataTran Is Nothing Then
                Cmd = New OdbcCommand(SQL, DBdata)
            Else
                Cmd = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            If UsaDittaNuovo Then Cmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))

            ' Exactly one updated row is required, under the same company filter as the other
            ' writes.
            If Not Cmd.ExecuteNonQuery() = 1 Then Throw New Exception("er_EliminaRiferimentiAttivitaTicket_" & CStr(Chiave))
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and delegates to the overload that takes a transaction, passing
    ''' Nothing for it; returns Nothing on failure.
    ''' </summary>
    Public Function RecuperaTicketApprovazioneDaRiferimento(TipoRiferimento As TipoRiferimentoAttivita, ChiaveRiferimento As Integer) As Ticket
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            Dim TicketApprovazione As Ticket
            Dim DBdataTran As OdbcTransaction = Nothing
            TicketApprovazione = RecuperaTicketApprovazioneDaRiferimento(DBdata, DBdataTran, TipoRiferimento, ChiaveRiferimento)
            DBdata.Close()
            Return TicketApprovazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's already open connection, delegates in the same way with a Nothing
    ''' transaction, and leaves the connection open for the caller.
    ''' </summary>
    Public Function RecuperaTicketApprovazioneDaRiferimento(ByRef DBdata As OdbcConnection, TipoRiferimento As TipoRiferimentoAttivita, ChiaveRiferimento As Integer) As Ticket
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Return RecuperaTicketApprovazioneDaRiferimento(DBdata, DBdataTran, TipoRiferimento, ChiaveRiferimento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
