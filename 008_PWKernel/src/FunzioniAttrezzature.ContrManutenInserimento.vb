' Records maintenance and control operations on equipment in the dt_attr_coman table: opening one,
' editing it, linking it to an outsourced work order and setting its outcome. The overloads that
' take DBdata and DBdataTran do the work inside a transaction owned by the caller. The shorter
' overloads open their own connection and transaction, call the transactional overload, and commit
' only when it returns True. Opening a control also updates the equipment state and the plan's
' last executed cycle, and moves tickets from pending controls to the new record. When the control
' comes from a ticket, it adds an activity to that ticket and, above a configured cost, opens an
' approval ticket.
Imports System.IO
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Net.Mail
Imports System.Web.UI.WebControls
Imports System.Globalization
Imports System.Web
Imports TelnoVan.Dizionario
Partial Public Class FunzioniAttrezzature

#Region "Controllo Manutenzione Attrezzatura"

    ''' <summary>
    ''' Returns the new CHIAVE, or -1 after logging any error. It never commits or rolls back, so a
    ''' caller that gets -1 must roll back DBdataTran itself to discard rows already written here.
    ''' </summary>
    Public Function InserisciContrManutenAttrezzatura(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiavePianoControllo As Integer,
                                              ByVal CodiceProdotto As String, ByVal TipoContrManuten As TipoContrManutenAttrezzatura,
                                              ByVal Descrizione As String, ByVal DataInizio As Integer, ByVal DipendenteInizio As String,
                                              ByVal Fornitore As String, ByVal DataConsegnaRichiesta As Integer, NewStatoAttrezzatura As StatoAttrezzatura,
                                              NewUtilizzoBloccato As Boolean, ByVal ChiaveTicketOrigine As Integer, ByVal Costo As Decimal) As Integer
        Try
            Dim UsaDitta As Boolean = True
            ' UsaDitta stays True unless the GestioneTicket parameter USADITTA is set.
            ' Boolean.Parse accepts only true/false text, so any other value throws and the method
            ' returns -1.
            Dim ParamTicket As Dictionary(Of String, String) = Utility.GetParameters("GestioneTicket", "", True)
            If ParamTicket.ContainsKey("USADITTA") AndAlso ParamTicket("USADITTA") <> "" Then UsaDitta = Boolean.Parse(ParamTicket("USADITTA"))
            Dim FunzTicket As New FunzioniTicket(Login, UsaDitta)

            'RECUPERO IL RECORD DELL'ATTREZZATURA
            Dim Attrezzatura As Attrezzatura = RecuperaAttrezzatura(DBdata, DBdataTran, CodiceProdotto)
            ' A blank product code on the returned record means the equipment was not found, so
            ' the insert stops before touching the table.
            If (Attrezzatura.CodiceProdotto Is Nothing OrElse Attrezzatura.CodiceProdotto.Trim = String.Empty) Then Throw New Exception("er_RecuperaAttrezzatura")
            Dim FunzioniProdotti As New FunzioniProdotti(Login)
            Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBdata, DBdataTran, Attrezzatura.CodiceProdotto, False, False)
            ' A product record is needed only for its TipoProdotto, which decides below whether a
            ' stamping counter is stored.
            If (Prodotto.Codice Is Nothing OrElse Prodotto.Codice.Trim = String.Empty) Then Throw New Exception("er_PrelevaProdotto")

            Dim NewChiave As Integer = 1
            ' The next key is MAX(CHIAVE)+1, read with FOR UPDATE inside the transaction so that
            ' concurrent inserts are held off until commit. On an empty table MAX returns NULL,
            ' the & "" turns it into "", and the key stays 1. If the current maximum is 41, the
            ' new key is 42.
            Dim Tmp As String = "SELECT MAX(CHIAVE) FROM dt_attr_coman FOR UPDATE"
            Dim myCommand As New Odbc.OdbcCommand(Tmp, DBdata, DBdataTran)
            Dim MyRd As String = myCommand.ExecuteScalar & ""
            If MyRd <> "" Then NewChiave = Integer.Parse(MyRd) + 1
            ' ContStampate goes into VARIABILEUTILIZZO. It stays 0 unless the product type is
            ' "ST".
            Dim ContStampate As Integer = 0
            If Prodotto.TipoProdotto = "ST" Then
                Dim FunzOP As New FunzioniOrdiniProduzione(Login)
                Dim Contatore As Decimal = FunzOP.CalcolaTotStampateEffettuate(DBdata, DBdataTran, Prodotto.Codice)
                ' Convert.ToInt32 on a Decimal rounds to the nearest integer, with halves going to
                ' the even value, so 12.5 becomes 12 and 13.5 becomes 14.
                ContStampate = Convert.ToInt32(Contatore)
            End If

            ' Lock fields, STATO, DATAFINE, DIPENDENTEFINE, ESITO, AVANZAMENTOLAVEST and both
            ' outsourced-order keys are written as literal empty or zero values. Only the 14 "?"
            ' placeholders are bound.
            Tmp = "INSERT INTO dt_attr_coman (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            Tmp &= "CHIAVE,CHIAVEPIANOCONTRMANUTEN,CODICEPRODOTTO,TIPOCONTRMANUTEN,DESCRIZIONE,DATAINIZIO,DIPENDENTEINIZIO,VARIABILEUTILIZZO,"
            Tmp &= "DATAFINE,DIPENDENTEFINE,ESITO,FORNITORE,DATACONSEGNARICHIESTA,AVANZAMENTOLAVEST,CHIAVEORDINELAVEST,CHIAVERIGAORDINELAVEST,CHIAVETICKET,COSTO)"
            Tmp &= " VALUES(0,'','',?,'',?,'',"
            Tmp &= "?,"
            Tmp &= "?,"
            Tmp &= "?,"
            Tmp &= "?,"
            Tmp &= "?,"
            Tmp &= "?,"
            Tmp &= "?,"
            Tmp &= "?,"
            Tmp &= "0,"
            Tmp &= "'',"
            Tmp &= "'',"
            Tmp &= "?,"
            Tmp &= "?,"
            Tmp &= "0,0,0,"
            Tmp &= "?,"
            Tmp &= "?"
            Tmp &= ")"
            ' ODBC binds "?" parameters by position, not by name. The AddWithValue calls below
            ' must follow the exact order of the placeholders in Tmp: user, company, key, plan,
            ' product, type, description, start date, start employee, usage counter, supplier,
            ' requested delivery, origin ticket, cost.
            myCommand = New Odbc.OdbcCommand(Tmp, DBdata, DBdataTran)
            myCommand.Parameters.AddWithValue("?", Login.Utente & "")
            myCommand.Parameters.AddWithValue("?", Login.Azienda & "")
            myCommand.Parameters.AddWithValue("?", NewChiave)
            myCommand.Parameters.AddWithValue("?", ChiavePianoControllo)
            myCommand.Parameters.AddWithValue("?", CodiceProdotto & "")
            myCommand.Parameters.AddWithValue("?", CInt(TipoContrManuten))
            myCommand.Parameters.AddWithValue("?", Descrizione & "")
            myCommand.Parameters.AddWithValue("?", DataInizio)
            myCommand.Parameters.AddWithValue("?", DipendenteInizio & "")
            myCommand.Parameters.AddWithValue("?", ContStampate)
            myCommand.Parameters.AddWithValue("?", Fornitore & "")
            myCommand.Parameters.AddWithValue("?", DataConsegnaRichiesta)
            myCommand.Parameters.AddWithValue("?", ChiaveTicketOrigine)
            myCommand.Parameters.AddWithValue("?", Costo)
            ' Exactly one row must be inserted; any other count aborts the whole operation.
            If myCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciControlloAttrezzatura")

            'AGGIORNO LO STATO DELL'ATTREZZATURA
            If Not AggiornaStatoAttrezzatura(DBdata, DBdataTran, Attrezzatura.CodiceProdotto, NewStatoAttrezzatura, NewUtilizzoBloccato) Then Throw New Exception("er_AggiornaStatoAttrezzatura")

            'AGGIORNO L'ULTIMO CICLO DI CONTROLLO ESEGUITO E CARICO DA CAMPO MODIFIABILE IN PIANO
            If ChiavePianoControllo > 0 Then
                'RECUPERO IL PIANO
                Dim PianoControllo As PianoContrManutenAttrezzatura = RecuperaPianoContrManutenAttrezzatura(DBdata, DBdataTran, ChiavePianoControllo)
                'aggiorno le eventuali contrManuten da effettuare. recupero prima i controlli nuovi in quanto potrebero esserci dei controlli scaduti da qualche tempo!
                If PianoControllo.Chiave <= 0 Then Throw New Exception("er_RecuperaPianoContrManutenAttrezzatura")

                'ciclo le contrManuten trovate e aggiorno i ticket e le attivita collegate
                Dim dtContrDaEff As ArrayList = RecuperaListaContrManutenDaEffettuareDaChiavePiano(DBdata, DBdataTran, ChiavePianoControllo)
                ' For each pending control of this plan, tickets that point to its key are
                ' re-pointed to NewChiave before the pending row is deleted. Doing it in this
                ' order means no ticket is left referring to a removed key.
                For Each o As FunzioniAttrezzature.ContrManutenDaEffettuare In dtContrDaEff
                    If Not FunzTicket.AggiornaChiaveControlloManutenzioneSuTicket(DBdata, DBdataTran, o.Chiave, NewChiave) Then
                        Throw New Exception("Er_AggiornaChiaveControlloManutenzioneSuTicket_OldK_" & o.Chiave & "_NewK_" & NewChiave)
                    End If
                    'elimino la manutDaEFf
                    If Not EliminaContrManutenDaEffettuare(DBdata, DBdataTran, o.Chiave) Then Throw New Exception("er_EliminaContrManutenDaEffettuare")
                Next

                'Devo aggiornare il ciclo di controllo eseguito solo se la contrmanuten è a ciclo periodico!
                If PianoControllo.TipoCicloControllo = TipoCicloContrManutenAttrezzatura.AllaData OrElse PianoControllo.TipoCicloControllo = TipoCicloContrManutenAttrezzatura.Temporale Then
                    If Not AggiornaUltimoCicloPianoContrManutenAttrezzatura(DBdata, DBdataTran, ChiavePianoControllo, DataInizio) Then Throw New Exception("er_AggiornaUltimoCicloPianoContrManutenAttrezzatura")
                ElseIf PianoControllo.TipoCicloControllo = TipoCicloContrManutenAttrezzatura.Utilizzo Then
                    Dim FunzioniOP As New FunzioniOrdiniProduzione(Login)
                    ' The total is recalculated here for every usage-cycle plan, whatever the
                    ' product type, whereas ContStampate above was filled only for type "ST".
                    Dim TotStampate As Decimal = FunzioniOP.CalcolaTotStampateEffettuate(DBdata, DBdataTran, Attrezzatura.CodiceProdotto)
                    If Not AggiornaUltimoCicloPianoContrManutenAttrezzatura(DBdata, DBdataTran, ChiavePianoControllo, Convert.ToInt32(TotStampate)) Then
                        Throw New Exception("er_AggiornaUltimoCicloPianoContrManutenAttrezzatura")
                    End If
                End If
            End If

            ' A positive origin ticket means the control was opened from a ticket. The code adds
            ' an activity to that ticket and may open a second ticket for approval.
            If ChiaveTicketOrigine > 0 Then
                'Se la chiaveTicketOrigine > 0 significa che questo controllo viene aperto da ticket.
                'bisogna aggiornare l'ultima attività del ticket e completare l'attività. N.B non devo cambiare la priorita del ticket, ne devo eff novita.

                'prendo i param di gestione attrezzature
                Dim ParamAttr As Dictionary(Of String, String) = Utility.GetParameters("GestioneAttrezzature", "", True)
                Dim CodLinguaAttivitaLink As String = Login.Lingua
                ' The language override is read from the ticket parameters (ParamTicket), not from
                ' ParamAttr. It falls back to the login language when the value is empty.
                If ParamTicket.ContainsKey("CODLINGUAATTIVITALINK") AndAlso (ParamTicket("CODLINGUAATTIVITALINK") & "").Trim <> "" Then CodLinguaAttivitaLink = ParamTicket("CODLINGUAATTIVITALINK")

                ' Texts for ticket notes come from the GestioneTicket application dictionary under
                ' the login root path. Each lookup below falls back to the key itself when the
                ' entry is missing.
                Dim DizionarioTicket As Dictionary(Of String, String) = Utility.GetDictionary(CodLinguaAttivitaLink, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")
                FunzTicket = New FunzioniTicket(Login, UsaDitta)
                Dim Ticket As FunzioniTicket.Ticket = FunzTicket.RecuperaTicket(DBdata, DBdataTran, ChiaveTicketOrigine)

                'inserisco la solo attivita sul ticket
                Dim NotaticketAtt As String = ""
                If DizionarioTicket.ContainsKey("apertocontrmanutdaeff") Then NotaticketAtt &= DizionarioTicket.Item("apertocontrmanutdaeff") Else NotaticketAtt &= "apertocontrmanutdaeff"
                NotaticketAtt &= " " & CodiceProdotto & " "
                If DizionarioTicket.ContainsKey("indata") Then NotaticketAtt &= DizionarioTicket.Item("indata") Else NotaticketAtt &= "indata"
                ' DataInizio is an integer in yyyyMMdd form, parsed and rewritten as dd/MM/yyyy. A
                ' value that is not a valid eight-digit date throws FormatException and the method
                ' returns -1.
                NotaticketAtt &= " " & Date.ParseExact(DataInizio, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy")

                ' The activity copies the ticket's assigned user, group, status, progress and
                ' priority as both old and new values, so the ticket itself is not changed. It
                ' references the new control through NewChiave. A result of 0 or less is treated
                ' as failure.
                If FunzTicket.InserisciAttivitaTicket(DBdata, DBdataTran, Ticket.Chiave, Login.Utente, DateTime.Now, NotaticketAtt,
                                                      FunzioniTicket.TipoAttivita.ControlloManutezione, Ticket.UtenteAssegnato, Ticket.UtenteAssegnato,
                                                      Ticket.GruppoAssegnato, Ticket.StatoTicket, Ticket.StatoTicket, Ticket.Avanzamento, FunzioniTicket.Esito.NessunEsito,
                                                      DizionarioTicket, FunzioniTicket.TipoRiferimentoAttivita.ControlloManutenzione,
                                                      NewChiave, 0, 0, Ticket.Priorita, Ticket.Priorita, FunzioniTicket.approvazioneProject.inAttesa, Nothing) <= 0 Then
                    Throw New Exception("er_InserisciAttivitaTicket")
                End If

                'controllo se il ticket va approvato. 
                If ParamAttr.ContainsKey("VALOREAPPROVAZIONE") AndAlso ParamAttr.Item("VALOREAPPROVAZIONE").Trim <> "" Then
                    'effettuo il controllo
                    If Costo >= Decimal.Parse(ParamAttr.Item("VALOREAPPROVAZIONE")) Then
                        'bisogna aprire un ATTIVITA su un nuovo ticket di richiesta approvazione.
                        Dim ImpTicket As New FunzioniTicket.ImpostazioneTicket
                        ' Ticket settings for equipment management are looked up from the origin
                        ' ticket's topic and type. Their Tipo, Priorita and Argomento shape the
                        ' new ticket.
                        ImpTicket = FunzTicket.RecuperaImpostazioneTicketDaFunzione(DBdata, DBdataTran, FunzioniTicket.FunzioneImpostazione.GestioneAttrezzature, Ticket.Argomento, Ticket.Tipo, "", "", "", FunzioniTicket.Priorita.NonVariare)
                        Dim NewNumTicketMan As String = ""
                        Dim FWeb As New FunzioniPegasoWeb(Login)
                        ' Numbering configuration is looked up for the settings' ticket type
                        ' first. When none exists, the generic TICKET configuration is used.
                        Dim ArrConf As ArrayList = FWeb.recuperaConfCodici("TICKET", ImpTicket.Tipo, Nothing)
                        If Not ArrConf.Count > 0 Then ArrConf = FWeb.recuperaConfCodici("TICKET", "", Nothing)
                        ' The new ticket number comes from a counter for the current calendar
                        ' year.
                        NewNumTicketMan = FWeb.calcolaNumDoc_Contatore(DBdata, DBdataTran, ArrConf, Date.Now.Year, True)

                        Dim Notaticket As String = ""
                        'creo il testo
                        If DizionarioTicket.ContainsKey("approvazionemanutenzione") Then Notaticket = DizionarioTicket.Item("approvazionemanutenzione") Else Notaticket = "approvazionemanutenzione"
                        ' The dictionary text and the product code are joined without a separator,
                        ' followed by one space.
                        Notaticket &= CodiceProdotto & " "
                        ' Descrizione is reused as the approval ticket description: the note plus
                        ' a reference to the origin ticket number. The control record was already
                        ' inserted with the caller's description, so only the new ticket gets this
                        ' text.
                        Descrizione = Notaticket
                        If DizionarioTicket.ContainsKey("riferimentoticket") Then Descrizione &= DizionarioTicket.Item("riferimentoticket") Else Descrizione &= "riferimentoticket"
                        Descrizione &= " " & Ticket.Numero

                        Dim TipoTic As PWKernel.FunzioniTicket.Tipologia = FunzTicket.RecuperaTipologia(DBdata, DBdataTran, ImpTicket.Tipo)
                        ' The type must exist because its TipoAvanz is passed to InserisciTicket;
                        ' a blank code aborts with the type in the message.
                        If String.IsNullOrWhiteSpace(TipoTic.Codice) Then Throw New Exception("er_RecuperaTipologia_" & ImpTicket.Tipo)
                        Dim newChiaveTicketApprovazione As Integer
                        ' The approval ticket takes plant, element and department from the origin
                        ' ticket, uses this product code, and receives the origin ticket key. A
                        ' result of 0 or less is treated as failure.
                        newChiaveTicketApprovazione = FunzTicket.InserisciTicket(DBdata, DBdataTran, NewNumTicketMan, ImpTicket.Priorita, ImpTicket.Argomento, ImpTicket.Tipo,
                                                                                 Notaticket, Descrizione, Ticket.Impianto, Ticket.CodiceElemento,
                                                                                 CodiceProdotto, 0, Ticket.Reparto, 0, False, Ticket.Chiave, 0, 0, 0, 0, 0, "",
                                                                                 FunzioniTicket.Ricorsivo.Nessuno, 0, 0D, 0D, False, False, TipoTic.TipoAvanz)
                        If newChiaveTicketApprovazione <= 0 Then
                            Throw New Exception("er_InserisciTicket")
                        End If
                        'bisogna recuperare il ticket creato e inserire l'attivta.
                        Dim newTicketApprov As FunzioniTicket.Ticket = FunzTicket.RecuperaTicket(DBdata, DBdataTran, newChiaveTicketApprovazione)
                        If newTicketApprov.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaTicket_" & newChiaveTicketApprovazione)
                        End If

                        ' The activity note is rebuilt from the dictionary and has no trailing
                        ' space, unlike the ticket title above.
                        Notaticket = ""
                        If DizionarioTicket.ContainsKey("approvazionemanutenzione") Then Notaticket = DizionarioTicket.Item("approvazionemanutenzione") Else Notaticket = "approvazionemanutenzione"
                        Notaticket &= CodiceProdotto

                        ' As on the origin ticket, the activity leaves the approval ticket's
                        ' fields unchanged and points to the new control through NewChiave.
                        If FunzTicket.InserisciAttivitaTicket(DBdata, DBdataTran, newChiaveTicketApprovazione, Login.Utente, DateTime.Now, Notaticket,
                                                              FunzioniTicket.TipoAttivita.ControlloManutezione, newTicketApprov.UtenteAssegnato, newTicketApprov.UtenteAssegnato,
                                                              newTicketApprov.GruppoAssegnato, newTicketApprov.StatoTicket, newTicketApprov.StatoTicket,
                                                              newTicketApprov.Avanzamento, FunzioniTicket.Esito.NessunEsito, DizionarioTicket,
                                                              FunzioniTicket.TipoRiferimentoAttivita.ControlloManutenzione, NewChiave, 0, 0, newTicketApprov.Priorita,
                                                              newTicketApprov.Priorita, FunzioniTicket.approvazioneProject.inAttesa, Nothing) <= 0 Then
                            Throw New Exception("er_InserisciAttivitaTicket")
                        End If
                    End If
                End If
            End If

            'Ritorno la chiave di ritorno presente in tabella
            InserisciContrManutenAttrezzatura = NewChiave

        Catch ex As Exception
            ' Every failure, including the named exceptions thrown above, ends here. The caller
            ' sees only -1, and the reason appears only in the log.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and transaction, so it must not be called while the caller holds a
    ''' transaction on the same rows.
    ''' </summary>
    Public Function ModificaContrManutenAttrezzatura(ByVal Chiave As Integer, ByVal TipoContrManuten As TipoContrManutenAttrezzatura, ByVal Descrizione As String, ByVal DataInizio As Integer,
                                                     ByVal DipendenteInizio As String, ByVal Fornitore As String,
                                                     ByVal DataConsegnaRichiesta As Integer, ByVal AvanzamentoLavEst As AvanzamentoLavorazioneEsterna,
                                                     NewStatoAttrezzatura As StatoAttrezzatura, NewUtilizzoBloccato As Boolean) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction


            ' The transactional overload logs its own errors and returns False. The exception
            ' thrown here only routes control to the rollback below.
            If Not ModificaContrManutenAttrezzatura(DBdata, DBdataTran, Chiave, TipoContrManuten, Descrizione, DataInizio, DipendenteInizio, Fornitore,
                                                    DataConsegnaRichiesta, AvanzamentoLavEst, NewStatoAttrezzatura, NewUtilizzoBloccato) Then
                Throw New Exception("er_ModificaContrManutenAttrezzatura")
            End If

            DBdataTran.Commit()

            DBdata.Close()
            Return True

        Catch ex As Exception
            ' DBdataTran is Nothing when Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' The Finally block closes the connection on every path. Close is already called on
            ' success, and the state check keeps it from being called twice.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates the editable fields of an existing control and the equipment state. Plans, tickets,
    ''' the usage counter and the outcome fields are not touched. Returns False after logging on any
    ''' error, leaving rollback to the caller.
    ''' </summary>
    Public Function ModificaContrManutenAttrezzatura(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal TipoContrManuten As TipoContrManutenAttrezzatura,
                                                     ByVal Descrizione As String, ByVal DataInizio As Integer, ByVal DipendenteInizio As String,
                                                     ByVal Fornitore As String, ByVal DataConsegnaRichiesta As Integer,
                                                     ByVal AvanzamentoLavEst As AvanzamentoLavorazioneEsterna, NewStatoAttrezzatura As StatoAttrezzatura,
                                                     NewUtilizzoBloccato As Boolean) As Boolean
        Try
            'RECUPERO IL RECORD DELLA MANUTENZIONEATTREZZATURA
            Dim ContrManutenAttrezzatura As ContrManutenAttrezzatura = RecuperaContrManutenAttrezzatura(DBdata, DBdataTran, Chiave)
            ' The equipment is found through the product code stored on the control record, not
            ' through a parameter, so the state update always targets the equipment the control
            ' belongs to.
            If ContrManutenAttrezzatura.Chiave <= 0 Then Throw New Exception("er_RecuperaContrManutenAttrezzatura")
            Dim Attrezzatura As Attrezzatura = RecuperaAttrezzatura(DBdata, DBdataTran, ContrManutenAttrezzatura.CodiceProdotto)
            If (Attrezzatura.CodiceProdotto Is Nothing OrElse Attrezzatura.CodiceProdotto.Trim = String.Empty) Then Throw New Exception("er_RecuperaAttrezzatura")

            'AGGIORNO IL CONTROLLO PREVENTIVO
            Dim Tmp As String = "UPDATE dt_attr_coman"
            ' PWDATA is set by the database clock, and PWPROGRAMMA records the current application
            ' tab, whereas the insert leaves PWPROGRAMMA empty.
            Tmp &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Tmp &= " PWUTENTE=?,"
            Tmp &= " PWPROGRAMMA=?,"
            Tmp &= " TIPOCONTRMANUTEN=?,"
            Tmp &= " DESCRIZIONE=?,"
            Tmp &= " DATAINIZIO=?,"
            Tmp &= " DIPENDENTEINIZIO=?,"
            Tmp &= " FORNITORE=?,"
            Tmp &= " DATACONSEGNARICHIESTA=?,"
            Tmp &= " AVANZAMENTOLAVEST=?"
            Tmp &= " WHERE CHIAVE=?"
            ' The parameters are positional and must match the SET list order, with Chiave last
            ' for the WHERE clause.
            Dim myCommand As New Odbc.OdbcCommand(Tmp, DBdata, DBdataTran)
            myCommand.Parameters.AddWithValue("?", Login.Utente & "")
            myCommand.Parameters.AddWithValue("?", Login.ApplicazioneDelTab & "")
            myCommand.Parameters.AddWithValue("?", CInt(TipoContrManuten))
            myCommand.Parameters.AddWithValue("?", Descrizione & "")
            myCommand.Parameters.AddWithValue("?", DataInizio)
            myCommand.Parameters.AddWithValue("?", DipendenteInizio & "")
            myCommand.Parameters.AddWithValue("?", Fornitore & "")
            myCommand.Parameters.AddWithValue("?", DataConsegnaRichiesta)
            myCommand.Parameters.AddWithValue("?", CInt(AvanzamentoLavEst))
            myCommand.Parameters.AddWithValue("?", Chiave)
            ' A count other than one means the key does not exist (or is not unique), and the edit
            ' aborts before the equipment state changes.
            If myCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaContrManutenAttrezzatura")

            'AGGIORNO LO STATO DELL'ATTREZZATURA
            If Not AggiornaStatoAttrezzatura(DBdata, DBdataTran, Attrezzatura.CodiceProdotto, NewStatoAttrezzatura, NewUtilizzoBloccato) Then Throw New Exception("er_AggiornaStatoAttrezzatura")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper with the same open, commit and rollback pattern as the modify wrapper above.
    ''' </summary>
    Public Function CollegaContrManutenOrdineContoLavoro(ByVal Chiave As Integer, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not CollegaContrManutenOrdineContoLavoro(DBdata, DBdataTran, Chiave, ChiaveOrdine, ChiaveRigaOrdine) Then
                Throw New Exception("er_CollegaContrManutenOrdineContoLavoro")
            End If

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
    ''' Stores the outsourced order and order-line keys on the control. The only existence check is
    ''' that exactly one row is updated.
    ''' </summary>
    Public Function CollegaContrManutenOrdineContoLavoro(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer,
                                                         ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer) As Boolean
        Try


            'AGGIORNO IL CONTROLLO PREVENTIVO
            Dim Tmp As String = "UPDATE dt_attr_coman"
            Tmp &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Tmp &= " PWUTENTE=?,"
            Tmp &= " PWPROGRAMMA=?,"
            Tmp &= " CHIAVEORDINELAVEST=?,"
            Tmp &= " CHIAVERIGAORDINELAVEST=?"
            Tmp &= " WHERE CHIAVE=?"
            ' The parameters are bound by position: user, application tab, order key, line key,
            ' then the control key.
            Dim myCommand As New Odbc.OdbcCommand(Tmp, DBdata, DBdataTran)
            myCommand.Parameters.AddWithValue("?", Login.Utente & "")
            myCommand.Parameters.AddWithValue("?", Login.ApplicazioneDelTab & "")
            myCommand.Parameters.AddWithValue("?", ChiaveOrdine)
            myCommand.Parameters.AddWithValue("?", ChiaveRigaOrdine)
            myCommand.Parameters.AddWithValue("?", Chiave)
            If myCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_CollegaContrManutenOrdineContoLavoro")


            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Besides the transactional connection, it opens a second connection to the same database
    ''' without BeginTransaction, and hands both to the transactional overload along with
    ''' ModalitaStampa.
    ''' </summary>
    Public Function SettaEsitoContrManutenAttrezzatura(ByVal Chiave As Integer, ByVal Esito As String, ByVal DataFine As Integer, ByVal DipendenteFine As String,
                                                       NewStatoAttrezzatura As StatoAttrezzatura, NewUtilizzoBloccato As Boolean, ByVal ModalitaStampa As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Dim DBDataClone As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' DBDataClone has no transaction from this method, so work done on it is not covered
            ' by the commit or rollback of DBdataTran.
            DBDataClone.ConnectionString = Login.DBAziendaString
            DBDataClone.Open()

            If Not SettaEsitoContrManutenAttrezzatura(DBdata, DBdataTran, DBDataClone, Chiave, Esito, DataFine, DipendenteFine,
                                                      NewStatoAttrezzatura, NewUtilizzoBloccato, ModalitaStampa) Then
                Throw New Exception("er_SettaEsitoContrManutenAttrezzatura")
            End If

            ' The second connection is closed before the commit. If the commit throws, the Finally
            ' block still closes the main connection.
            DBDataClone.Close()

            DBdataTran.Commit()

            DBdata.Close()
            Return True

        Catch ex As Exception
            ' Only DBdataTran is rolled back; DBDataClone has no transaction to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Both connections are closed on every path, the second one first. The state checks
            ' skip connections that are already closed or never opened.
            If DBDataClone.State <> ConnectionState.Closed Then DBDataClone.Close()
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

#End Region

End Class
