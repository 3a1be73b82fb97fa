' Creates a ticket inside a transaction the caller supplies, then runs the follow-up steps in
' order: it logs the first activity, widens the parent's planned dates when a child falls outside
' them, assigns purchase tickets, advances the numbering counter, stores extra parameters, applies
' assignment and involvement settings, links invoices, and recomputes progress over the ticket
' tree. Failed steps raise exceptions, which the single Catch logs before returning -1 without
' committing or rolling back, so the transaction owner decides what happens to the rows already
' written. A second function wraps the transactional ModificaTicket overload: it opens its own
' connection and transaction, commits when the result is positive and rolls back on any failure.
Imports System.Data.Odbc
Imports System.IO
Imports System.Globalization
Imports System.Web

Partial Public Class FunzioniTicket
    'Contatore del ticket

    Public Function InserisciTicketCompleto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                            ByVal Numero As String,
                                            ByVal Priorita As Priorita,
                                            ByVal Argomento As String,
                                            ByVal Tipo As String,
                                            ByVal Oggetto As String,
                                            ByVal Descrizione As String,
                                            ByVal Impianto As String,
                                            ByVal CodiceElemento As String,
                                            ByVal CodiceProdotto As String,
                                            ByVal ChiaveLotto As Integer,
                                            ByVal Reparto As String,
                                            ByVal ChiaveContrManuten As Integer,
                                            ByVal ContrManutenEffettuato As Boolean,
                                            ByVal TicketOrigine As Integer,
                                            ByVal DataFinePrevista As Integer,
                                            ByVal DataInizioPrevista As Integer,
                                            ByVal KTicketOrigineCopia As Integer,
                                            ByVal VersioneCopia As Integer,
                                            ByVal ListaGGLavorativiConfAlert As String,
                                            ByVal Ricorsivo As Ricorsivo,
                                            ByVal KTicketOrigineRicorsivo As Integer,
                                            ByVal OreTeoriche As Decimal,
                                            ByVal OreEffettive As Decimal,
                                            ByVal Milestone As Boolean,
                                            ByVal ConteggioOreManuale As Boolean,
                                            ByVal TipoAvanzamento As TipoAvanzamento,
                                            ByVal InAllestimento As Boolean,
                                            Optional ByVal ListaSingoliParametri As List(Of FunzioniParametriAggiuntivi.SingoloParametro) = Nothing,
                                            Optional ByVal KNotificaFattEle As Integer = 0,
                                            Optional ByVal KFattForn As Integer = 0, Optional ListaParametri As Dictionary(Of String, String) = Nothing, Optional Language As Dictionary(Of String, String) = Nothing) As Integer
        ' Every failure in the steps below ends in the Catch and a -1 result; rows written before
        ' the failure stay in DBdataTran, so a caller that receives -1 has to roll back itself.
        Try
            Dim SQLString As String
            Dim SQLCommand As Odbc.OdbcCommand

            ' Ordine stays 0 for a ticket without a parent; for a child it becomes its position in
            ' the parent's completion order.
            Dim Ordine As Integer = 0
            Dim TicketPadre As New Ticket

            If TicketOrigine <> 0 Then
                TicketPadre = RecuperaTicket(DBdata, DBdataTran, TicketOrigine)
                If TicketPadre.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTicket_" & TicketOrigine)
                End If

                ' The next completion order is the largest among existing children plus one;
                ' COALESCE makes the first child get 1, and children holding 1, 2 and 3 give 4.
                ' Because the query runs in the same transaction, it also sees siblings inserted
                ' earlier in it.
                SQLString = "SELECT COALESCE(MAX(ORDINECOMPLETAMENTO),0)+1 FROM dt_ticket WHERE TICKETORIGINE = " & TicketPadre.Chiave
                SQLCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
                ' Appending "" turns a Nothing result into text so Trim cannot fail; a blank
                ' result leaves Ordine at 0.
                Dim Testo As String = SQLCommand.ExecuteScalar & ""
                If Testo.Trim <> "" Then
                    Ordine = Integer.Parse(Testo)
                End If
            End If

            ' The indexer keyed by topic and type supplies the states; a new ticket starts in its
            ' Nuovo state.
            Dim StatoPrjIniziale As StatoPrj = Me(Argomento, Tipo).Nuovo
            ' A ticket built while still being prepared, or under a parent whose base state is
            ' Bozza, starts in Definizione instead, so children of a draft do not start as new
            ' work.
            If InAllestimento OrElse (TicketPadre.Chiave > 0 AndAlso TicketPadre.StatoTicket.StatoBase = StatoBaseTicket.Bozza) Then
                StatoPrjIniziale = Me(Argomento, Tipo).Definizione
            End If

            ' The column list and the VALUES must stay aligned one to one. The ten "?" markers are
            ' positional for ODBC, so the AddWithValue calls below must keep the same order as the
            ' markers: Numero, Argomento, Tipo, Oggetto, Descrizione, CodiceElemento,
            ' CodiceProdotto, Impianto, Reparto, ListaGGLavorativiConfAlert.
            SQLString = "" &
            "INSERT INTO dt_ticket " &
            "(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,NUMERO,STATOTICKET,PRIORITA,ARGOMENTO,TIPO,OGGETTO,DESCRIZIONE," &
            "DATAIMMISSIONE,UTENTEIMMISSIONE,DATAASSEGNAZIONE,UTENTEASSEGNATO, " &
            "DATACHIUSURA, UTENTECHIUSURA, UTENTICOINVOLTI, GRUPPOASSEGNATO, ESITO, CODICEELEMENTO, CODICEPRODOTTO, CHIAVELOTTO, IMPIANTO, AZIONEPREVENTIVA,USERAZPREV," &
            "DATAAZPREVPREV,DATAAZPREVATT," &
            "DATAAZPREVVER,AZIONECORRETTIVA,USERAZCOR," &
            "DATAAZCORPREV,DATAAZCORATT,DATAAZCORVER,REPARTO,CHIAVECONTRMANUTEN,CONTRMANUTENEFFETTUATO," &
            "SENDMAILNOTIFICA,TICKETORIGINE,APPROVATO,DATAINIZIOGEST,DATAFINEPREVISTA,DATAINIZIOPREVISTA," &
            " ORDINECOMPLETAMENTO,CODCOLOREPERS,CODICONAARGOMENTOPERS,CODICONATIPOLOGIAPERS,KTICKETORIGINECOPIA,VERSIONECOPIA,LISTAGGLAVORATIVICONFALERT," &
            "DITTAORIGINE,RICORSIVO,KTICKETORIGINERICORSIVO,AVANZAMENTO,STATOOPER,ORETEORICHE,OREEFFETTIVE,ORETEORICHEDERIVATE,OREEFFETTIVEEDERIVATE,MILESTONE,TIPOAVANZAMENTO,CONTEGGIOOREMANUALE,GIAINIZIATO,GIACHIUSO,MSPATH)" &
            " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            ' DITTA gets the company only when UsaDittaNuovo is set, while DITTAORIGINE further on
            ' always gets Login.Azienda. The key lookup after the insert filters on that
            ' DITTAORIGINE value.
            If UsaDittaNuovo Then
                SQLString &= "'" & Login.Azienda & "',"
            Else
                SQLString &= "'',"
            End If
            ' STATO is written empty, and the marker that follows is NUMERO.
            SQLString &= "'',"
            SQLString &= "?,"
            ' STATOTICKET holds the code of the initial state chosen above, which is Nuovo or
            ' Definizione.
            SQLString &= "'" & StatoPrjIniziale.Codice & "',"
            SQLString &= "'" & Priorita & "',"
            SQLString &= "?,"
            SQLString &= "?,"
            SQLString &= "?,"
            SQLString &= "?,"
            ' DATAIMMISSIONE is written as invariant-culture text at minute precision, so the
            ' server's culture does not change its format.
            SQLString &= "'" & Date.Now.ToString("yyyy-MM-dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "',"
            SQLString &= "'" & Login.Utente & "',"
            SQLString &= "NULL,"
            SQLString &= "'',"
            SQLString &= "NULL,"
            SQLString &= "'',"
            ' The creating user becomes the first entry of UTENTICOINVOLTI. Assignment date and
            ' closing date start as NULL.
            SQLString &= "'" & Login.Utente & "',"
            SQLString &= "'',"
            SQLString &= "0,"
            SQLString &= "?,"
            SQLString &= "?,"
            ' CHIAVELOTTO is concatenated as a number; the marker after it is IMPIANTO.
            SQLString &= ChiaveLotto & ","
            SQLString &= "?,"
            ' The preventive and corrective action fields (text, users and three dates each) all
            ' start empty or 0. REPARTO follows as a marker.
            SQLString &= "'',"
            SQLString &= "'',"
            SQLString &= "0,"
            SQLString &= "0,"
            SQLString &= "0,"
            SQLString &= "'',"
            SQLString &= "'',"
            SQLString &= "0,"
            SQLString &= "0,"
            SQLString &= "0,"
            SQLString &= "?,"
            SQLString &= ChiaveContrManuten & ","
            SQLString &= Utility.Convert_BooleanToInt(ContrManutenEffettuato) & ","
            ' The values from here are SENDMAILNOTIFICA = 1, then TICKETORIGINE, then APPROVATO =
            ' -1, then DATAINIZIOGEST = 0.
            SQLString &= 1 & ","
            SQLString &= TicketOrigine & ","
            SQLString &= -1 & ","
            SQLString &= "0,"
            SQLString &= DataFinePrevista & ","
            SQLString &= DataInizioPrevista & ","
            ' Ordine is the completion order computed above. The three zeros after it are the
            ' custom colour and icon codes.
            SQLString &= Ordine & ","
            SQLString &= "0,0,0,"
            SQLString &= KTicketOrigineCopia & ","
            SQLString &= VersioneCopia & ","
            SQLString &= "?,"
            ' DITTAORIGINE always receives the logged company, whatever UsaDittaNuovo says.
            SQLString &= "'" & Login.Azienda & "',"
            SQLString &= CInt(Ricorsivo) & ","
            SQLString &= KTicketOrigineRicorsivo & ","
            SQLString &= "0,"
            SQLString &= "0,"
            ' Hours are rounded to six decimals, away from zero, and any comma is swapped for a
            ' dot so that comma-decimal cultures still yield a SQL number literal. For example,
            ' 2.5 printed as "2,5" becomes "2.5", and 1.23456789 becomes 1.234568.
            SQLString &= Math.Round(OreTeoriche, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            SQLString &= Math.Round(OreEffettive, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            SQLString &= "0,"
            SQLString &= "0,"
            SQLString &= Utility.Convert_BooleanToInt(Milestone) & ","
            SQLString &= CInt(TipoAvanzamento) & ","
            SQLString &= Utility.Convert_BooleanToInt(ConteggioOreManuale)
            ' GIAINIZIATO and GIACHIUSO start at 0 and MSPATH starts empty; this closes the VALUES
            ' list.
            SQLString &= ",0,0,'')"

            SQLCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' If(x, "") binds an empty string in place of Nothing for each text value.
            SQLCommand.Parameters.AddWithValue("@Numero", If(Numero, ""))
            SQLCommand.Parameters.AddWithValue("@Argomento", If(Argomento, ""))
            SQLCommand.Parameters.AddWithValue("@Tipo", If(Tipo, ""))
            SQLCommand.Parameters.AddWithValue("@Oggetto", If(Oggetto, ""))
            ' The description is percent-decoded before it is stored, so "a%20b" is saved as "a
            ' b". Unlike the other text values it is not defaulted, so a Nothing description
            ' raises an exception and the function returns -1.
            SQLCommand.Parameters.AddWithValue("@Descrizione", Uri.UnescapeDataString(Descrizione))
            SQLCommand.Parameters.AddWithValue("@CodiceElemento", If(CodiceElemento, ""))
            SQLCommand.Parameters.AddWithValue("@CodiceProdotto", If(CodiceProdotto, ""))
            SQLCommand.Parameters.AddWithValue("@Impianto", If(Impianto, ""))
            SQLCommand.Parameters.AddWithValue("@Reparto", If(Reparto, ""))
            SQLCommand.Parameters.AddWithValue("@ListaGGLavorativiConfAlert", If(ListaGGLavorativiConfAlert, ""))
            ' Exactly one inserted row is accepted; any other count aborts the creation.
            If SQLCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception
            End If

            ' The new key is read back as the largest CHIAVE matching number, topic, type, company
            ' of origin and inserting user. That is the row just written when keys grow with each
            ' insert, and the shared transaction makes it visible before commit.
            SQLCommand = New OdbcCommand("SELECT MAX(CHIAVE) FROM dt_ticket WHERE NUMERO=? AND ARGOMENTO=? AND TIPO=? AND DITTAORIGINE=? AND UTENTEIMMISSIONE=?", DBdata, DBdataTran)
            SQLCommand.Parameters.AddWithValue("@Numero", If(Numero, ""))
            SQLCommand.Parameters.AddWithValue("@Argomento", If(Argomento, ""))
            SQLCommand.Parameters.AddWithValue("@Tipo", If(Tipo, ""))
            SQLCommand.Parameters.AddWithValue("@DittaOrigine", Login.Azienda & "")
            SQLCommand.Parameters.AddWithValue("@UtenteImmissione", Login.Utente & "")
            Dim KTicket As Integer = SQLCommand.ExecuteScalar
            ' The ticket is reloaded from the database, so the later steps work on stored values
            ' (dates, involved users, state) rather than on the arguments.
            Dim TicketInserito As Ticket = RecuperaTicket(DBdata, DBdataTran, KTicket)
            If TicketInserito.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTicket_" & KTicket)
            End If

            ' The creation is logged as a Cambiamento activity, with the initial state as both old
            ' and new state and the priority unchanged.
            If InserisciAttivitaTicket(DBdata, DBdataTran, KTicket, Login.Utente, DateTime.Now, "", TipoAttivita.Cambiamento, "", "", "", StatoPrjIniziale, StatoPrjIniziale, 0, Esito.nessuno, Nothing, TipoRiferimentoAttivita.Nessuno, 0, 0, 0, Priorita, Priorita, approvazioneProject.inAttesa, Nothing) <= 0 Then
                Throw New Exception("er_InserisciAttivitaTicket_Insreimento_" & KTicket)
            End If

            ' Settings and the language dictionary are loaded only when the caller did not pass
            ' them, so a caller creating many tickets can load them once.
            If ListaParametri Is Nothing Then ListaParametri = Utility.GetParameters("GestioneTicket", "", True)
            If Language Is Nothing Then
                Dim lingua As String = Login.Lingua
                ' TryGetValue overwrites lingua even on a miss, which is why a missing or blank
                ' CODLINGUAATTIVITALINK falls back to the user's language again.
                If Not ListaParametri.TryGetValue("CODLINGUAATTIVITALINK", lingua) OrElse String.IsNullOrWhiteSpace(lingua) Then lingua = Login.Lingua
                Language = Utility.GetDictionary(lingua, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")
            End If

            ' Only child tickets take this branch. The parent is read again inside the
            ' transaction, so its dates and flags are current.
            If TicketInserito.TicketOrigine > 0 Then
                Dim TicketOrigineDelFiglio As Ticket = RecuperaTicket(DBdata, DBdataTran, TicketInserito.TicketOrigine)
                If TicketOrigineDelFiglio.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTicket_" & TicketInserito.TicketOrigine)
                End If

                ' This call has to succeed before the parent's dates are compared; a False result
                ' aborts the creation.
                If EliminaAlberoTicketDaSchedulazione(DBdata, DBdataTran, KTicket) = False Then
                    Throw New Exception("er_EliminaAlberoTicketDaSchedulazione_" & KTicket)
                End If

                Dim FCalendario As New FunzioniCalendario(Login)
                Dim NewDataInizioPrevista As Date = Nothing
                Dim newDataFinePrevista As Date = Nothing
                Dim minDataInizioPrevista As Integer = 0
                Dim maxDataFinePrevista As Integer = 0

                ' When the check reports that the child's planned dates go beyond the parent's,
                ' the min and max values it leaves behind become the parent's new planned start
                ' and end.
                If ControllaSforoDatePadreFiglio(TicketOrigineDelFiglio.DataInizioPrevista, TicketOrigineDelFiglio.DataFinePrevista, DataInizioPrevista, DataFinePrevista, minDataInizioPrevista, maxDataFinePrevista) = True Then
                    ' A parent marked as milestone cannot have its dates moved, so a child that
                    ' overruns it makes the whole creation fail.
                    If TicketOrigineDelFiglio.Milestone = True Then
                        Throw New Exception("er_padre_milestone")
                    End If

                    ' Dates are integers of eight digits (year, month, day) parsed with the
                    ' yyyyMMdd pattern. If a value is not a valid date, its variable stays at
                    ' Date.MinValue, which the update below formats as "00010101" and so writes as
                    ' 10101.
                    If Utility.IsDate(minDataInizioPrevista) Then
                        NewDataInizioPrevista = DateTime.ParseExact(minDataInizioPrevista, "yyyyMMdd", New DateTimeFormatInfo)
                    End If

                    If Utility.IsDate(maxDataFinePrevista) Then
                        newDataFinePrevista = DateTime.ParseExact(maxDataFinePrevista, "yyyyMMdd", New DateTimeFormatInfo)
                    End If

                    Dim OreTeoricheAppoggio As Decimal = TicketOrigineDelFiglio.OreTeoriche
                    ' The parent is rewritten with all its current values except the two new
                    ' planned dates and the Ricorsivo value of the new child. The child's key goes
                    ' in the last argument; a non-positive result aborts.
                    If ModificaTicket(DBdata, DBdataTran, TicketOrigineDelFiglio.Chiave, TicketOrigineDelFiglio.Priorita, TicketOrigineDelFiglio.Argomento, TicketOrigineDelFiglio.Tipo, TicketOrigineDelFiglio.Oggetto, TicketOrigineDelFiglio.Descrizione, TicketOrigineDelFiglio.GruppoAssegnato, TicketOrigineDelFiglio.Impianto, TicketOrigineDelFiglio.CodiceElemento, TicketOrigineDelFiglio.CodiceProdotto, TicketOrigineDelFiglio.ChiaveLotto, TicketOrigineDelFiglio.Reparto, TicketOrigineDelFiglio.DataAzCorPrev, TicketOrigineDelFiglio.DataAzPrevAtt, TicketOrigineDelFiglio.ChiaveContrManuten, TicketOrigineDelFiglio.ContrManutenEffettuato, TicketOrigineDelFiglio.TicketOrigine, TicketOrigineDelFiglio.Approvato, Integer.Parse(newDataFinePrevista.ToString("yyyyMMdd")), Integer.Parse(NewDataInizioPrevista.ToString("yyyyMMdd")), TicketOrigineDelFiglio.ListaGGLavorativiConfAlert, Ricorsivo, OreTeoricheAppoggio, TicketOrigineDelFiglio.OreEffettive, TicketOrigineDelFiglio.OreTeoricheDerivate, TicketOrigineDelFiglio.OreEffettiveDerivate, TicketOrigineDelFiglio.Milestone, TicketOrigineDelFiglio.ConteggioOreManuale, TicketOrigineDelFiglio.TipoAvanzamento, TicketInserito.Chiave) <= 0 Then
                        Throw New Exception("er_ModificaTicket_" & TicketOrigineDelFiglio.Chiave)
                    End If
                End If
            End If

            ' The ticket type must exist: an empty Codice means it was not found and aborts the
            ' creation.
            Dim TipologiaTicketCreato As Tipologia = RecuperaTipologia(DBdata, DBdataTran, Tipo)
            If TipologiaTicketCreato.Codice <> "" Then
                ' For purchase-category types, the topic must also exist. The ticket is then
                ' assigned to the creating user, keeping its stored involved users and state.
                If TipologiaTicketCreato.Categoria = Categoria.Acquisto Then
                    If RecuperaArgomento(DBdata, DBdataTran, Argomento).Codice = "" Then
                        Throw New Exception("er_RecuperaArgomento_" & Argomento)
                    End If

                    Dim maxDataInizio As Date = Nothing
                    If TicketInserito.DataInizioPrevista > 0 And Utility.IsDate(TicketInserito.DataInizioPrevista) Then maxDataInizio = DateTime.ParseExact(TicketInserito.DataInizioPrevista, "yyyyMMdd", New DateTimeFormatInfo)

                    Dim maxDataFine As Date = Nothing
                    If TicketInserito.DataFinePrevista > 0 And Utility.IsDate(TicketInserito.DataFinePrevista) Then maxDataFine = DateTime.ParseExact(TicketInserito.DataFinePrevista, "yyyyMMdd", New DateTimeFormatInfo)

                    If AssegnaTicket(DBdata, DBdataTran, TicketInserito.Chiave, Login.Utente, "", TicketInserito.UtentiCoinvolti, TicketInserito.StatoTicket) = False Then
                        Throw New Exception("er_AssegnaTicket_" & TicketInserito.Chiave)
                    End If
                End If
            Else
                Throw New Exception("er_RecuperaTipologia_" & Tipo)
            End If

            'Calcolo del numero progressivo
            Dim FunzPegasoWeb As New FunzioniPegasoWeb(Login)
            ' The counter configuration for this type is used when present; otherwise the one with
            ' an empty type is used as a general fallback. The counter is then set from Numero for
            ' the current year.
            Dim ListaConfCodNum As ArrayList = FunzPegasoWeb.recuperaConfCodici(DBdata, DBdataTran, CodContatoreTicket, TipologiaTicketCreato.Codice, Nothing)
            If ListaConfCodNum.Count <= 0 Then
                ListaConfCodNum = FunzPegasoWeb.recuperaConfCodici(DBdata, DBdataTran, CodContatoreTicket, "", Nothing)
            End If
            If Not FunzPegasoWeb.SettaContatoreNumeroDoc(DBdata, DBdataTran, Numero, Date.Now.Year, ListaConfCodNum) Then
                Throw New Exception("er_SettaContatoreNumeroDoc")
            End If

            ' Extra parameters go into a table whose name is "dt_ticket_pa_" followed by the type
            ' code. They are written only when the list is non-empty, ModUtilizzoEventualiPA is 0
            ' and the table exists; in every other case they are skipped without error.
            Dim TabellaParAgg As String = "dt_ticket_pa_" & TipologiaTicketCreato.Codice
            If ListaSingoliParametri IsNot Nothing AndAlso ListaSingoliParametri.Count > 0 AndAlso CInt(TipologiaTicketCreato.ModUtilizzoEventualiPA) = 0 Then
                If Utility.DoesTableExists(DBdata, DBdataTran, TabellaParAgg, True) Then
                    Dim AppoggioFunz As New FunzioniParametriAggiuntivi(Login)
                    If AppoggioFunz.InserisciParametriAgg(DBdata, DBdataTran, TabellaParAgg, FunzioniParametriAggiuntivi.keyType.chiave, KTicket, New ArrayList(ListaSingoliParametri), UsaDittaNuovo) = False Then
                        Throw New Exception("Er_InserimentoParametro_" & KTicket)
                    End If
                End If
            End If

            Dim listaUtentiInseriti As String = ""
            ' When an active assignment setting exists for the topic and type, its involved users
            ' are merged with the parent's. For example, setting "u1,u2" and parent "u2,u3" give
            ' "u1,u2,u3". The duplicate check uses String.Contains on the list, so a name already
            ' contained within a listed name is skipped too.
            Dim ImpostazioneTicket As ImpostazioneTicket = RecuperaImpostazioneAssegnatarioTicketDaFunzione(DBdata, DBdataTran, FunzioneImpostazione.GestioneTicket, Argomento, Tipo, "", "", "")
            If ImpostazioneTicket.Chiave > 0 AndAlso ImpostazioneTicket.Attivo Then
                If ImpostazioneTicket.UtentiCoinvolti <> "" Then
                    listaUtentiInseriti = ImpostazioneTicket.UtentiCoinvolti & ","
                End If
                If TicketPadre.Chiave > 0 AndAlso (If(TicketPadre.UtentiCoinvolti, "").Trim <> "" AndAlso If(TicketPadre.UtentiCoinvolti, "").Trim.Split(",").Count > 0) Then
                    For Each UtenteCoin As String In TicketPadre.UtentiCoinvolti.Split(",")
                        If (If(UtenteCoin, "").Trim <> "") AndAlso listaUtentiInseriti.Contains(UtenteCoin) = False Then listaUtentiInseriti &= UtenteCoin & ","
                    Next
                End If
                ' Removing the trailing comma leaves an empty string when nobody was collected;
                ' its Split then yields a single empty entry.
                listaUtentiInseriti = listaUtentiInseriti.TrimEnd(","c)

                ' A draft ticket stays in its draft state; any other ticket moves to the Assegnato
                ' state of its topic and type.
                If Not StatoPrjIniziale.StatoBase = StatoBaseTicket.Bozza Then
                    StatoPrjIniziale = Me(Argomento, Tipo).Assegnato
                End If

                ' Assignee, group, involved users and the new state are applied together in one
                ' call.
                If Not AssegnaECoinvolgiSuTicket(DBdata, DBdataTran, KTicket, ImpostazioneTicket.UtenteAssegnato, ImpostazioneTicket.GruppoAssegnato, listaUtentiInseriti.Split(","), StatoPrjIniziale, True, New String() {}, "", ListaParametri, Nothing) Then
                    Throw New Exception("er_AssegnaTicket_" & KTicket)
                End If
                ' The assigned user is also recorded in the ticket's actions, together with
                ' today's date as yyyyMMdd text.
                If Not ModificaAzioniTicket(DBdata, DBdataTran, KTicket, "", "", 0, 0, 0, "", ImpostazioneTicket.UtenteAssegnato, DateTime.Now.ToString("yyyyMMdd"), 0, 0) Then
                    Throw New Exception("er_ModificaAzioniTicket_" & KTicket)
                End If
            Else
                ' Without an active assignment setting, the general setting with
                ' Priorita.NonVariare is used only for its involved users; no assignee is set in
                ' this branch.
                ImpostazioneTicket = RecuperaImpostazioneTicketDaFunzione(DBdata, DBdataTran, FunzioneImpostazione.GestioneTicket, Argomento, Tipo, "", "", "", Priorita.NonVariare)
                If ImpostazioneTicket.Chiave > 0 AndAlso ImpostazioneTicket.Attivo Then
                    If ImpostazioneTicket.UtentiCoinvolti <> "" Then
                        listaUtentiInseriti = ImpostazioneTicket.UtentiCoinvolti & ","
                    End If
                End If
                If TicketPadre.Chiave > 0 AndAlso (If(TicketPadre.UtentiCoinvolti, "").Trim <> "" AndAlso If(TicketPadre.UtentiCoinvolti, "").Trim.Split(",").Count > 0) Then
                    For Each UtenteCoin As String In TicketPadre.UtentiCoinvolti.Split(",")
                        If (If(UtenteCoin, "").Trim <> "") AndAlso listaUtentiInseriti.Contains(UtenteCoin) = False Then listaUtentiInseriti &= UtenteCoin & ","
                    Next
                End If
                listaUtentiInseriti = listaUtentiInseriti.TrimEnd(","c)

                ' The involvement change is made only when at least one user was collected.
                If (listaUtentiInseriti).Trim <> "" Then
                    If Not CambiaCoinvoltiSuTicket(DBdata, DBdataTran, KTicket, listaUtentiInseriti.Split(","), New String() {}, True, New String() {}, ListaParametri, Language) Then
                        Throw New Exception("er_CambiaCoinvoltiSuTicket_" & KTicket)
                    End If
                End If
            End If

            ' The company parameter must exist, be non-blank and parse as True. Boolean.Parse
            ' accepts only "True" or "False", so any other text, such as "1", throws and the
            ' creation returns -1.
            If Login.ParametriAziendali.ContainsKey("APPROVACOSTIFTTCONPROJECT") AndAlso (Login.ParametriAziendali("APPROVACOSTIFTTCONPROJECT") & "").Trim <> "" AndAlso Boolean.Parse((Login.ParametriAziendali("APPROVACOSTIFTTCONPROJECT") & "").Trim) Then
                ' Invoice links apply only when the configured type code equals this ticket's
                ' type.
                If Login.ParametriAziendali.ContainsKey("APPROVACOSTIFTTCONPROJECT_TIPOLOGIA") AndAlso (Login.ParametriAziendali("APPROVACOSTIFTTCONPROJECT_TIPOLOGIA") & "").Trim <> "" And (Login.ParametriAziendali("APPROVACOSTIFTTCONPROJECT_TIPOLOGIA") & "").Trim = TipologiaTicketCreato.Codice Then
                    Dim FunzioniFattura As New FunzioniFattureFornitore(Login)

                    ' An electronic invoice notification is linked both ways: an import reference
                    ' row is added on the ticket, and the ticket key is stored on the
                    ' notification.
                    If KNotificaFattEle > 0 Then
                        If InserisciRifImportazioneXMLFattEle(DBdata, DBdataTran, KTicket, KNotificaFattEle) <= 0 Then
                            Throw New Exception("er_InserisciRifImportazioneXMLFattEle_KTICKET_" & KTicket & "_KNOTIFICA_" & KNotificaFattEle)
                        End If
                        If FunzioniFattura.AggiornaKTicketCostApprFatturaElettronica(DBdata, DBdataTran, KNotificaFattEle, KTicket) = False Then
                            Throw New Exception("er_AggiornaKTicketCostApprFatturaElettronica_" & KNotificaFattEle)
                        End If
                    End If
                    ' A supplier invoice key, when given, gets the ticket key stored for cost
                    ' approval.
                    If KFattForn > 0 Then
                        If FunzioniFattura.AggiornaKTicketCostApprFattura(DBdata, DBdataTran, KFattForn, KTicket) = False Then
                            Throw New Exception("er_AggiornaKTicketCostApprFatturaElettronica_" & KFattForn)
                        End If
                    End If
                End If

            End If

            ' Progress over the tree is recomputed last, after dates, assignments and links have
            ' all been written.
            If Not RicalcolaAvanzamentiAlberoTicket(DBdata, DBdataTran, TicketInserito) Then
                Throw New Exception("er_RicalcolaAvanzamentiAlberoTicket_" & KTicket)
            End If

            ' A positive key means every step succeeded; the caller still has to commit
            ' DBdataTran.
            Return KTicket
        Catch ex As Exception
            ' The error is logged with the current user, and -1 is returned in place of the
            ' exception.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point for updating a ticket: it owns the connection and transaction around
    ''' the transactional overload and returns that overload's result, or -1.
    ''' </summary>
    Public Function ModificaTicket(ByVal Chiave As String,
                                    ByVal Priorita As Priorita,
                                    ByVal Argomento As String,
                                    ByVal Tipo As String,
                                    ByVal Oggetto As String,
                                    ByVal Descrizione As String,
                                    ByVal GruppoAssegnato As String,
                                    ByVal Impianto As String,
                                    ByVal CodiceElemento As String,
                                    ByVal CodiceProdotto As String,
                                    ByVal ChiaveLotto As Integer,
                                    ByVal Reparto As String,
                                    ByVal DataAzCorprev As Integer,
                                    ByVal DataAzPrevAtt As Integer,
                                    ByVal ChiaveContrManuten As Integer,
                                    ByVal ContrManutenEffettuato As Boolean,
                                    ByVal TicketOrigine As String,
                                    ByVal Approvato As approvazioneProject,
                                    ByVal DataFinePrevista As Integer,
                                    ByVal DataInizioPrevista As Integer,
                                    ByVal ListaGGLavorativiConfAlert As String,
                                    ByVal Ricorsivo As Ricorsivo,
                                    ByVal OreTeoriche As Decimal,
                                    ByVal OreEffettive As Decimal,
                                    ByVal OreTeoricheDerivate As Decimal,
                                    ByVal OreEffettiveDerivate As Decimal,
                                    ByVal Milestone As Boolean,
                                    ByVal ConteggioOreManuale As Boolean,
                                    ByVal TipoAvanzamento As TipoAvanzamento,
                                    Optional ByVal KFiglioModificato As Integer = 0) As Integer

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            ' The connection string comes from the logged company, so the update runs against that
            ' company's database.
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' All arguments pass through unchanged to the overload that takes the connection and
            ' transaction.
            Dim Appoggio As Integer = ModificaTicket(DBdata, DBdataTran, Chiave, Priorita, Argomento, Tipo, Oggetto, Descrizione, GruppoAssegnato, Impianto, CodiceElemento, CodiceProdotto, ChiaveLotto, Reparto, DataAzCorprev, DataAzPrevAtt, ChiaveContrManuten, ContrManutenEffettuato, TicketOrigine, Approvato, DataFinePrevista, DataInizioPrevista, ListaGGLavorativiConfAlert, Ricorsivo, OreTeoriche, OreEffettive, OreTeoricheDerivate, OreEffettiveDerivate, Milestone, ConteggioOreManuale, TipoAvanzamento, KFiglioModificato)
            ' A non-positive result is turned into an exception, so the Catch rolls the
            ' transaction back.
            If Appoggio <= 0 Then
                Throw New Exception("er_ModificaTicket_" & Chiave)
            End If
            ' Commit happens before Close; the Finally then finds the connection already closed.
            DBdataTran.Commit()
            DBdata.Close()
            Return Appoggio
        Catch ex As Exception
            ' Rollback runs only if BeginTransaction was reached. A failure while opening the
            ' connection leaves DBdataTran as Nothing.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' The connection is closed here on every path that left it open, including after a
            ' rollback.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

End Class
