Imports TelnoVan.Extensions
Imports System.Data.Odbc
Imports PWKernel.FunzioniDocumentale
Imports TelnoVan.TelnoVan.StrutturaLogin
Imports System.Xml.Serialization

Imports PWKernel.FunzioniPagineSito

Partial Public Class FunzioniInvioDocumenti


    ''' <summary>
    ''' Builds the staging mails for this session: it reads unsent documents, locks them, groups
    ''' them into mails and stores each mail through InsericiMailInTransito. dbDataRead serves only
    ''' lookups; the pending read and all writes go through DBdata inside DBdataTran. Any failure is
    ''' logged and returns False, and nothing here rolls back DBdataTran, so the caller decides on
    ''' it.
    ''' </summary>
    Public Function CalcolaMailInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef dbDataRead As OdbcConnection, _
                                          ByVal SessionID As String, ByVal FiltraTipiDocAutorizzati As Boolean, ByVal filtraCodDocs As String, Optional ByRef ContaDocBloccati As Integer = 0) As Boolean
        Try

            Dim fund As New FunzioniElementi(Login)
            Dim funz As New FunzioniDocumentale(Login)
            Dim funSito As New FunzioniPagineSito(Login)

            ' Document types keyed by TIPO; rows whose TIPO is not a key here are locked but get
            ' no mail data.
            Dim hTDoc As Hashtable = funz.RecuperaHashTipoGruppoDoc(dbDataRead)
            Dim TipiDocAbilitati As String = ""
            If FiltraTipiDocAutorizzati Then
                TipiDocAbilitati = funz.RecuperaListaTipiDocAutorizzati(dbDataRead, TipoAutorizzazioneDoc.Gestione)
            End If
            'hModelliMail: hash contente tutti i modelliMail con CHIAVE la CODICE STANDARD e con 
            'value dei SOTTOHash con chiave l'idModello e con archivio i MODELLI
            'per ogni codice standard il sottoHash permette di recuperare il modello che va utilizzato rispetto al tipodocumento associato al codice standard
            '(ad esempio a seconda della tipologia del documento puo' cambiare l'intestazione del mittente oppure la  parte testuale del messaggio
            ' ma il messaggio da inviare deve essere lo stesso
            Dim hModelliMail As Hashtable = funSito.recuperaHashModelliMail(dbDataRead)

            'Eliminazione tabella della mail in transito --------------------------------------------------------------------
            If (Not EliminaMailInTransitoDaSessionID(DBdata, DBdataTran, False, SessionID)) Then Throw New Exception("er_EliminaMailInTransitoDaSessionID")

            'Per ogni comunicazione definita conserva un pacco di informazioni per accellerare le inserzioni in rubrica
            Dim hComunicazioni As New Hashtable
            '-----------------------------------------------------------------------------------------------------------------
            'Per blocca solo record NON bloccati che rispondo al criteri andando poi a ricaricare informazione in DATATABLE
            Dim DocBLOCCATI As New ArrayList
            'Carica documenti da elaborare
            Dim sqlParams As New List(Of String)
            ' The extra empty columns are placeholders that the first loop fills per row, so the
            ' grouping loop can read everything from the row.
            Dim strSql As String = "SELECT *,"
            strSql += "'' AS MODELLOMAIL,'false' AS FEEDBACK,'false' AS INVIONONCUMULABILE,'' AS DESCTIPODOCUMENTO,'' AS SENDER,'' AS MAILCC,'' AS MAILCCN,'' AS CONFERMALETTURA"
            strSql += " FROM vl_arch_doctr WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='' )"
            sqlParams.Add(Login.Azienda)
            If FiltraTipiDocAutorizzati Then
                If If(TipiDocAbilitati, "").Trim <> "" Then strSql += " AND TIPO IN(" & SegnapostiListaSql(TipiDocAbilitati, sqlParams) & ")" Else strSql += " AND TIPO=''"
            End If
            ' Codes are split on commas as given, without trimming, so "5, 6" binds " 6".
            If (filtraCodDocs.Trim <> "") Then strSql += " AND CODICE IN(" & SegnapostiListaSql(filtraCodDocs, sqlParams) & ")"
            ' Grouping compares each row only with the one before, so this order is what puts
            ' documents of the same recipient next to each other.
            strSql += " ORDER BY ELEINTESTATARIO,TIPO,CODICE"
            Dim DbCmd As New OdbcCommand(strSql, DBdata, DBdataTran)
            For Each valoreParam As String In sqlParams
                ' Parameters are positional: they must stay in the same order as the "?" in
                ' strSql, and Nothing is bound as "".
                DbCmd.Parameters.AddWithValue("?", If(valoreParam, ""))
            Next
            Dim DbDataS As New OdbcDataAdapter(DbCmd)
            Dim dT As New DataTable
            DbDataS.Fill(dT)
            'Ordina e identifica TIPO DOCUMENTO e ELEMENTO INTESTATARIO e inizializza MODELLO MAIL e SENDER e FEEDBACK
            Dim DocumentiElaborabili As New ArrayList
            ' Index kept in step with the For Each so writes go to the same row; it must grow for
            ' every row, skipped or not.
            Dim RigaElaborata As Integer = 0
            For Each rwDoc As Object In dT.Rows
                If ((rwDoc("TIPO") & "").ToString.Trim <> "" AndAlso (hTDoc.ContainsKey(rwDoc("TIPO")))) Then
                    ' Marks the row in memory only; the lock in the database is set by
                    ' BloccaRecord.
                    If (Not rwDoc("INUSE")) Then
                        dT.Rows(RigaElaborata)("INUSE") = True
                        dT.Rows(RigaElaborata)("USERINUSE") = SessionID
                        dT.Rows(RigaElaborata)("PRGINUSE") = "GestioneInvioDocumenti"
                    End If

                    'Se gli mancano informazioni su modello lo va a ricaricare
                    Dim chiaveMod As String = hTDoc(rwDoc("TIPO")).ModelloMail & ""
                    Dim objModello As New FunzioniPagineSito.ModelloMail
                    If (hModelliMail.ContainsKey(chiaveMod)) Then
                        ' Takes the first model stored under this standard code; with no match
                        ' objModello stays empty and chiave stays 0.
                        Dim enumModello As IEnumerator = hModelliMail(chiaveMod).getenumerator
                        enumModello.MoveNext()
                        objModello = enumModello.Current.value
                    End If

                    dT.Rows(RigaElaborata)("DESCTIPODOCUMENTO") = hTDoc(rwDoc("TIPO")).Descrizione & ""
                    ' A found model's description replaces the type description.
                    If (objModello.chiave > 0) Then dT.Rows(RigaElaborata)("DESCTIPODOCUMENTO") = objModello.descrizione

                    'Se definito COMUNICAZIONE provvede a recuperare informazioni
                    If ((rwDoc("COMUNICAZIONE") & "").trim() <> "" AndAlso Integer.Parse(rwDoc("COMUNICAZIONE")) > 0) Then

                        Dim objRwCom As New FunzioniInvioDocumenti.Comunicazione
                        ' Each communication is read once per run and then served from
                        ' hComunicazioni.
                        If (hComunicazioni.ContainsKey(rwDoc("COMUNICAZIONE"))) Then
                            objRwCom = CType(hComunicazioni(rwDoc("COMUNICAZIONE")), Comunicazione)
                        Else
                            objRwCom = RecuperaInformazioniComunicazione(dbDataRead, rwDoc("COMUNICAZIONE"))
                            hComunicazioni.Add(rwDoc("COMUNICAZIONE"), objRwCom)
                        End If
                        dT.Rows(RigaElaborata)("SENDER") = objRwCom.MailDiInvio

                        'Se non ha comunicazione memorizza  informazioni modello
                    ElseIf (objModello.chiave > 0) Then
                        dT.Rows(RigaElaborata)("MODELLOMAIL") = objModello.codice
                        dT.Rows(RigaElaborata)("FEEDBACK") = objModello.FeedBack.ToString
                        dT.Rows(RigaElaborata)("SENDER") = objModello.mailSender
                        dT.Rows(RigaElaborata)("MAILCC") = objModello.mailCC
                        dT.Rows(RigaElaborata)("MAILCCN") = objModello.mailCCN
                        dT.Rows(RigaElaborata)("CONFERMALETTURA") = objModello.confermaLettura.ToString
                        dT.Rows(RigaElaborata)("INVIONONCUMULABILE") = objModello.InvioNonCom.ToString
                    Else

                    End If

                End If
                ' Every fetched row is added, whatever its TIPO.
                DocBLOCCATI.Add(rwDoc("CODICE"))
                RigaElaborata += 1
            Next
            'blocco le righe utilizzabili ------------------------------------------------------------------------------------------------------------
            ContaDocBloccati = DocBLOCCATI.Count
            If (Not BloccaRecord(DBdata, DBdataTran, DocBLOCCATI)) Then Throw New Exception("er_BloccaRecord")
            '-----------------------------------------------------------------------------------------------------------------------------------------
            'Elabora documenti bloccati accorpando in un'unica mail
            Dim listaDocInStessaMail As New ArrayList
            Dim tpDocConnessiPrecedente As String = ""
            Dim intestTPrecedente As String = ""
            Dim modelloMailPrecedente As String = ""
            Dim comunicazioneInvioPrecedente As Integer = 0
            Dim feedBackPrecedente As String = ""
            Dim descTipoDocPrec As String = ""
            Dim InvioNonCumulPrec As Boolean = False
            Dim senderPrecedente As String = ""
            Dim mailCCPrecedente As String = ""
            Dim mailCCNPrecedente As String = ""
            Dim ConfLettPrecedente As Boolean = False
            For Each rwDoc As Object In dT.Rows
                Dim ChiaviDI As DocumentProperty = funz.RiempiStrutturaDocumentProperty(rwDoc)
                ' A single unreadable row aborts the whole run.
                If (ChiaviDI.Codice <= 0) Then Throw New Exception("er_Documento")          'Eccezione: non riuscito a riversare in struttura informazione in Row
                If (Not DocumentiElaborabili.Contains(rwDoc("CODICE"))) Then        'Se non esiste nella lista funge da placeholder /terminare elaborazione)
                    ' Nothing to send for the first row. Otherwise the collected documents are
                    ' stored before the current row starts a new list.
                    If (listaDocInStessaMail.Count > 0) Then        'è vuoto la prima volta abbia altro codice
                        'invio il  precedente e azzero tutto

                        If (comunicazioneInvioPrecedente > 0) Then
                            'Prevedi le variabili al FINE di memorizzare la modellistica della mail nella riga di dettaglio
                            If (Not InsericiMailInTransito(DBdata, DBdataTran, SessionID, intestTPrecedente, If(tpDocConnessiPrecedente, ""), listaDocInStessaMail, _
                               Login.Utente, senderPrecedente, If(modelloMailPrecedente, ""), comunicazioneInvioPrecedente, mailCCPrecedente, mailCCNPrecedente, ConfLettPrecedente, CBool(feedBackPrecedente), descTipoDocPrec, Nothing)) _
                            Then Throw New Exception("er_InsericiMailInTransito")
                            listaDocInStessaMail = New ArrayList
                        Else
                            Dim modelloMailCorrente As String = rwDoc("MODELLOMAIL")
                            Dim InvioNonCumPrec As Boolean = False
                            If ((rwDoc("INVIONONCUMULABILE") & "").ToString().Trim() <> "") Then InvioNonCumPrec = Boolean.Parse(rwDoc("INVIONONCUMULABILE") & "")
                            'CONDIZIONE SECONDO QUESTA LOGICA:
                            'Se fornisco informazione su modello che dovrò utilizzare e questo modello è diverso dal precedente oppure ELEMENTO INTESTATARIO diverso DALL'ELEMENTO PRECDEnte allora MAIL diverso
                            If (modelloMailCorrente <> modelloMailPrecedente OrElse modelloMailCorrente = "" OrElse (rwDoc("ELEINTESTATARIO") & "").ToString.Trim <> intestTPrecedente OrElse InvioNonCumPrec OrElse InvioNonCumulPrec) Then
                                If (listaDocInStessaMail.Count() > 0) Then
                                    Dim objModelloMail As New FunzioniPagineSito.ModelloMail
                                    If (If(modelloMailPrecedente, "").Trim <> "") Then
                                        If (hModelliMail.ContainsKey(modelloMailPrecedente)) Then
                                            Dim enumModello As IEnumerator = hModelliMail(modelloMailPrecedente).getenumerator
                                            enumModello.MoveNext()
                                            objModelloMail = enumModello.Current.value
                                        End If
                                    End If
                                    'Prevedi le variabili al FINE di memorizzare la modellistica della mail nella riga di dettaglio
                                    If (Not InsericiMailInTransito(DBdata, DBdataTran, SessionID, intestTPrecedente, If(tpDocConnessiPrecedente, ""), listaDocInStessaMail, _
                                       Login.Utente, senderPrecedente, If(modelloMailPrecedente, ""), comunicazioneInvioPrecedente, mailCCPrecedente, mailCCNPrecedente, ConfLettPrecedente, CBool(feedBackPrecedente), descTipoDocPrec, objModelloMail)) _
                                    Then Throw New Exception("er_InsericiMailInTransito")
                                    listaDocInStessaMail = New ArrayList
                                End If
                            End If
                        End If
                    End If
                    ' The current row always joins the list after any store, so it opens the next
                    ' mail.
                    listaDocInStessaMail.Add(ChiaviDI)

                    'operazione di memorizzazione da fare alla fine
                    tpDocConnessiPrecedente = (rwDoc("TIPO") & "").ToString.Trim
                    intestTPrecedente = (rwDoc("ELEINTESTATARIO") & "").ToString.Trim
                    comunicazioneInvioPrecedente = If(IsDBNull(rwDoc("COMUNICAZIONE")), 0, CInt(rwDoc("COMUNICAZIONE")))
                    modelloMailPrecedente = (rwDoc("MODELLOMAIL") & "").ToString.Trim
                    feedBackPrecedente = (rwDoc("FEEDBACK") & "").ToString.Trim
                    descTipoDocPrec = (rwDoc("DESCTIPODOCUMENTO") & "").ToString.Trim
                    ' Reset first so an empty value means cumulable.
                    InvioNonCumulPrec = False
                    If ((rwDoc("INVIONONCUMULABILE") & "").ToString.Trim() <> "") Then InvioNonCumulPrec = Boolean.Parse(rwDoc("INVIONONCUMULABILE") & "")

                    senderPrecedente = (rwDoc("SENDER") & "").ToString.Trim
                    mailCCPrecedente = (rwDoc("MAILCC") & "").ToString.Trim
                    mailCCNPrecedente = (rwDoc("MAILCCN") & "").ToString.Trim
                    ConfLettPrecedente = False
                    If ((rwDoc("CONFERMALETTURA") & "").ToString.Trim() <> "") Then ConfLettPrecedente = Boolean.Parse(rwDoc("CONFERMALETTURA") & "")
                End If
            Next
            ' The last list is never stored inside the loop, so it is stored here with the same
            ' data.
            If (listaDocInStessaMail.Count > 0) Then
                Dim objModelloMail As New FunzioniPagineSito.ModelloMail
                If (If(modelloMailPrecedente, "").Trim() <> "") Then
                    If (hModelliMail.ContainsKey(modelloMailPrecedente)) Then
                        Dim enumModello As IEnumerator = hModelliMail(modelloMailPrecedente).getenumerator
                        enumModello.MoveNext()
                        objModelloMail = enumModello.Current.value
                    End If
                End If
                Dim resInsMailTrans As Boolean = InsericiMailInTransito(DBdata, DBdataTran, SessionID, intestTPrecedente, If(tpDocConnessiPrecedente, ""), listaDocInStessaMail, _
                    Login.Utente, senderPrecedente, modelloMailPrecedente, comunicazioneInvioPrecedente, mailCCPrecedente, mailCCNPrecedente, ConfLettPrecedente, CBool(feedBackPrecedente), descTipoDocPrec, objModelloMail)
                If (Not resInsMailTrans) Then Throw New Exception("er_InsericiMailInTransito")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    'Crea i segnaposto SQL per una lista di valori separati da virgola e aggiunge i valori ai parametri
    Private Function SegnapostiListaSql(ByVal lista As String, ByVal parametri As List(Of String)) As String
        Dim segnaposti As New List(Of String)
        For Each valore As String In lista.Split(","c)
            segnaposti.Add("?")
            parametri.Add(valore)
        Next
        Return String.Join(",", segnaposti)
    End Function

    ''' <summary>
    ''' Stores one mail: header, then recipients, then documents, all inside DBdataTran. Returns
    ''' False after logging on any failure.
    ''' </summary>
    Public Function InsericiMailInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SessionID As String, ByVal CodiceIntestatario As String, ByVal TipoDOC As String, ByVal ListaDocInStessaMail As ArrayList, _
                             ByVal UtentePWNET As String, ByVal IndirizzoInvio As String, ByVal NomeModelloMail As String, ByVal Comunicazione As Integer, _
                              ByVal mailCC As String, ByVal mailCCN As String, ByVal ConfermaDiLettura As Boolean, ByVal FeedBack As Boolean, ByVal DescrizioneTipoDocumento As String, ByVal objModello As ModelloMail) As Boolean
        Try

            Dim funz As New FunzioniDocumentale(Login)
            Dim intDatiInserita As Integer = InsericiMailInTransito_Dati(DBdata, DBdataTran, SessionID, CodiceIntestatario, UtentePWNET, IndirizzoInvio, NomeModelloMail, Comunicazione, mailCC, mailCCN, ConfermaDiLettura, FeedBack, DescrizioneTipoDocumento)
            If (intDatiInserita <= 0) Then Throw New Exception("er_InsericiMailInTransito_Dati")
            Dim salvaPerDestinatario As Boolean = False


            'Recupera informazioni su Comunicazione
            Dim rwCom As New FunzioniInvioDocumenti.Comunicazione
            If (Comunicazione > 0) Then
                ' Read through the transaction, unlike in CalcolaMailInTransito.
                rwCom = RecuperaInformazioniComunicazione(DBdata, DBdataTran, Comunicazione)
                If (rwCom.Codice <= 0) Then Throw New Exception("er_RecuperaInformazioniComunicazione " & Comunicazione)
            Else
                ' Without a communication the documents are stored even if no recipient is found.
                salvaPerDestinatario = True 'Se non definita comunicazione salvo per ogni persona contattata
            End If

            'Verifica lista destinatario e ricava informazioni modellistiche
            Dim DestinatariDa As ArrayList = InsericiMailInTransito_CalcolaListaDestinatari(DBdata, DBdataTran, CodiceIntestatario, TipoDOC)
            ' Each entry holds five items in this order: sender, address, ntf_tfr_dest,
            ' references, ord_rub.
            For Each DestinatarioDa As ArrayList In DestinatariDa
                Dim SenderDaMemo As String = DestinatarioDa(0) & ""

                Dim IndirizzoDa As String = DestinatarioDa(1) & ""

                Dim ntf_tfr_dest As String = DestinatarioDa(2) & ""
                Dim ListRiferimenti As String = DestinatarioDa(3) & ""
                Dim ord_rub As Integer = DestinatarioDa(4)


                'Se forniti informazioni su COMUNICAZIONE esce fuori lista dove senderDa e IndirizzoDa sono vuoti
                'E' che se riguarda comunicazione è obbligatorio che ci siano dati
                If (rwCom.Codice > 0 AndAlso rwCom.TipoInvioMail = TipoInvioComunicazione.SoloInviabili AndAlso ListRiferimenti.IsEmpty) Then Continue For

                ' With a communication, documents are kept only once at least one recipient is
                ' stored.
                salvaPerDestinatario = True
                Dim cdDest As Integer = InsericiMailInTransito_Destinatari(DBdata, DBdataTran, intDatiInserita, SenderDaMemo, IndirizzoDa, ntf_tfr_dest, ListRiferimenti, ord_rub)
                If (cdDest <= 0) Then Throw New Exception("er_ChiaveDest")

            Next

            For Each objDoc As DocumentProperty In ListaDocInStessaMail
                ' When no recipient was stored for a communication, the header is deleted and
                ' EliminaFile is called for each document instead of staging it.
                If (salvaPerDestinatario) Then
                    Dim cdDoc As Integer = InsericiMailInTransito_Documenti(DBdata, DBdataTran, intDatiInserita, objDoc)
                    If (cdDoc <= 0) Then Throw New Exception("er_ChiaveDoc")
                Else
                    'Viene gestito il caso di invio documento solo ad una comunicazione/persona (PER ASSURDO) altrimenti elimina tutto
                    If (Not EliminaMailInTransito_Dati(DBdata, DBdataTran, intDatiInserita)) Then Throw New Exception("er_EliminaMailInTransito_Dati " & intDatiInserita)
                    If (Not funz.EliminaFile(DBdata, DBdataTran, objDoc.Codice)) Then Throw New Exception("er_EliminaFile " & objDoc.Codice)
                End If
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
End Class
