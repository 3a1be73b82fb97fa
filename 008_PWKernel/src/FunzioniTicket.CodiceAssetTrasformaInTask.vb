' Handles ticket work over ODBC: it logs a practice status change as a ticket activity, builds a
' product asset code from configuration rows and counters, sets a ticket's origin and clears its
' scheduling tree, changes a ticket's completion order, and assigns a ticket. TrasformaInTask,
' CambiaOrdineCompletamentoTicket and AssegnaTicket each have an outer overload that opens the
' company database, starts a transaction, calls the overload taking an existing connection and
' transaction, and then commits or rolls back. The inner overloads report failure by throwing
' short "er_" codes, which they catch, log through Utility.LogRecord and turn into False, -1 or
' "". Login supplies the user, company, program name and connection strings that every method
' shares.
Imports System.Data.Odbc
Imports System.Web

Imports TelnoVan

Partial Public Class FunzioniTicket

    ''' <summary>
    ''' Inserisce attività per indicare che la pratica è stata modificata
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="ObjTicket">Oggetto ticket. Se non fornito, passare almeno la chiave del ticket nell'attributo ChiaveTicket</param>
    ''' <param name="ChiaveTicket">Chiave del ticket. Deve essere fornita se ObjTicket non è fornito</param>
    ''' <param name="ChiavePratica">Chiave della pratica</param>
    ''' <param name="StatoPratica">Stato della pratica</param>
    ''' <param name="AttivitaRiferimento">Attività che ha creato il riferimento al ticket</param>
    ''' <param name="ListaParametriCespiti">Lista dei parametri applicativi di CESPITI</param>
    ''' <param name="ListaParametriTicket">Lista dei parametri applicativi di TICKET. Se non passata, il metodo proverà a recuperarla.</param>
    Public Function InserisciAttivitaCambioStatoPratica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ObjTicket As FunzioniTicket.Ticket, ChiaveTicket As Integer, ChiavePratica As Integer, StatoPratica As FunzioniCespiti.StatoPratica,
                                                        AttivitaRiferimento As AttivitaTicket, ListaParametriCespiti As Dictionary(Of String, String), ListaParametriTicket As Dictionary(Of String, String)) As Boolean
        ' Any failure is logged and turned into False, but nothing is rolled back here: the caller
        ' owns the transaction and must decide whether to abort it.
        Try
            If ListaParametriTicket Is Nothing Then
                ' Parameters are read only when the caller passes none, so a caller that already
                ' holds them saves this read.
                ListaParametriTicket = Utility.GetParameters("GestioneTicket", "", True)
            End If

            ' The activity text uses the user's language unless CODLINGUAATTIVITALINK is present
            ' and not blank after trimming, in which case every activity is written in that one
            ' language whoever triggers it.
            Dim CodLinguaAttivitaLink As String = Login.Lingua
            If ListaParametriTicket.ContainsKey("CODLINGUAATTIVITALINK") AndAlso If(ListaParametriTicket("CODLINGUAATTIVITALINK"), "").Trim <> "" Then CodLinguaAttivitaLink = ListaParametriTicket("CODLINGUAATTIVITALINK")
            ' The labels dictionary is loaded for the chosen language from the GestioneTicket
            ' dictionary folder under the root path, and the keys below are looked up in it.
            Dim ModuleObj As Dictionary(Of String, String) = Utility.GetDictionary(CodLinguaAttivitaLink, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")

            ' Each label falls back to its own key when the dictionary lacks it, so the text is
            ' never empty. With an empty dictionary and state Approvata, the text is
            ' "variatapratica. nuovovalore: approvata".
            Dim TestoAttivita As String = If(ModuleObj.ContainsKey("variatapratica"), ModuleObj.Item("variatapratica"), "variatapratica") & ". "
            TestoAttivita = TestoAttivita & If(ModuleObj.ContainsKey("nuovovalore"), ModuleObj.Item("nuovovalore"), "nuovovalore") & ": "

            ' A state not listed here adds nothing, and the text ends with ": ".
            Select Case StatoPratica
                Case FunzioniCespiti.StatoPratica.Nuova
                    TestoAttivita &= If(ModuleObj.ContainsKey("nuova"), ModuleObj.Item("nuova"), "nuova")
                Case FunzioniCespiti.StatoPratica.Assegnata
                    TestoAttivita &= If(ModuleObj.ContainsKey("assegnata"), ModuleObj.Item("assegnata"), "assegnata")
                Case FunzioniCespiti.StatoPratica.Approvata
                    TestoAttivita &= If(ModuleObj.ContainsKey("approvata"), ModuleObj.Item("approvata"), "approvata")
                Case FunzioniCespiti.StatoPratica.ApprovataConOrdine
                    TestoAttivita &= If(ModuleObj.ContainsKey("approvataconordine"), ModuleObj.Item("approvataconordine"), "approvataconordine")
                Case FunzioniCespiti.StatoPratica.NonApprovata
                    TestoAttivita &= If(ModuleObj.ContainsKey("nonapprovata"), ModuleObj.Item("nonapprovata"), "nonapprovata")
                Case FunzioniCespiti.StatoPratica.Confermata
                    TestoAttivita &= If(ModuleObj.ContainsKey("confermata"), ModuleObj.Item("confermata"), "confermata")
                Case FunzioniCespiti.StatoPratica.ConfermataConOrdine
                    TestoAttivita &= If(ModuleObj.ContainsKey("confermataconordine"), ModuleObj.Item("confermataconordine"), "confermataconordine")
            End Select

            ' The ticket is reloaded only when the given object has no key and ChiaveTicket is
            ' positive. In that case the caller's AttivitaRiferimento is also replaced by the
            ' activity that created the reference for this practice. Otherwise both arguments are
            ' used as passed.
            If ObjTicket.Chiave <= 0 AndAlso ChiaveTicket > 0 Then
                ObjTicket = Me.RecuperaTicket(DBdata, DBdataTran, ChiaveTicket)
                ' If the reload does not yield a positive key, the method fails before any
                ' activity is written.
                If Not ObjTicket.Chiave > 0 Then Throw New Exception("er_RecuperaTicket_" & ChiaveTicket)

                AttivitaRiferimento = Me.RecuperaAttivitaCreazioneRiferimentoTicket(DBdata, DBdataTran, ChiavePratica, TipoRiferimentoAttivita.Pratica, TipoAttivita.Pratica, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            End If

            ' The ticket's current state, progress and priority are passed as both old and new
            ' values, so the activity records only the text and changes nothing else. It is linked
            ' to the practice through the reference activity's key, and only a positive result
            ' counts as success.
            If InserisciAttivitaTicket(DBdata, DBdataTran, ObjTicket.Chiave, Login.Utente, Date.Now,
                                        TestoAttivita, TipoAttivita.VariazionePratica, "", "", "",
                                        ObjTicket.StatoTicket, ObjTicket.StatoTicket, ObjTicket.Avanzamento, Esito.NessunEsito,
                                        ModuleObj, TipoRiferimentoAttivita.Pratica, 0, 0, CInt(AttivitaRiferimento.Chiave), ObjTicket.Priorita, ObjTicket.Priorita, approvazioneProject.inAttesa, ObjTicket) <= 0 Then Throw New Exception("er_InserisciAttivitaTicket")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds an asset code by joining segments taken from the origin company's pw_confcodici rows
    ''' in ORDINE order. It returns "" on any exception.
    ''' </summary>
    Private Function CostruisciCodiceAsset(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, DittaOrigine As String) As String
        Try
            Dim ListaParametri As Dictionary(Of String, String) = Nothing
            ' When the origin company differs from the logged-in one, product parameters are read
            ' through a TelnoVan instance built from a login whose Azienda is set to DittaOrigine.
            ' This way the origin company's settings decide the code layout.
            If DittaOrigine <> Login.Azienda Then
                Dim LoginOrigine As TelnoVan.TelnoVan.StrutturaLogin = Login
                LoginOrigine.Azienda = DittaOrigine
                Dim UtilityOrigine As New TelnoVan.TelnoVan(LoginOrigine)
                ListaParametri = UtilityOrigine.GetParameters("GestioneProdotti", "", True)
            Else
                ListaParametri = Utility.GetParameters("GestioneProdotti", "", True)
            End If

            Dim ForzaCodiceDipendente As Boolean = False
            ' Boolean.Parse accepts only true or false (case-insensitive). Any other value throws,
            ' reaches the Catch, and the method returns "".
            If ListaParametri.ContainsKey("CODICEDIPENDENTEDATIPOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("CODICEDIPENDENTEDATIPOPRODOTTO")) = True Then
                ForzaCodiceDipendente = True
            End If

            Dim SQL As String = ""
            Dim Cmd As OdbcCommand = Nothing
            Dim StrCodice As String = ""
            Dim Gruppo As String = "PRODOTTO"
            Dim ConfCodici As New DataTable
            Dim DAG As OdbcDataAdapter = Nothing


            ' The flag picks both the configuration rows and the counter group: CODICE 'CE' with
            ' group PRODOTTO_CE, otherwise CODICE 'PRODOTTO' with group PRODOTTO. Only rows with
            ' an empty STATO that are not marked as used in a grid are read.
            If ForzaCodiceDipendente = True Then
                SQL = "SELECT * FROM pw_confcodici" &
                      " WHERE STATO='' AND DITTA=?" &
                      " AND GRUPPO='PRODOTTO'" &
                      " AND CODICE='CE'" &
                      " AND UTILIZZATOINGRIGLIA<>'true'" &
                      " ORDER BY ORDINE"
                Cmd = New OdbcCommand(SQL, DBdata, DBdataTran)
                ' A Nothing company is bound as an empty string, so the query then matches only
                ' rows whose DITTA is ''.
                Cmd.Parameters.AddWithValue("DITTA", If(DittaOrigine, ""))
                DAG = New OdbcDataAdapter(Cmd)
                DAG.Fill(ConfCodici)
                Gruppo = "PRODOTTO_CE"
            Else
                SQL = "SELECT * FROM pw_confcodici" &
                      " WHERE STATO='' AND DITTA=?" &
                      " AND GRUPPO='PRODOTTO'" &
                      " AND CODICE='PRODOTTO'" &
                      " AND UTILIZZATOINGRIGLIA<>'true'" &
                      " ORDER BY ORDINE"
                Cmd = New OdbcCommand(SQL, DBdata, DBdataTran)
                Cmd.Parameters.AddWithValue("DITTA", If(DittaOrigine, ""))
                DAG = New OdbcDataAdapter(Cmd)
                DAG.Fill(ConfCodici)
            End If

            Dim CodStatico As String = ""
            Dim ElencoIndici As New SortedList(Of Integer, String)
            Dim CodPadre As String = ""
            Dim CodAlfa As String = ""

            ' Rows arrive sorted by ORDINE, which fixes the order of the segments. A row with
            ' ORDINE 0 is skipped, and a non-numeric ORDINE throws, ending the build with "".
            For Each rwC As DataRow In ConfCodici.Rows
                Select Case Integer.Parse(rwC("ORDINE") & "")
                    Case 0
                        Continue For
                End Select

                ' The type is compared in upper case, so "se" and "SE" behave the same.
                Select Case rwC("TIPO").ToString.ToUpper
                    Case "SE"
                        ' An SE row sets the separator from VALORI, trimmed. The separator stays
                        ' in force for all later rows.
                        CodPadre = rwC("VALORI").ToString.Trim
                    Case "N", "SN"
                        ' For N and SN rows, a counter is read in the chosen group for the origin
                        ' company. A non-zero ANNO is passed as the year, while 0 is sent as -1. A
                        ' non-blank ELEMENTI is passed as an extra selector, while a blank one is
                        ' sent as "".
                        Dim Numero As Integer = 0
                        If (rwC("ELEMENTI") & "").trim <> "" Then
                            If Integer.Parse(rwC("ANNO")) <> 0 Then
                                Numero = Utility.GetNextNumber(DBdata, DBdataTran, Gruppo, DittaOrigine, True, True, Integer.Parse(rwC("ANNO")), rwC("ELEMENTI"), rwC("DESCRIZIONE"))
                            Else
                                Numero = Utility.GetNextNumber(DBdata, DBdataTran, Gruppo, DittaOrigine, True, True, -1, rwC("ELEMENTI"), rwC("DESCRIZIONE"))
                            End If
                        Else
                            If Integer.Parse(rwC("ANNO")) <> 0 Then
                                Numero = Utility.GetNextNumber(DBdata, DBdataTran, Gruppo, DittaOrigine, True, True, Integer.Parse(rwC("ANNO")), "", rwC("DESCRIZIONE"))
                            Else
                                Numero = Utility.GetNextNumber(DBdata, DBdataTran, Gruppo, DittaOrigine, True, True, -1, "", rwC("DESCRIZIONE"))
                            End If
                        End If

                        ' A counter that is not positive stops the build. The value is then
                        ' written back with the same group, company, year and ELEMENTI choice used
                        ' to read it, on the caller's connection and transaction. A False result
                        ' from that write also stops the build.
                        If Numero <= 0 Then Throw New Exception("er_RecuperaContatore")
                        If (rwC("ELEMENTI") & "").trim <> "" Then
                            If Integer.Parse(rwC("ANNO")) <> 0 Then
                                If Not Utility.SetNextNumber(DBdata, DBdataTran, Gruppo, Numero, DittaOrigine, Integer.Parse(rwC("ANNO")), rwC("ELEMENTI")) Then Throw New Exception("er_SetNextNumber_" & Gruppo)
                            Else
                                If Not Utility.SetNextNumber(DBdata, DBdataTran, Gruppo, Numero, DittaOrigine, -1, rwC("ELEMENTI")) Then Throw New Exception("er_SetNextNumber_" & Gruppo)
                            End If
                        Else
                            If Integer.Parse(rwC("ANNO")) <> 0 Then
                                If Not Utility.SetNextNumber(DBdata, DBdataTran, Gruppo, Numero, DittaOrigine, Integer.Parse(rwC("ANNO")), "") Then Throw New Exception("er_SetNextNumber_" & Gruppo)
                            Else
                                If Not Utility.SetNextNumber(DBdata, DBdataTran, Gruppo, Numero, DittaOrigine, -1, "") Then Throw New Exception("er_SetNextNumber_" & Gruppo)
                            End If
                        End If

                        ' With a fixed length the number is zero-padded to LUNGHEZZA, so 42 with
                        ' length 6 gives "000042". Otherwise the plain number is used.
                        If (rwC("LUNGHEZZAFISSA") & "").trim <> "" AndAlso Boolean.Parse(rwC("LUNGHEZZAFISSA") & "") Then
                            CodAlfa = Numero.ToString.PadLeft(rwC("LUNGHEZZA"), "0")
                        Else
                            CodAlfa = Numero.ToString
                        End If

                    Case "NM"

                    Case "V"
                        ' A V row contributes its VALORI text as a literal segment.
                        CodAlfa = rwC("VALORI")
                    Case Else
                        ' For other types, the segment is looked up in ElencoIndici by this row's
                        ' ORDINE. When LUNGHEZZAFISSA is "true", a mismatch between the trimmed
                        ' value's length and LUNGHEZZA makes the method return "" at once.
                        If (rwC("LUNGHEZZAFISSA") & "").ToString.Trim.ToLower = "true" Then
                            If rwC("TIPO") = "I" Then
                                CodAlfa = (If(ElencoIndici.Item(rwC("ORDINE")), "").Trim.PadLeft(CInt(rwC("LUNGHEZZA")), "0"))
                            Else
                                CodAlfa = (If(ElencoIndici.Item(rwC("ORDINE")), "").Trim)
                            End If
                            If (If(ElencoIndici.Item(rwC("ORDINE")), "").Trim).ToString.Length <> Integer.Parse(rwC("LUNGHEZZA")) Then
                                CodStatico = "at_lunghezzacodice"
                                Return ""
                            End If
                        Else
                            CodAlfa = (If(ElencoIndici.Item(rwC("ORDINE")), "").Trim)
                        End If
                End Select

                ' The separator goes in only when code already exists and a separator is set, so
                ' it never leads the code. With "-" as separator, code "AB" and segment "42", the
                ' result is "AB-42".
                If (If(StrCodice, "")).Trim <> "" AndAlso (If(CodPadre, "")).Trim <> "" Then
                    StrCodice &= (If(CodPadre, "")).Trim
                End If
                StrCodice &= (If(CodAlfa, "")).Trim
            Next

            ' The code is returned as built. An empty result means an exception, a length mismatch
            ' or no usable rows.
            Return StrCodice
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Trasforma un ticket in task, eliminando il riferimento al ticket padre
    ''' </summary>
    ''' <param name="Chiave">ID del ticket</param>
    ''' <param name="ChiavePadre">Padre attuale</param>
    Public Function TrasformaInTask(ByVal Chiave As String, ChiavePadre As String) As Boolean
        ' Owns its own connection and transaction for the whole operation, so the origin update
        ' and the scheduling cleanup succeed or fail together.
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' Any False result from the inner overload is turned into an exception so that the
            ' Catch rolls back.
            If Not TrasformaInTask(DBdata, DBdataTran, Chiave, ChiavePadre) Then Throw New Exception("er_TrasformaInTask_" & Chiave)

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' The transaction is Nothing when Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection whatever the outcome, including after a rollback.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Trasforma un ticket in task, eliminando il riferimento al ticket padre
    ''' </summary>
    ''' <param name="DBdata">DB di riferimento</param>
    ''' <param name="DBdataTran">Transazione di riferimento</param>
    ''' <param name="Chiave">ID del ticket</param>
    ''' <param name="ChiavePadre">Padre attuale</param>
    Public Function TrasformaInTask(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As String, ChiavePadre As String) As Boolean
        Try
            ' Sets TICKETORIGINE to ChiavePadre. Both keys go through CInt before they are
            ' concatenated into the SQL, so a non-numeric key throws before the command is built.
            Dim SQL As String = "UPDATE dt_ticket SET"
            SQL &= " PWDATA=CURRENT_TIMESTAMP,"
            SQL &= " PWUTENTE=?,"
            SQL &= " PWPROGRAMMA=?,"
            SQL &= " TICKETORIGINE=" & CInt(ChiavePadre)
            SQL &= " WHERE CHIAVE=" & CInt(Chiave)

            ' With UsaDittaNuovo, only rows of the current company or rows with an empty DITTA are
            ' updated. The ODBC placeholders are positional, so the parameters must be added in
            ' the order PWUTENTE, PWPROGRAMMA, DITTA.
            If UsaDittaNuovo Then SQL &= " AND (DITTA=? OR DITTA='')"

            Dim Cmd As New OdbcCommand
            ' A Nothing transaction is accepted here, and the update then runs outside any
            ' transaction.
            If DBdataTran Is Nothing Then
                Cmd = New OdbcCommand(SQL, DBdata)
            Else
                Cmd = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            Cmd.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            Cmd.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            If UsaDittaNuovo Then Cmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            ' Exactly one row must change. A missing ticket, or one that belongs to another
            ' company, gives 0 and fails the call.
            If Cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_update_dt_ticket_" & Chiave)

            ' The ticket's tree is removed from scheduling on the same transaction. If this fails,
            ' the method returns False while the update is still pending in the caller's
            ' transaction.
            If Not EliminaAlberoTicketDaSchedulazione(DBdata, DBdataTran, CInt(Chiave)) Then Throw New Exception("er_EliminaAlberoTicketDaSchedulazione_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the ticket key on success and -1 on any failure, after rolling back the transaction
    ''' it opened.
    ''' </summary>
    Public Function CambiaOrdineCompletamentoTicket(Chiave As String, Livello As Integer) As Integer
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            Dim Esito As Integer = CambiaOrdineCompletamentoTicket(DBdata, DBdataTran, Chiave, Livello)
            ' The inner overload returns -1 on failure, and a key of 0 would also be treated as
            ' failure here.
            If Esito <= 0 Then Throw New Exception("er_CambiaOrdineCompletamentoTicket_" & Chiave)

            DBdataTran.Commit()
            DBdata.Close()
            Return Esito
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function CambiaOrdineCompletamentoTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As String, Livello As Integer) As Integer
        Try
            ' The ticket is loaded first, both to confirm it exists and to read its current list
            ' of involved users.
            Dim rwT As Ticket = RecuperaTicket(DBdata, DBdataTran, CInt(Chiave))
            If Not rwT.Chiave > 0 Then Throw New Exception("er_RecuperaTicket_" & Chiave)

            Dim UtentiCoinvolti As String = rwT.UtentiCoinvolti
            ' The current user is appended only if not already in the comma-separated list. The
            ' match is exact and case-sensitive: with "U1,U2" and user U3, the list becomes
            ' "U1,U2,U3".
            If Array.IndexOf(UtentiCoinvolti.Split(","c), Login.Utente) < 0 Then UtentiCoinvolti &= "," & Login.Utente

            Dim SQL As String = "UPDATE dt_ticket SET"
            SQL &= " PWDATA=CURRENT_TIMESTAMP,"
            SQL &= " PWUTENTE=?,"
            SQL &= " PWPROGRAMMA=?,"
            SQL &= " UTENTICOINVOLTI=?,"
            ' Livello is an Integer, so it is written into the SQL as a number.
            SQL &= " ORDINECOMPLETAMENTO=" & Livello
            SQL &= " WHERE CHIAVE=" & CInt(Chiave)

            ' Unlike TrasformaInTask, this filter also accepts rows whose DITTA is NULL.
            If UsaDittaNuovo Then SQL &= " AND (DITTA IS NULL OR DITTA = '' OR DITTA=?)"

            Dim Cmd As New OdbcCommand(SQL, DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            Cmd.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            Cmd.Parameters.AddWithValue("UTENTICOINVOLTI", If(UtentiCoinvolti, ""))
            If UsaDittaNuovo Then Cmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            ' Zero or several changed rows both count as failure.
            If Cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_UPDATE dt_ticket " & Chiave)

            ' The ticket key is returned as the success value, which is why the outer overload
            ' treats values of 0 or less as errors.
            Return CInt(Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Verifica se il ticket esiste e se contiene già l'utente tra quelli coinvolti. Se non li contiene, gli utenti vengono aggiunti. Viene aggiornato lo stato del ticket e assegnato alla risorsa in carico per la gestione
    ''' </summary>
    ''' <param name="Chiave">Chiave del ticket</param>
    ''' <param name="Utente">Risorsa in carico per la gestione del ticket</param>
    ''' <param name="Gruppo">Gruppo di riferimento per il ticket. Viene usato come gruppo quando è stato preso in carico</param>
    ''' <param name="UtentiDaCoinvolgere">Altri utenti da coinvolgere</param>
    Public Function AssegnaTicket(Chiave As String, Utente As String, Gruppo As String, UtentiDaCoinvolgere As String, StatoTicket As StatoPrj) As Boolean
        ' Uses two connections: the company database with a transaction, and the master database
        ' (Login.DBString) without one. A rollback therefore undoes only the company-side changes.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Dim DBMaster As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            DBMaster.ConnectionString = Login.DBString
            DBMaster.Open()

            ' Delegates to the overload that also takes the master connection, and turns its False
            ' result into an exception so that the company transaction is rolled back.
            If Not AssegnaTicket(DBdata, DBdataTran, DBMaster, Chiave, Utente, Gruppo, UtentiDaCoinvolgere, StatoTicket) Then Throw New Exception("er_AssegnaTicket_" & Chiave)
            ' The master connection is closed before the commit because it is not part of the
            ' transaction.
            DBMaster.Close()

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' Rollback covers only DBdata. Anything already written through DBMaster stays in
            ' place.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBMaster.State <> ConnectionState.Closed Then DBMaster.Close()
        End Try
    End Function

    ''' <summary>
    ''' Verifica se il ticket esiste e se contiene già l'utente tra quelli coinvolti. Se non li contiene, gli utenti vengono aggiunti. Viene aggiornato lo stato del ticket e assegnato alla risorsa in carico per la gestione
    ''' </summary>
    ''' <param name="DBdata">DB data</param>
    ''' <param name="DBdataTran">Transazione data</param>
    ''' <param name="Chiave">Chiave del ticket</param>
    ''' <param name="Utente">Risorsa in carico per la gestione del ticket</param>
    ''' <param name="Gruppo">Gruppo di riferimento per il ticket. Viene usato come gruppo quando è stato preso in carico</param>
    ''' <param name="UtentiDaCoinvolgere">Altri utenti da coinvolgere</param>
    Public Function AssegnaTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As String, Optional Utente As String = "", Optional Gruppo As String = "", Optional UtentiDaCoinvolgere As String = "", Optional StatoTicket As StatoPrj = Nothing) As Boolean
        ' For callers that already hold a company transaction: only a master connection is opened,
        ' and it lasts just for this call. Commit or rollback is left to the caller.
        Dim DBMaster As New OdbcConnection

        Try
            DBMaster.ConnectionString = Login.DBString
            DBMaster.Open()

            If Not AssegnaTicket(DBdata, DBdataTran, DBMaster, Chiave, Utente, Gruppo, UtentiDaCoinvolgere, StatoTicket) Then Throw New Exception("er_AssegnaTicket_" & Chiave)
            DBMaster.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the master connection even when the inner call threw, so it never outlives
            ' this method.
            If DBMaster.State <> ConnectionState.Closed Then DBMaster.Close()
        End Try
    End Function

End Class
