' Builds the HTML text that describes one activity on a ticket or project, choosing a localized
' phrase by activity type and appending dates, names, status and the free note. The first overload
' opens its own connection from Login.DBString and hands it to the second overload, which does all
' the work on the caller's connection. Parameters and the language dictionary are loaded only when
' the caller passes none, and they go back through ByRef arguments, so a caller can reuse them
' across many calls. Both overloads log any failure and return the key
' "er_GeneraDescrizioneAttivitaTicket" instead of a description.
Imports System
Imports System.Data.Odbc
Imports TelnoVan
Imports System.Net.Mail
Imports System.Net

Partial Public Class FunzioniTicket

#Region "Gestione Attività"

    ''' <summary>
    ''' Restituisce la descrizione dell'attività sul ticket
    ''' </summary>
    Public Function GeneraDescrizioneAttivitaTicket(ByVal Utente As String,
                                                     ByVal GruppoAssegnato As String,
                                                     ByVal UtenteAssegnato As String,
                                                     ByVal Tipo As TipoAttivita,
                                                     ByVal StatoTicket As StatoPrj,
                                                     ByVal Avanzamento As Integer,
                                                     ByVal Esito As Esito,
                                                     ByVal Data As Date,
                                                     ByVal Nota As String,
                                                     ByVal TipoRiferimentoattivita As TipoRiferimentoAttivita,
                                                     ByVal ChiaveTestataRiferimento As Integer,
                                                     ByVal ChiaveRigaRiferimento As Integer,
                                                     ByVal ObjTicket As Ticket,
                                                     Optional ByVal SeparaIntestazione As Boolean = False,
                                                     Optional ByRef Intestazione As String = "",
                                                     Optional ByRef ListaParametri As Generic.Dictionary(Of String, String) = Nothing,
                                                     Optional ByRef Language As Generic.Dictionary(Of String, String) = Nothing,
                                                     Optional ByVal TicketRif As Ticket = Nothing) _
                                                    As String
        ' The connection is owned here. Finally closes it if Open succeeded but a later step threw
        ' before the explicit Close.
        Dim DBSys As New OdbcConnection
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            ' Intestazione, ListaParametri and Language are passed ByRef straight through, so
            ' whatever the inner overload loads or fills reaches this method's caller too.
            Dim Descrizione As String = GeneraDescrizioneAttivitaTicket(DBSys, Utente, GruppoAssegnato, UtenteAssegnato, Tipo, StatoTicket, Avanzamento, Esito, Data, Nota, TipoRiferimentoattivita, ChiaveTestataRiferimento, ChiaveRigaRiferimento, ObjTicket, SeparaIntestazione, Intestazione, ListaParametri, Language, TicketRif)
            DBSys.Close()
            Return Descrizione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The inner overload returns the same key for its own failures, so callers cannot tell
            ' which level failed.
            Return "er_GeneraDescrizioneAttivitaTicket"
        Finally
            If DBSys.State <> ConnectionState.Closed Then
                DBSys.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' The caller owns DBSys and must have opened it. User and group names are read through it,
    ''' while status translations go through FunzioniLingue with Login.DBAziendaString.
    ''' </summary>
    Public Function GeneraDescrizioneAttivitaTicket(ByRef DBSys As OdbcConnection,
                                                     ByVal Utente As String,
                                                     ByVal GruppoAssegnato As String,
                                                     ByVal UtenteAssegnato As String,
                                                     ByVal Tipo As TipoAttivita,
                                                     ByVal Stato As StatoPrj,
                                                     ByVal Avanzamento As Integer,
                                                     ByVal EsitoTicket As Esito,
                                                     ByVal Data As Date,
                                                     ByVal Nota As String,
                                                     ByVal TipoRiferimentoattivita As TipoRiferimentoAttivita,
                                                     ByVal ChiaveTestataRiferimento As Integer,
                                                     ByVal ChiaveRigaRiferimento As Integer,
                                                     ByVal ObjTicket As Ticket,
                                                     Optional ByVal SeparaIntestazione As Boolean = False,
                                                     Optional ByRef Intestazione As String = "",
                                                     Optional ByRef ListaParametri As Generic.Dictionary(Of String, String) = Nothing,
                                                     Optional ByRef Language As Generic.Dictionary(Of String, String) = Nothing,
                                                     Optional ByVal TicketRif As Ticket = Nothing) _
                                                    As String
        Try
            Dim Risultato As String = ""
            Dim EscludiNota As Boolean = False
            Dim oFunz As New FunzioniLingue(Login)
            ' Loaded only when Nothing. Because the argument is ByRef, the caller gets the filled
            ' dictionary back and can pass it on the next call to skip the reload.
            If ListaParametri Is Nothing Then ListaParametri = Utility.GetParameters("GestioneTicket", "", True)
            Dim LinguaGestione As String = Login.Lingua
            ' A non-blank FORZALINGUAGESTIONE overrides the login language for both the dictionary
            ' and the status translation. The & "" stops a Nothing value from throwing on Trim.
            If ListaParametri.ContainsKey("FORZALINGUAGESTIONE") AndAlso (ListaParametri("FORZALINGUAGESTIONE") & "").Trim <> "" Then
                LinguaGestione = ListaParametri("FORZALINGUAGESTIONE")
            End If
            ' Every lookup below falls back to the key itself when the dictionary lacks it. For
            ' example, a missing "msginserito" shows the text msginserito in the output.
            If Language Is Nothing Then Language = Utility.GetDictionary(LinguaGestione, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")

            ' The name comes from an_utenti by CODICE and is HTML-encoded because the result is
            ' HTML. An unknown user yields "<b></b>", and most cases below append to this prefix.
            Dim Descrizione As String = "<b>" & WebUtility.HtmlEncode(Utility.GetCodeValue(DBSys, "an_utenti", Utente, "CODICE", "CONCAT(NOME,' ',COGNOME)", False, Nothing, "", -1) & "") & "</b>"

            ' A ticket with a positive TicketOrigine is called a task, otherwise a project. Only
            ' Case Else uses this word, as a dictionary key.
            Dim Riferimento As String = If(ObjTicket.TicketOrigine > 0, "task", "project")

            Select Case Tipo

                Case TipoAttivita.Coinvolgimento

                    ' The date follows the phrase with no separator, so any spacing must come from
                    ' the dictionary text. Every case uses the fixed format dd/MM/yyyy HH:mm.
                    Descrizione &= $"{If(Language.ContainsKey("msgcoinvolgi"), Language("msgcoinvolgi"), "msgcoinvolgi")}{Data.ToString("dd/MM/yyyy HH:mm")}"

                Case TipoAttivita.Inserimento

                    Descrizione &= $"{If(Language.ContainsKey("msginserito"), Language("msginserito"), "msginserito")}{Data.ToString("dd/MM/yyyy HH:mm")}"

                Case TipoAttivita.Commento

                    Descrizione &= $"{If(Language.ContainsKey("aggcommento"), Language("aggcommento"), "aggcommento")}{Data.ToString("dd/MM/yyyy HH:mm")}"

                Case TipoAttivita.Assegnazione

                    Descrizione &= $"{If(Language.ContainsKey("assegnaticket"), Language("assegnaticket"), "assegnaticket")}{Data.ToString("dd/MM/yyyy HH:mm")}&nbsp;&nbsp;&nbsp;&nbsp;"
                    ' A named user takes priority over a group. When both are blank, only the
                    ' spacing is added before the status label.
                    If UtenteAssegnato & "" <> "" Then
                        Descrizione &= If(Language.ContainsKey("utenteassegnato"), Language("utenteassegnato"), "utenteassegnato") & ": " & WebUtility.HtmlEncode(Utility.GetCodeValue(DBSys, "an_utenti", UtenteAssegnato, "CODICE", "CONCAT(NOME,' ',COGNOME)", False, Nothing, "", -1) & "")
                    ElseIf GruppoAssegnato & "" <> "" Then
                        Descrizione &= If(Language.ContainsKey("gruppoassegnato"), Language("gruppoassegnato"), "gruppoassegnato") & ": " & WebUtility.HtmlEncode(Utility.GetCodeValue(DBSys, "an_gruppi", GruppoAssegnato, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "")
                    End If

                    Descrizione &= "&nbsp;&nbsp;&nbsp;&nbsp;" & If(Language.ContainsKey("statodelticket"), Language("statodelticket"), "statodelticket")
                    ' The status is translated from an_ticket_stati_desc in the management
                    ' language. A blank translation falls back to Stato.Descrizione.
                    Dim Dess As String = (oFunz.RecuperaSingoloValore(Login.DBAziendaString, "an_ticket_stati_desc", Stato.Codice, LinguaGestione, UsaDittaNuovo, Nothing) & "").Trim
                    If Dess <> "" Then
                        Descrizione &= Dess
                    Else
                        Descrizione &= Stato.Descrizione
                    End If
                    ' Progress is shown only for in-progress or waiting base states. For example,
                    ' Avanzamento 40 adds "avanzamento: 40%" when that key is untranslated.
                    If Stato.StatoBase = StatoBaseTicket.InCorso OrElse Stato.StatoBase = StatoBaseTicket.InAttesa Then
                        Descrizione &= $"&nbsp;{If(Language.ContainsKey("avanzamento"), Language("avanzamento"), "avanzamento")}: {CStr(Avanzamento)}%"
                    End If

                Case TipoAttivita.CambioStato

                    ' Same status and progress block as the assignment case, without the assignee
                    ' part.
                    Descrizione &= $"{If(Language.ContainsKey("cambiostato"), Language("cambiostato"), "cambiostato")}{Data.ToString("dd/MM/yyyy HH:mm")}"

                    Descrizione &= "&nbsp;&nbsp;&nbsp;&nbsp;" & If(Language.ContainsKey("statodelticket"), Language("statodelticket"), "statodelticket")
                    Dim LinguaStato As String = (oFunz.RecuperaSingoloValore(Login.DBAziendaString, "an_ticket_stati_desc", Stato.Codice, LinguaGestione, UsaDittaNuovo, Nothing) & "").Trim
                    If LinguaStato <> "" Then
                        Descrizione &= LinguaStato
                    Else
                        Descrizione &= Stato.Descrizione
                    End If
                    If Stato.StatoBase = StatoBaseTicket.InCorso OrElse Stato.StatoBase = StatoBaseTicket.InAttesa Then
                        Descrizione &= $"&nbsp;{If(Language.ContainsKey("avanzamento"), Language("avanzamento"), "avanzamento")}: {CStr(Avanzamento)}%"
                    End If

                Case TipoAttivita.ApprovazioneTicket

                    ' The wording depends on ObjTicket.Approvato, not on an argument. Any other
                    ' approval value adds nothing after the user name.
                    If ObjTicket.Approvato = approvazioneProject.Approvato Then
                        Descrizione &= $" {If(Language.ContainsKey("approvato"), Language("approvato"), "approvato")} {Data.ToString("dd/MM/yyyy HH:mm")}"
                    ElseIf ObjTicket.Approvato = approvazioneProject.NonApprovvato Then
                        Descrizione &= $" {If(Language.ContainsKey("nonapprovvato"), Language("nonapprovvato"), "nonapprovvato")} {Data.ToString("dd/MM/yyyy HH:mm")}"
                    End If

                Case TipoAttivita.Chiusura

                    ' On closure, the text labelled as outcome is the translated status
                    ' description. EsitoTicket is not used.
                    Descrizione &= $"{If(Language.ContainsKey("chiusoticket"), Language("chiusoticket"), "chiusoticket")}{Data.ToString("dd/MM/yyyy HH:mm")}. "
                    Descrizione &= $"{If(Language.ContainsKey("esito"), Language("esito"), "esito")}: "
                    Dim Dess As String = (oFunz.RecuperaSingoloValore(Login.DBAziendaString, "an_ticket_stati_desc", Stato.Codice, LinguaGestione, UsaDittaNuovo, Nothing) & "").Trim
                    If Dess <> "" Then
                        Descrizione &= Dess
                    Else
                        Descrizione &= Stato.Descrizione
                    End If

                ' For activities tied to documents and periods, the caller's Nota is the
                ' description. EscludiNota stops the same note from being appended again at the
                ' end.
                Case TipoAttivita.Pratica, TipoAttivita.VariazionePratica,
                     TipoAttivita.ControlloManutezione, TipoAttivita.VariazioneContrManut,
                     TipoAttivita.OrdineAcquisto, TipoAttivita.OrdineContoLavoro, TipoAttivita.VariazioneOrdineAcquisto, TipoAttivita.VariazioneOrdineContoLavoro,
                     TipoAttivita.VariazionePeriodoCompletamentoPrevisto,
                     TipoAttivita.DDTFornitore, TipoAttivita.FTTFornitore, TipoAttivita.VariazioneDDTFornitore, TipoAttivita.VariazioneFTTFornitore

                    Descrizione &= $" - {Nota}"
                    EscludiNota = True

                Case TipoAttivita.ApprovazioneTicketFiglio

                    ' A TicketRif with a positive key saves a reload. Otherwise the ticket is
                    ' fetched by ChiaveTestataRiferimento, and if that yields no key above zero,
                    ' nothing is added.
                    Dim Tic As Ticket = If(TicketRif.Chiave > 0, TicketRif, RecuperaTicket(ChiaveTestataRiferimento))
                    If Tic.Chiave > 0 Then
                        Descrizione &= $" - {If(Language.ContainsKey("ticketfiglio"), Language("ticketfiglio"), "ticketfiglio")}&nbsp;{Tic.Numero}&nbsp;"
                        ' "non" is inserted only for NonApprovvato, so every other approval value
                        ' reads as approved.
                        If Tic.Approvato = approvazioneProject.NonApprovvato Then
                            Descrizione &= $"{If(Language.ContainsKey("non"), Language("non"), "non")}&nbsp;"
                        End If
                        Descrizione &= $"{If(Language.ContainsKey("approvato"), Language("approvato"), "approvato")}&nbsp;"
                        Descrizione &= $"{If(Language.ContainsKey("indata"), Language("indata"), "indata")}&nbsp;{Data.ToString("dd/MM/yyyy HH:mm")}"
                    End If

                Case TipoAttivita.VersionaturaProject

                    ' Same ticket lookup as above. The version number shown is the referenced
                    ' ticket's VersioneCopia.
                    Dim Tic As Ticket = If(TicketRif.Chiave > 0, TicketRif, RecuperaTicket(ChiaveTestataRiferimento))
                    If Tic.Chiave > 0 Then
                        Descrizione &= $" - {If(Language.ContainsKey("ticketobsoleto"), Language("ticketobsoleto"), "ticketobsoleto")}.&nbsp;"
                        Descrizione &= $"{If(Language.ContainsKey("nuovaversione"), Language("nuovaversione"), "nuovaversione")}&nbsp;{CStr(Tic.VersioneCopia)}&nbsp;"
                        Descrizione &= $"{If(Language.ContainsKey("creata"), Language("creata"), "creata")}&nbsp;"
                        Descrizione &= $"{If(Language.ContainsKey("indata"), Language("indata"), "indata")}&nbsp;{Data.ToString("dd/MM/yyyy HH:mm")}"
                    End If

                Case TipoAttivita.CambioPriorita

                    Descrizione &= $"{If(Language.ContainsKey("cambiopriorita"), Language("cambiopriorita"), "cambiopriorita")}{Data.ToString("dd/MM/yyyy HH:mm")}"

                Case TipoAttivita.AzioneAutomatica

                    ' No date is appended for automatic actions.
                    Descrizione &= If(Language.ContainsKey("msgazioneauto"), Language("msgazioneauto"), "msgazioneauto")

                Case Else
                    ' This assignment replaces the user-name prefix instead of appending to it. It
                    ' builds a header with the ticket number and subject, both HTML-encoded, with
                    ' keys chosen through Riferimento, such as "oggettodeltask" or
                    ' "oggettodelproject".
                    Descrizione = $"{If(Language.ContainsKey("attivita"), Language("attivita"), "attivita")} "
                    Descrizione &= $"{If(Language.ContainsKey(Riferimento), Language(Riferimento), Riferimento)} "
                    Descrizione &= $"{If(Language.ContainsKey("numero"), Language("numero"), "numero")} {WebUtility.HtmlEncode(ObjTicket.Numero & "")}.<br/><br/>"
                    Descrizione &= $"{If(Language.ContainsKey("oggettodel" & Riferimento), Language("oggettodel" & Riferimento), "oggettodel" & Riferimento)} {WebUtility.HtmlEncode(ObjTicket.Oggetto & "")}<br/><br/>"

            End Select

            ' With SeparaIntestazione the built text goes only to the ByRef Intestazione, and
            ' Risultato stays empty, so the return value holds just the note or nothing.
            If SeparaIntestazione Then
                Intestazione = Descrizione
            Else
                Risultato = Descrizione
            End If

            ' The trimmed note is appended, preceded by "</br></br>" only when Risultato already
            ' has text. A blank note leaves the result unchanged.
            If EscludiNota = False AndAlso (Nota & "").Trim <> "" Then
                Risultato = $"{Risultato}{If((Risultato & "").Trim <> "", "</br></br>", "")}{(Nota & "").Trim}"
            End If

            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Same error key as the outer overload. ByRef arguments loaded before the failure keep
            ' their new values.
            Return "er_GeneraDescrizioneAttivitaTicket"
        End Try
    End Function
#End Region

End Class
