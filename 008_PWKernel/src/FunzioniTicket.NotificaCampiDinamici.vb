' Builds the subject and HTML body of a ticket notification, either from a stored template whose
' placeholders are filled in from the ticket or from fixed wording chosen by activity type.
' GeneraNotificaTicket loads the GestioneTicket parameters and a language dictionary, then calls
' GeneraNotificaTicket_CampiDinamici once for the subject template and once for the body template.
' If there is no template, or either result comes back blank, it writes built-in text instead.
' Every label is a dictionary key, and the key itself is used as the text when no translation
' exists. Results go back through the ByRef Oggetto and Corpo arguments, and the Boolean return
' reports success.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan
Imports TelnoVan.Extensions

Partial Public Class FunzioniTicket

#Region "Notifiche"
    ''' <summary>
    ''' Genera la notifica da comunicare all'utente 
    ''' </summary>
    Public Function GeneraNotificaTicket(ByRef DBDataRead As OdbcConnection, ByRef DBSys As OdbcConnection, ByVal ObjModNotif As ModelloNotifica, ByVal TipoAtt As TipoAttivita, ByVal ObjTicket As Ticket, ByRef Oggetto As String, ByRef Corpo As String, ByVal NotaAttivita As String, ByVal UtenteNotifica As String, Optional LungMaxOggetto As Integer = 70, Optional ByVal TipoMemo As String = "", Optional ByVal DifferenzaGG As TimeSpan = Nothing, Optional ByVal ObjAtt As AttivitaTicket = Nothing, Optional Approvazione As approvazioneProject = approvazioneProject.inAttesa, Optional UserApprovazione As String = "") As Boolean
        'La costruzione della mail viene effettuata a seconda del tipoTicket e del modello impostato
        GeneraNotificaTicket = False
        Dim DizionarioParam As Dictionary(Of String, String) = Nothing
        Try
            ' The parameter dictionary is loaded first because it sets the language and is also
            ' passed on to the activity description builders further down.
            DizionarioParam = Utility.GetParameters("GestioneTicket", , True)
            Dim CodLingua = Login.Lingua
            ' A non-blank CODLINGUAATTIVITALINK parameter replaces the logged-in user's language,
            ' so notifications can use one fixed language whatever the sender's language is.
            If DizionarioParam.ContainsKey("CODLINGUAATTIVITALINK") AndAlso Not String.IsNullOrWhiteSpace(DizionarioParam("CODLINGUAATTIVITALINK")) Then CodLingua = DizionarioParam("CODLINGUAATTIVITALINK")
            Dim DizionarioLingue As Dictionary(Of String, String) = Utility.GetDictionary(CodLingua, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")
            ' A ticket with a positive TicketOrigine is treated as a task and any other ticket as
            ' a project. The word is joined into dictionary keys, so for a task the subject key
            ' becomes "coinvolgimentotasknumero".
            Dim TipoCommessaText As String = If(ObjTicket.TicketOrigine > 0, "task", "project")
            ' Both outputs are reset here because they are ByRef. If an exception occurs later,
            ' the caller may still get whatever was built before it, together with a False return.
            Oggetto = ""
            Corpo = ""

            ' A template is used only when the model has a positive key. Subject and body are
            ' substituted separately, each with the same ticket data.
            If ObjModNotif.Chiave > 0 Then
                Oggetto = GeneraNotificaTicket_CampiDinamici(DBDataRead, DBSys, ObjModNotif.Oggetto, ObjTicket, NotaAttivita, DifferenzaGG, UserApprovazione, DizionarioLingue)
                Corpo = GeneraNotificaTicket_CampiDinamici(DBDataRead, DBSys, ObjModNotif.Corpo, ObjTicket, NotaAttivita, DifferenzaGG, UserApprovazione, DizionarioLingue)
            End If

            ' The built-in wording is the fallback whenever the template path gives nothing
            ' usable. That includes the case where the placeholder routine fails, because it
            ' returns an empty string on error.
            If ObjModNotif.Chiave = 0 OrElse String.IsNullOrWhiteSpace(Oggetto) OrElse String.IsNullOrWhiteSpace(Corpo) Then
                Select Case TipoAtt
                    Case TipoAttivita.Assegnazione, TipoAttivita.Coinvolgimento
                        ' The ticket subject is joined into the notification subject as it stands.
                        ' It is HTML-encoded only where it appears in the body.
                        Oggetto = If(DizionarioLingue.ContainsKey("coinvolgimento" & TipoCommessaText & "numero"), DizionarioLingue("coinvolgimento" & TipoCommessaText & "numero"), "coinvolgimento" & TipoCommessaText & "numero") & " " & ObjTicket.Numero & " - " & ObjTicket.Oggetto
                        Corpo = If(DizionarioLingue.ContainsKey("attenzioneutente"), DizionarioLingue("attenzioneutente"), "attenzioneutente") & " " & Login.DescrizioneUtente & " "
                        If ObjAtt.Chiave > 0 AndAlso ObjAtt.Tipo = TipoAttivita.Assegnazione Then
                            Corpo &= If(DizionarioLingue.ContainsKey("haassegnatoil"), DizionarioLingue("haassegnatoil"), "haassegnatoil")
                        Else
                            Select Case TipoAtt
                                Case TipoAttivita.Assegnazione
                                    Corpo &= If(DizionarioLingue.ContainsKey("lehaassegnatoil"), DizionarioLingue("lehaassegnatoil"), "lehaassegnatoil")
                                Case TipoAttivita.Coinvolgimento
                                    Corpo &= If(DizionarioLingue.ContainsKey("lhacoinvoltanel"), DizionarioLingue("lhacoinvoltanel"), "lhacoinvoltanel")
                            End Select
                        End If
                        Corpo &= " " & If(DizionarioLingue.ContainsKey(TipoCommessaText), DizionarioLingue(TipoCommessaText), TipoCommessaText) & " "
                        Corpo &= If(DizionarioLingue.ContainsKey("numero"), DizionarioLingue("numero"), "numero") & " " & ObjTicket.Numero
                        If ObjAtt.Chiave > 0 AndAlso ObjAtt.Tipo = TipoAttivita.Assegnazione Then
                            Corpo &= " " & If(DizionarioLingue.ContainsKey("a"), DizionarioLingue("a"), "a") & " "
                            ' The assignee code is looked up in an_utenti by CODICE and shown as
                            ' name plus surname. Appending "" turns a Nothing result into an empty
                            ' string.
                            Corpo &= Utility.GetCodeValue(DBSys, "an_utenti", If(ObjAtt.UtenteAssegnato Is Nothing, "", ObjAtt.UtenteAssegnato.Trim), "CODICE", "CONCAT(NOME, ' ', COGNOME)") & ""
                        End If
                        Corpo &= ".<br/><br/>"
                        ' The subject is HTML-encoded because the body is HTML. The description
                        ' goes through ValidateString with KeepHTML, so its own markup survives.
                        Corpo &= If(DizionarioLingue.ContainsKey("oggettodel" & TipoCommessaText), DizionarioLingue("oggettodel" & TipoCommessaText), "oggettodel" & TipoCommessaText) & " " & System.Net.WebUtility.HtmlEncode(ObjTicket.Oggetto) & "<br/><br/>"
                        Corpo &= If(DizionarioLingue.ContainsKey("descrizionedel" & TipoCommessaText), DizionarioLingue("descrizionedel" & TipoCommessaText), "descrizionedel" & TipoCommessaText) & " " & Utility.ValidateString(ObjTicket.Descrizione, MatchType.KeepHTML)
                    Case TipoAttivita.NotificaInizioDipendenza
                        Oggetto = If(DizionarioLingue.ContainsKey("avviso" & TipoCommessaText & "numero"), DizionarioLingue("avviso" & TipoCommessaText & "numero"), "avviso" & TipoCommessaText & "numero") & " " & ObjTicket.Numero & " - " & ObjTicket.Oggetto
                        Corpo = If(DizionarioLingue.ContainsKey("msgpossibileiniziare"), DizionarioLingue("msgpossibileiniziare"), "msgpossibileiniziare") & " " & If(DizionarioLingue.ContainsKey(TipoCommessaText), DizionarioLingue(TipoCommessaText), TipoCommessaText)
                    Case TipoAttivita.NotificaFineDipendenza
                        Oggetto = If(DizionarioLingue.ContainsKey("avviso" & TipoCommessaText & "numero"), DizionarioLingue("avviso" & TipoCommessaText & "numero"), "avviso" & TipoCommessaText & "numero") & " " & ObjTicket.Numero & " - " & ObjTicket.Oggetto
                        Corpo = If(DizionarioLingue.ContainsKey("msgpossibilechiudere"), DizionarioLingue("msgpossibilechiudere"), "msgpossibilechiudere") & " " & If(DizionarioLingue.ContainsKey(TipoCommessaText), DizionarioLingue(TipoCommessaText), TipoCommessaText)
                    ' Both outputs are cleared so that the Expired prefix or the Memo day count
                    ' can start them. The shared text below is then appended with &=, not
                    ' assigned.
                    Case TipoAttivita.Expired, TipoAttivita.Memo
                        Oggetto = ""
                        Corpo = ""
                        Select Case TipoAtt
                            Case TipoAttivita.Expired
                                Oggetto = "(" & If(DizionarioLingue.ContainsKey("siglascaduto"), DizionarioLingue("siglascaduto"), "siglascaduto") & ") "
                                Corpo = "(" & If(DizionarioLingue.ContainsKey("siglascaduto"), DizionarioLingue("siglascaduto"), "siglascaduto") & ")"
                            Case TipoAttivita.Memo
                                ' TotalDays is a Double formatted in the current culture. A
                                ' DifferenzaGG of three days gives "3 ", and a fractional span
                                ' prints its decimals.
                                Corpo = DifferenzaGG.TotalDays.ToString() & " "
                                Corpo &= If(DizionarioLingue.ContainsKey("giornimancanti"), DizionarioLingue("giornimancanti"), "giornimancanti") & " "
                                Select Case (If(TipoMemo, "")).Trim.ToUpper
                                    Case "I"
                                        Corpo &= If(DizionarioLingue.ContainsKey("adinizioprevisto"), DizionarioLingue("adinizioprevisto"), "adinizioprevisto")
                                    Case "F"
                                        Corpo &= If(DizionarioLingue.ContainsKey("afineprevista"), DizionarioLingue("afineprevista"), "afineprevista")
                                End Select
                        End Select
                        ' Appending keeps the "(siglascaduto) " prefix that Expired notifications
                        ' already put on the subject.
                        Oggetto &= If(DizionarioLingue.ContainsKey("promemoria" & TipoCommessaText & "numero"), DizionarioLingue("promemoria" & TipoCommessaText & "numero"), "promemoria" & TipoCommessaText & "numero") & " " & ObjTicket.Numero & " - " & ObjTicket.Oggetto
                        Corpo &= "<br/><br/>" & If(DizionarioLingue.ContainsKey("oggettodel" & TipoCommessaText), DizionarioLingue("oggettodel" & TipoCommessaText), "oggettodel" & TipoCommessaText) & " " & System.Net.WebUtility.HtmlEncode(ObjTicket.Oggetto) & "<br/><br/>"
                        Corpo &= If(DizionarioLingue.ContainsKey("priorita"), DizionarioLingue("priorita"), "priorita") & ": "
                        ' A priority outside the four listed values adds nothing after the
                        ' "priorita: " label.
                        Select Case ObjTicket.Priorita
                            Case Priorita.Bassa
                                Corpo &= If(DizionarioLingue.ContainsKey("bassa"), DizionarioLingue("bassa"), "bassa")
                            Case Priorita.Media
                                Corpo &= If(DizionarioLingue.ContainsKey("media"), DizionarioLingue("media"), "media")
                            Case Priorita.Alta
                                Corpo &= If(DizionarioLingue.ContainsKey("alta"), DizionarioLingue("alta"), "alta")
                            Case Priorita.Bloccante
                                Corpo &= If(DizionarioLingue.ContainsKey("bloccante"), DizionarioLingue("bloccante"), "bloccante")
                        End Select
                        Corpo &= "<br/><br/>" & If(DizionarioLingue.ContainsKey("descrizionedel" & TipoCommessaText), DizionarioLingue("descrizionedel" & TipoCommessaText), "descrizionedel" & TipoCommessaText) & " " & Utility.ValidateString(ObjTicket.Descrizione, MatchType.KeepHTML) & "<br/><br/>"
                        ' Planned dates are stored as yyyyMMdd strings and shown as dd/MM/yyyy.
                        ' The " - " separator is always written, so if only the end date exists
                        ' the line reads "dataprevista  - " followed by that date.
                        If Utility.IsDate(ObjTicket.DataInizioPrevista) OrElse Utility.IsDate(ObjTicket.DataFinePrevista) Then
                            Corpo &= If(DizionarioLingue.ContainsKey("dataprevista"), DizionarioLingue("dataprevista"), "dataprevista") & " "
                            If Utility.IsDate(ObjTicket.DataInizioPrevista) Then Corpo &= " " & Date.ParseExact(ObjTicket.DataInizioPrevista, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                            Corpo &= " - "
                            If Utility.IsDate(ObjTicket.DataFinePrevista) Then Corpo &= " " & Date.ParseExact(ObjTicket.DataFinePrevista, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                        End If
                    Case Else
                        Oggetto = ""
                        ' Only approval activities get a subject prefix, and only when the outcome
                        ' is approved or rejected. A pending approval adds no prefix.
                        If TipoAtt = TipoAttivita.ApprovazioneTicket Then
                            Select Case Approvazione
                                Case approvazioneProject.Approvato
                                    Oggetto = "[APP] "
                                Case approvazioneProject.NonApprovvato
                                    Oggetto = "[REJ] "
                            End Select
                        End If
                        Oggetto &= If(DizionarioLingue.ContainsKey("attivita" & TipoCommessaText & "numero"), DizionarioLingue("attivita" & TipoCommessaText & "numero"), "attivita" & TipoCommessaText & "numero") & " " & ObjTicket.Numero & " - " & ObjTicket.Oggetto

                        Dim current As String = ""

                        If ObjAtt.Chiave > 0 Then
                            ' Only this result, current, is ever placed in the body. The second
                            ' description built below is used only for the comparison log.
                            current = GeneraDescrizioneAttivitaTicket(DBSys, ObjAtt.Utente, ObjAtt.GruppoAssegnato, ObjAtt.UtenteAssegnato, ObjAtt.Tipo, ObjAtt.StatoTicket, ObjAtt.Avanzamento, ObjAtt.Esito, ObjAtt.Data, ObjAtt.Nota, ObjAtt.TipoRiferimento, ObjAtt.ChiaveTestataRiferimento, ObjAtt.ChiaveRigaRiferimento, ObjTicket, False, , DizionarioParam, DizionarioLingue)
                            Dim TestaggioNotifica = Login.Clone
                            If UtenteNotifica.IsNotEmpty Then TestaggioNotifica.Utente = UtenteNotifica
                            ' A second FunzioniTicket is built on Login.Clone, with Utente set to
                            ' UtenteNotifica when one is given, so the description can be
                            ' generated from the recipient's side.
                            Dim TicketsNew As New FunzioniTicket(TestaggioNotifica)

                            Dim model As String = TicketsNew.GeneraDescrizioneAttivitaTicket(DBSys, ObjAtt, ObjTicket, False, , DizionarioParam, DizionarioLingue, , True, False, False)
                            If current <> model Then
                                ' Logging happens only if the PWNETLog\Notifiche folder already
                                ' exists, so it is turned on by creating that folder. Newlines are
                                ' written as a literal \n, which keeps each description on one log
                                ' line.
                                If IO.Directory.Exists(Login.RootPath & "\PWNETLog\Notifiche") Then
                                    Dim fileLoc = Login.RootPath & "\PWNETLog\Notifiche\log.txt"
                                    IO.File.AppendAllText(fileLoc, "Vecchia: " & current.Replace(Environment.NewLine, "\n") & Environment.NewLine)
                                    IO.File.AppendAllText(fileLoc, "Nuova  : " & model.Replace(Environment.NewLine, "\n") & Environment.NewLine)
                                End If
                            End If
                        Else
                            ' The synthetic activity uses the current user, the present time and
                            ' NotaAttivita, with all three reference keys set to 0.
                            current = GeneraDescrizioneAttivitaTicket(DBSys, Login.Utente, ObjTicket.GruppoAssegnato, ObjTicket.UtenteAssegnato, TipoAtt, ObjTicket.StatoTicket, ObjTicket.Avanzamento, ObjTicket.StatoTicket.Esito, DateTime.Now, NotaAttivita, 0, 0, 0, ObjTicket, False, , DizionarioParam, DizionarioLingue)
                        End If
                        ' The description builder reports failure with a string starting with
                        ' "er_". In that case the body keeps only what was built before, and an
                        ' error record is written that carries the activity key.
                        If Not current.StartsWith("er_") Then
                            Corpo &= current
                        Else
                            Utility.LogRecord("Ticket", "er_GeneraDescrizioneAttivitaTicket_" & ObjAtt.Chiave, LogLevel.[Error], "PWNET")
                        End If
                        ' An approved approval also repeats the ticket description after the
                        ' activity text. Rejected or pending approvals do not.
                        If TipoAtt = TipoAttivita.ApprovazioneTicket AndAlso Approvazione = approvazioneProject.Approvato AndAlso Not String.IsNullOrWhiteSpace(ObjTicket.Descrizione) Then
                            Corpo &= " <br><br>" & Utility.ValidateString(ObjTicket.Descrizione, MatchType.KeepHTML)
                        End If
                End Select
            End If
            ' The subject is trimmed and cut only when the limit is above 4. With the default 70,
            ' a trimmed subject of 85 characters becomes its first 67 characters plus "...", which
            ' is 70 in total.
            If LungMaxOggetto > 4 AndAlso If(Oggetto, "").Trim().Length > LungMaxOggetto Then Oggetto = Oggetto.Trim.Substring(0, LungMaxOggetto - 3) & "..."
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces each {TOKEN} in Testo with ticket data and returns the result, or an empty string
    ''' after logging any exception. Replacements run in a fixed order on the growing text, so a
    ''' token carried in by an earlier value is also replaced by a later step. Each token is checked
    ''' with Contains first, so database lookups happen only for tokens the template actually uses.
    ''' </summary>
    Private Function GeneraNotificaTicket_CampiDinamici(ByRef DBDataRead As OdbcConnection, ByRef DBSysRead As OdbcConnection, ByVal Testo As String, ByVal ObjTicket As Ticket, ByVal NotaAttivita As String, ByVal DifferenzaGG As TimeSpan, ByVal UserApprovazione As String, ByVal Language As Dictionary(Of String, String)) As String
        ' A connection passed as Nothing is opened here and owned by this method. These flags make
        ' sure only such connections are closed and released, never one that belongs to the
        ' caller.
        Dim ConnAziendaClose As Boolean = DBDataRead Is Nothing
        Dim ConnSysClose = DBSysRead Is Nothing

        Try
            If ConnAziendaClose Then
                ' Entity lookups use the company database (DBAziendaString). User and group
                ' lookups use the system database (DBString).
                DBDataRead = New OdbcConnection
                DBDataRead.ConnectionString = Login.DBAziendaString
                DBDataRead.Open()
            End If
            If ConnSysClose Then
                DBSysRead = New OdbcConnection
                DBSysRead.ConnectionString = Login.DBString
                DBSysRead.Open()
            End If
            Dim tmpString As String = ""
            Dim notifica As String = Testo
            If notifica.Contains("{NUMERO}") Then
                notifica = notifica.Replace("{NUMERO}", ObjTicket.Numero)
            End If
            If notifica.Contains("{OGGETTO}") Then
                notifica = notifica.Replace("{OGGETTO}", Utility.ValidateString(If(ObjTicket.Oggetto, ""), MatchType.KeepHTML))
            End If
            If notifica.Contains("{DESCRIZIONE}") Then
                notifica = notifica.Replace("{DESCRIZIONE}", Utility.ValidateString(If(ObjTicket.Descrizione, ""), MatchType.KeepHTML))
            End If
            If notifica.Contains("{PRIORITA}") Then
                tmpString = ""
                Select Case ObjTicket.Priorita
                    Case Priorita.Bassa
                        tmpString &= If(Language.ContainsKey("bassa"), Language("bassa"), "bassa")
                    Case Priorita.Media
                        tmpString &= If(Language.ContainsKey("media"), Language("media"), "media")
                    Case Priorita.Alta
                        tmpString &= If(Language.ContainsKey("alta"), Language("alta"), "alta")
                    Case Priorita.Bloccante
                        tmpString &= If(Language.ContainsKey("bloccante"), Language("bloccante"), "bloccante")
                End Select
                ' A priority outside the four known values replaces the token with an empty
                ' string.
                notifica = notifica.Replace("{PRIORITA}", tmpString)
            End If
            If notifica.Contains("{PRJTASK}") Then
                Dim TipoCommessaText As String = If(ObjTicket.TicketOrigine > 0, "task", "project")
                notifica = notifica.Replace("{PRJTASK}", If(Language.ContainsKey(TipoCommessaText), Language(TipoCommessaText), TipoCommessaText))
            End If
            If notifica.Contains("{APPROVAZIONE}") Then
                tmpString = ""
                ' A pending approval replaces the token with nothing. Any other state gives a bold
                ' element with an inline colour and the translated label.
                If ObjTicket.Approvato <> approvazioneProject.inAttesa Then
                    tmpString = "<b style='"
                    Select Case ObjTicket.Approvato
                        Case approvazioneProject.Approvato
                            tmpString &= "color: #090;"
                        Case approvazioneProject.NonApprovvato
                            tmpString &= "color: #c00;"
                    End Select
                    tmpString &= "'>"
                    Select Case ObjTicket.Approvato
                        Case approvazioneProject.Approvato
                            tmpString &= If(Language.ContainsKey("approvato"), Language("approvato"), "approvato")
                        Case approvazioneProject.NonApprovvato
                            tmpString &= If(Language.ContainsKey("nonapprovato"), Language("nonapprovato"), "nonapprovato")
                    End Select
                    tmpString &= "</b>"
                End If
                notifica = notifica.Replace("{APPROVAZIONE}", tmpString)
            End If
            If notifica.Contains("{UTENTEAZIONE}") Then
                tmpString = ""
                'se in ObjTicket.UtenteImmissione è presente una stringa vuota significa che è un ticket di sistema e quindi in automatico ha programmato questa notifica
                If Not String.IsNullOrWhiteSpace(ObjTicket.UtenteImmissione) Then tmpString = Utility.GetCodeValue(DBSysRead, "an_utenti", If(Login.Utente, "").Trim, "CODICE", "CONCAT(NOME, ' ', COGNOME)") & ""
                notifica = notifica.Replace("{UTENTEAZIONE}", tmpString)
            End If
            If notifica.Contains("{UTENTEIMMISSIONE}") Then
                tmpString = ""
                If Not String.IsNullOrWhiteSpace(ObjTicket.UtenteImmissione) Then tmpString = Utility.GetCodeValue(DBSysRead, "an_utenti", If(ObjTicket.UtenteImmissione, "").Trim, "CODICE", "CONCAT(NOME, ' ', COGNOME)") & ""
                notifica = notifica.Replace("{UTENTEIMMISSIONE}", tmpString)
            End If
            If notifica.Contains("{UTENTEASSEGNATO}") Then
                tmpString = ""
                If Not String.IsNullOrWhiteSpace(ObjTicket.UtenteAssegnato) Then tmpString = Utility.GetCodeValue(DBSysRead, "an_utenti", If(ObjTicket.UtenteAssegnato, "").Trim, "CODICE", "CONCAT(NOME, ' ', COGNOME)") & ""
                notifica = notifica.Replace("{UTENTEASSEGNATO}", tmpString)
            End If
            If notifica.Contains("{UTENTEAPPROVAZIONE}") Then
                tmpString = ""
                ' The approver is not read from the ticket. It comes from the UserApprovazione
                ' argument that GeneraNotificaTicket passes through.
                If Not String.IsNullOrWhiteSpace(UserApprovazione) Then tmpString = Utility.GetCodeValue(DBSysRead, "an_utenti", If(UserApprovazione, "").Trim, "CODICE", "CONCAT(NOME, ' ', COGNOME)") & ""
                notifica = notifica.Replace("{UTENTEAPPROVAZIONE}", tmpString)
            End If
            If notifica.Contains("{UTENTECHIUSURA}") Then
                tmpString = ""
                If Not String.IsNullOrWhiteSpace(ObjTicket.UtenteChiusura) Then tmpString = Utility.GetCodeValue(DBSysRead, "an_utenti", If(ObjTicket.UtenteChiusura, "").Trim, "CODICE", "CONCAT(NOME, ' ', COGNOME)") & ""
                notifica = notifica.Replace("{UTENTECHIUSURA}", tmpString)
            End If
            If notifica.Contains("{GRUPPOASSEGNATO}") Then
                tmpString = ""
                ' Groups are resolved from an_gruppi and show DESCRIZIONE, not a person's name.
                If Not String.IsNullOrWhiteSpace(ObjTicket.GruppoAssegnato) Then tmpString = Utility.GetCodeValue(DBSysRead, "an_gruppi", If(ObjTicket.GruppoAssegnato, "").Trim, "CODICE", "DESCRIZIONE") & ""

                notifica = notifica.Replace("{GRUPPOASSEGNATO}", tmpString)
            End If
            If notifica.Contains("{DATAINIZIOPREVISTA}") Then
                tmpString = ""
                If Utility.IsDate(ObjTicket.DataInizioPrevista) Then tmpString = Date.ParseExact(ObjTicket.DataInizioPrevista, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                notifica = notifica.Replace("{DATAINIZIOPREVISTA}", tmpString)
            End If
            If notifica.Contains("{DATAFINEPREVISTA}") Then
                tmpString = ""
                If Utility.IsDate(ObjTicket.DataFinePrevista) Then tmpString = Date.ParseExact(ObjTicket.DataFinePrevista, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                notifica = notifica.Replace("{DATAFINEPREVISTA}", tmpString)
            End If
            If notifica.Contains("{ENTITA}") Then
                tmpString = ""
                ' ENTITA gives the code followed by the company name, for example "C01 - " plus
                ' the RAGIONE found in an_enti. RAGIONEENTITA, below, gives the name alone.
                If Not String.IsNullOrWhiteSpace(ObjTicket.CodiceElemento) Then tmpString = If(ObjTicket.CodiceElemento, "").Trim & " - " & Utility.GetCodeValue(DBDataRead, "an_enti", If(ObjTicket.CodiceElemento, "").Trim, "CODICE", "RAGIONE") & ""
                notifica = notifica.Replace("{ENTITA}", tmpString)
            End If
            If notifica.Contains("{RAGIONEENTITA}") Then
                tmpString = ""
                If Not String.IsNullOrWhiteSpace(ObjTicket.CodiceElemento) Then tmpString = Utility.GetCodeValue(DBDataRead, "an_enti", If(ObjTicket.CodiceElemento, "").Trim, "CODICE", "RAGIONE") & ""
                notifica = notifica.Replace("{RAGIONEENTITA}", tmpString)
            End If
            If notifica.Contains("{NOTAATTIVITA}") Then
                notifica = notifica.Replace("{NOTAATTIVITA}", Utility.ValidateString(If(NotaAttivita, ""), MatchType.KeepHTML))
            End If
            If notifica.Contains("{GIORNI}") Then
                ' When DifferenzaGG was not supplied it is a zero TimeSpan, so the token becomes
                ' "0".
                notifica = notifica.Replace("{GIORNI}", DifferenzaGG.TotalDays.ToString)
            End If

            ' Owned connections are closed on the success path before returning. The Finally block
            ' checks State so that it does not close them a second time.
            If ConnAziendaClose Then DBDataRead.Close()
            If ConnSysClose Then DBSysRead.Close()
            Return notifica
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The empty result makes the caller drop the template and use its built-in wording
            ' instead.
            Return ""
        Finally
            If ConnAziendaClose AndAlso DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
            If ConnSysClose AndAlso DBSysRead.State <> ConnectionState.Closed Then DBSysRead.Close()
            ' Because the parameters are ByRef, resetting them to Nothing hands the caller back
            ' the Nothing it passed in. Each of the two calls from GeneraNotificaTicket therefore
            ' opens and closes its own connections.
            If ConnAziendaClose Then DBDataRead = Nothing
            If ConnSysClose Then DBSysRead = Nothing
        End Try
    End Function
#End Region
End Class
