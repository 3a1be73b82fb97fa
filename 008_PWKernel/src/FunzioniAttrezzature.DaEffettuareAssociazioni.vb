' Records equipment maintenance controls that are due and reads the associations between equipment
' and final codes, all through ODBC against the company database. Each operation is layered: a
' public overload opens its own connection, plus a transaction for writes, and calls the overload
' that takes a connection and transaction. That overload never throws; it logs the exception with
' the current user and returns -1, False or Nothing. The outer write overloads turn those values
' back into an exception so that their Catch rolls the transaction back, and every outer overload
' closes the connection in Finally. Inserting a due control also updates the equipment state and
' can create and assign a ticket on the same transaction, while deleting one also removes its
' linked tickets. Association reads map every result row through one shared row-to-structure
' helper.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAttrezzature

#Region "Gestione Piano Controlli Manutenzione"
    ''' <summary>
    ''' Inserisce la riga di Manutenzione da Effettuare
    ''' Ritorna Chiave Inserita
    ''' </summary>
    ''' <param name="ChiavePianoControllo">Chiave della riga del Piano Controlli dalla quale è creato l'inserimento</param>
    ''' <param name="CodiceProdotto">Codice Attrezzatura</param>
    ''' <param name="TipoContrManuten">Tipo Controllo Manutenzione</param>
    ''' <param name="Descrizione">Descrizione</param>
    ''' <param name="DataInizio">Data Inizio</param>
    ''' <param name="DipendenteInizio">Dipendente Inizio</param>
    ''' <param name="NewStatoAttrezzatura">Nuovo stato che dovrà avere l'Attrezzatura</param>
    ''' <param name="NewUtilizzoBloccato">Nuovo flag utilizzo bloccato dell'Attrezzatura</param>
    ''' <param name="InserisciTicket">Inserisci Ticket in automatico</param>
    ''' <returns></returns>
    Public Function InserisciContrManutenDaEffettuare(ChiavePianoControllo As Integer, CodiceProdotto As String, TipoContrManuten As TipoContrManutenAttrezzatura, _
                                                      Descrizione As String, DataInizio As Integer, DipendenteInizio As String, _
                                                      NewStatoAttrezzatura As StatoAttrezzatura, NewUtilizzoBloccato As Boolean, InserisciTicket As Boolean, _
                                                      ChiaveOrdineProduzione As Integer) As Integer
        Dim DBdata As New OdbcConnection
        ' Starts as Nothing so the Catch can tell whether BeginTransaction was reached; if Open
        ' fails there is nothing to roll back.
        Dim DBdataTran As OdbcTransaction = Nothing


        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' The insert, the equipment state update and the optional ticket all run on this one
            ' transaction, so they are committed or rolled back together.
            DBdataTran = DBdata.BeginTransaction

            ' The inner overload reports failure by returning -1 instead of throwing, so its
            ' result must be checked before committing.
            Dim ChiaveInserita As Integer = InserisciContrManutenDaEffettuare(DBdata, DBdataTran, ChiavePianoControllo, _
                                                                              CodiceProdotto, TipoContrManuten, _
                                                                              Descrizione, DataInizio, DipendenteInizio, _
                                                                              NewStatoAttrezzatura, NewUtilizzoBloccato, InserisciTicket, ChiaveOrdineProduzione)

            ' Any non-positive key is raised as an exception so that control reaches the Catch and
            ' the transaction is rolled back; a success returns the new key, for example 42.
            If ChiaveInserita <= 0 Then
                Throw New Exception("er_InserisciContrManutenAttrezzatura")
            End If

            DBdataTran.Commit()
            ' Closing here on success is safe to repeat because the Finally block closes only a
            ' connection that is not already Closed.
            DBdata.Close()

            Return ChiaveInserita

        Catch ex As Exception

            ' Rollback undoes the inserted row, the state change and any ticket, because all of
            ' them used this transaction.
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)

            ' The error is already logged, so callers only have to test for -1.
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Inserisce la riga di Manutenzione da Effettuare
    ''' Ritorna Chiave Inserita
    ''' </summary>
    ''' <param name="DBdata">Riferimento DB dati</param>
    ''' <param name="DBdataTran">Riferimento Transazione DB</param>
    ''' <param name="ChiavePianoControllo">Chiave della riga del Piano Controlli dalla quale è creato l'inserimento</param>
    ''' <param name="CodiceProdotto">Codice Attrezzatura</param>
    ''' <param name="TipoContrManuten">Tipo Controllo Manutenzione</param>
    ''' <param name="Descrizione">Descrizione</param>
    ''' <param name="Data">Data Inizio</param>
    ''' <param name="Dipendente">Dipendente Inizio</param>
    ''' <param name="NewStatoAttrezzatura">Nuovo stato che dovrà avere l'Attrezzatura</param>
    ''' <param name="NewUtilizzoBloccato">Nuovo flag utilizzo bloccato dell'Attrezzatura</param>
    ''' <param name="InserisciTicket">Inserisci Ticket in automatico</param>
    ''' <returns></returns>
    Public Function InserisciContrManutenDaEffettuare(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                      ChiavePianoControllo As Integer, CodiceProdotto As String, TipoContrManuten As TipoContrManutenAttrezzatura,
                                                      Descrizione As String, Data As Integer, Dipendente As String,
                                                      NewStatoAttrezzatura As StatoAttrezzatura, NewUtilizzoBloccato As Boolean, InserisciTicket As Boolean,
                                                      ChiaveOrdineProduzione As Integer) As Integer

        ' Works inside the caller's transaction and neither commits nor rolls back; on any failure
        ' it logs and returns -1, and the owner of the transaction must undo the partial work.
        Try
            'recupero l'attrezzatura
            Dim StrutturaAttrezzatura As Attrezzatura = RecuperaAttrezzatura(DBdata, DBdataTran, CodiceProdotto)

            ' The equipment must exist before anything is written; a null or blank code in the
            ' returned structure is taken to mean that it was not found.
            If (If(StrutturaAttrezzatura.CodiceProdotto, "")).Trim = "" Then
                Throw New Exception("er_RecuperaAttrezzatura")
            End If

            'CALCOLO NUOVA CHIAVE
            Dim NuovaChiave As Integer = 1
            Dim sSQL As String
            ' The new key is the highest existing key plus one: MAX = 41 gives 42. On an empty
            ' table MAX yields NULL, the concatenation with "" gives an empty string, and the key
            ' stays at 1.
            sSQL = "SELECT MAX(CHIAVE) FROM dt_attr_comandaeff"
            Dim MyCommand As New OdbcCommand(sSQL, DBdata, DBdataTran)
            Dim ChiaveMassima As String = MyCommand.ExecuteScalar & ""
            If ChiaveMassima <> "" Then
                NuovaChiave = Integer.Parse(ChiaveMassima) + 1
            End If

            '---------------------------------------------
            sSQL = "INSERT INTO dt_attr_comandaeff (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            ' The bookkeeping columns (INUSE, USERINUSE, PRGINUSE, PWPROGRAMMA) and STATO are
            ' written empty or zero, with the current user and company, and CHIAVETICKET starts at
            ' 0.
            sSQL &= "CHIAVE,CHIAVEPIANOCONTRMANUTEN,CODICEPRODOTTO,TIPOCONTRMANUTEN,DESCRIZIONE,DATA,DIPENDENTE,CHIAVETICKET)"
            sSQL &= " VALUES(0,'','','" & Login.Utente & "','','" & Login.Azienda & "','',"
            sSQL &= NuovaChiave & ","
            sSQL &= ChiavePianoControllo & ","
            ' Text values go through Utility.ValidateString, and a null description or employee is
            ' written as an empty string.
            sSQL &= "'" & Utility.ValidateString(CodiceProdotto) & "',"
            ' The enum is concatenated as its underlying number, because VB converts an enum to
            ' String through its integer value.
            sSQL &= TipoContrManuten & ","
            sSQL &= "'" & Utility.ValidateString(If(Descrizione, "")) & "',"
            ' Data is an Integer date, so it is written unquoted like the other numeric columns.
            sSQL &= Data & ","
            sSQL &= "'" & Utility.ValidateString(If(Dipendente, "")) & "',"
            sSQL &= "0"
            sSQL &= ")"

            Dim MyCmd As New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' Exactly one affected row is required; any other count aborts the insertion.
            If MyCmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciContrManutenDaEffettuare")
            End If
            '----------------------------------------------------------------------------------

            'Imposto lo stato dell'attrezzatura (questa funzione non deve mai fare il logrecord)
            If Not AggiornaStatoAttrezzatura(DBdata, DBdataTran, StrutturaAttrezzatura.CodiceProdotto, NewStatoAttrezzatura, NewUtilizzoBloccato) Then
                ' The state update shares the transaction, so its failure makes the caller roll
                ' back the row that was just inserted.
                Throw New Exception("er_AggiornaStatoAttrezzatura")
            End If

            ' When no ticket is requested, the insertion ends here and returns the new key.
            If InserisciTicket Then
                Dim UsaDitta As Boolean = True
                Dim Generali As Dictionary(Of String, String) = Utility.GetParameters("GestioneTicket")
                ' USADITTA in the GestioneTicket parameters defaults to True when it is absent or
                ' empty; any other text goes through Boolean.Parse, so a value that is not a
                ' boolean throws and aborts the whole insertion.
                If Generali.ContainsKey("USADITTA") AndAlso Generali("USADITTA") <> "" Then
                    UsaDitta = Boolean.Parse(Generali("USADITTA"))
                End If

                Dim _FunzioniTicket As New FunzioniTicket(Login, UsaDitta)

                ' The ticket settings are looked up for the maintenance-control function with
                ' empty filter values and priority left unchanged.
                Dim Impostazione As FunzioniTicket.ImpostazioneTicket = _
                    _FunzioniTicket.RecuperaImpostazioneTicketDaFunzione(DBdata, DBdataTran, FunzioniTicket.FunzioneImpostazione.ControlloManutenzione, "", "", "", "", "", FunzioniTicket.Priorita.NonVariare)
                ' A ticket is created only for a settings row with a positive key that is flagged
                ' active; otherwise the insertion still succeeds without a ticket.
                If Impostazione.Chiave > 0 AndAlso Impostazione.Attivo Then

                    Dim CodiceTicket As String = ""

                    'Calcolo dei Numeri Interni (cerco prima un contatore specifico
                    Dim Contatore As String = "TICKET"
                    Dim _PWCommerceWeb As New FunzioniPegasoWeb(Login)
                    ' A TICKET counter configured for the settings' ticket type is searched first;
                    ' if none exists, the generic TICKET counter is used.
                    Dim Numeratore As ArrayList = _PWCommerceWeb.recuperaConfCodici(Contatore, Impostazione.Tipo)
                    If Numeratore.Count <= 0 Then
                        Numeratore = _PWCommerceWeb.recuperaConfCodici(Contatore)
                    End If

                    ' The ticket code is numbered from the chosen counter for the current calendar
                    ' year.
                    CodiceTicket = _PWCommerceWeb.calcolaNumDoc_Contatore(DBdata, Nothing, Numeratore, DateTime.Now.Year, True)

                    ' A Nothing code skips ticket creation without failing the insertion.
                    If Not CodiceTicket Is Nothing Then
                        Dim _FunzioniOrdiniProduzione As New FunzioniOrdiniProduzione(Login)
                        ' The production order is read even when its key is 0, so that Reparto can
                        ' be taken from the returned structure in every case.
                        Dim StrutturaOrdineProduzione As FunzioniOrdiniProduzione.OrdineProduzione = _
                            _FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBdata, DBdataTran, ChiaveOrdineProduzione, _
                                                                                   False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)

                        Dim NumeroOrdinePadre As String = ""
                        ' Only a found order, one with a positive key, supplies its number for the
                        ' %DT_ORDPRZ% placeholder; otherwise the placeholder is replaced with an
                        ' empty string.
                        If StrutturaOrdineProduzione.Chiave > 0 Then
                            NumeroOrdinePadre = StrutturaOrdineProduzione.NumeroOrdine
                        End If

                        'Sostituzione Standard
                        Dim Reparto As String = StrutturaOrdineProduzione.Reparto
                        ' Placeholders are replaced in the configured subject: %DT_CDPROD% becomes
                        ' the equipment code, %DT_ORDPRZ% the order number and %DT_DSCCTR% the
                        ' description, while %DT_DSCANA% and %DT_DTCOOR% are cleared. For example,
                        ' "Controllo %DT_CDPROD% ord. %DT_ORDPRZ%" with code ATT01 and order 123
                        ' becomes "Controllo ATT01 ord. 123".
                        Dim Oggetto As String = Impostazione.Oggetto.Replace("%DT_CDPROD%", CodiceProdotto).Replace("%DT_DSCANA%", "").Replace("%DT_ORDPRZ%", NumeroOrdinePadre).Replace("%DT_DTCOOR%", "").Replace("%DT_DSCCTR%", Descrizione)
                        ' The ticket body receives the same substitutions as the subject.
                        Dim Descrizione_Sostit As String = Impostazione.Descrizione.Replace("%DT_CDPROD%", CodiceProdotto).Replace("%DT_DSCANA%", "").Replace("%DT_ORDPRZ%", NumeroOrdinePadre).Replace("%DT_DTCOOR%", "").Replace("%DT_DSCCTR%", Descrizione)


                        Dim StrutturaTipologia As FunzioniTicket.Tipologia = _FunzioniTicket.RecuperaTipologia(DBdata, DBdataTran, Impostazione.Tipo)
                        ' The ticket type from the settings must exist, because its TipoAvanz is
                        ' passed to InserisciTicket; a missing type aborts the insertion and puts
                        ' the type in the message.
                        If String.IsNullOrWhiteSpace(StrutturaTipologia.Codice) Then
                            Throw New Exception("er_RecuperaTipologia_" & Impostazione.Tipo)
                        End If

                        Dim ChiaveTicket As Integer = _FunzioniTicket.InserisciTicket(DBdata, DBdataTran, CodiceTicket, Impostazione.Priorita,
                                                                                      Impostazione.Argomento, Impostazione.Tipo, Oggetto, Descrizione_Sostit, "",
                                                                                      "", CodiceProdotto, 0, Reparto, NuovaChiave, False, 0, 0, 0, 0, 0, 0, "",
                                                                                      FunzioniTicket.Ricorsivo.Nessuno, 0, 0, 0, False, False, StrutturaTipologia.TipoAvanz)
                        ' A non-positive ticket key aborts everything, including the maintenance
                        ' row, once the caller rolls back.
                        If ChiaveTicket <= 0 Then
                            Throw New Exception("Er_InserisciTicket")
                        End If

                        ' An assigned group takes precedence over an assigned user; when both are
                        ' empty the ticket stays unassigned. Either assignment sets the default
                        ' waiting state for the ticket's topic and type.
                        If Impostazione.GruppoAssegnato <> "" Then
                            If Not _FunzioniTicket.AssegnaTicket(DBdata, DBdataTran, ChiaveTicket, , Impostazione.GruppoAssegnato, , _FunzioniTicket.StatoDefInAttesa(Impostazione.Argomento, Impostazione.Tipo)) Then
                                Throw New Exception("er_AssegnaTicket_" & ChiaveTicket)
                            End If
                        ElseIf Impostazione.UtenteAssegnato <> "" Then
                            If Not _FunzioniTicket.AssegnaTicket(DBdata, DBdataTran, ChiaveTicket, Impostazione.UtenteAssegnato, , , _FunzioniTicket.StatoDefInAttesa(Impostazione.Argomento, Impostazione.Tipo)) Then
                                Throw New Exception("er_AssegnaTicket_" & ChiaveTicket)
                            End If
                        End If
                    End If
                End If
            End If


            ' The computed key is returned whether or not a ticket was created.
            Return NuovaChiave


        Catch ex As Exception
            ' There is no rollback here, because the transaction belongs to the caller.
            Utility.LogRecord(ex, Login.Utente)

            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Elimina una riga di Manutenzione da Effettuare
    ''' True=OK
    ''' </summary>
    ''' <param name="Chiave"></param>
    ''' <returns></returns>
    Public Function EliminaContrManutenDaEffettuare(Chiave As Integer) As Boolean
        ' This is the self-contained delete: it opens a connection and a transaction, so the row
        ' and its tickets are removed together or not at all.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing


        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction
            ' The inner overload returns False instead of throwing, so the result is raised as an
            ' exception here so that the rollback runs.
            If Not EliminaContrManutenDaEffettuare(DBdata, DBdataTran, Chiave) Then
                Throw New Exception("er_EliminaContrManutenDaEffettuare")
            End If


            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            ' The rollback restores both the maintenance row and its tickets when either step
            ' failed.
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)

            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Elimina una riga di Manutenzione da Effettuare e i ticket collegati
    ''' True=OK
    ''' </summary>
    ''' <param name="DBdata">Riferimento DBdata</param>
    ''' <param name="DBdataTran">Riferimento Transaction DB</param>
    ''' <param name="Chiave"></param>
    ''' <returns></returns>
    Public Function EliminaContrManutenDaEffettuare(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As Boolean

        Try

            'elimino la riga di Manutenzione da Effettuare
            Dim sWhere As New System.Collections.Specialized.StringCollection
            ' The row is matched only by CHIAVE; no company or STATO filter is applied.
            sWhere.Add("CHIAVE=" & Chiave)

            ' More than one deleted row, or the error value -1, is treated as an error. A key that
            ' matches no row passes, and the linked tickets are still deleted.
            Dim Righe As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_attr_comandaeff", sWhere)
            If Righe > 1 OrElse Righe < 0 Then
                Throw New Exception("er_DeleteRecord")
            End If

            ' USADITTA is resolved in the same way as in the insertion: it defaults to True, and a
            ' value that does not parse as a boolean throws.
            Dim UsaDitta As Boolean = True
            Dim Generali As Dictionary(Of String, String) = Utility.GetParameters("GestioneTicket")
            If Generali.ContainsKey("USADITTA") AndAlso Generali("USADITTA") <> "" Then
                UsaDitta = Boolean.Parse(Generali("USADITTA"))
            End If

            Dim _FunzioniTicket As New FunzioniTicket(Login, UsaDitta)

            ' The tickets linked to this maintenance key are deleted on the same transaction; a
            ' failure returns False so that the outer overload also undoes the row deletion.
            If Not _FunzioniTicket.EliminaTicketDaControlloManutenzione(DBdata, DBdataTran, Chiave, False) Then
                Throw New Exception("er_EliminaTicketDaControlloManutenzione_KCM" & Chiave)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Recupera la Chiave di testata di Ordine a cui è associata una lavorazione terzista
    ''' </summary>
    ''' <param name="ChiaveOrdineLavEst"></param>
    ''' <param name="ChiaveRigaOrdineLavEst"></param>
    ''' <returns></returns>
    Public Function RecuperaChiaveDaLavorazioneEsterna(ChiaveOrdineLavEst As Integer, ChiaveRigaOrdineLavEst As Integer) As Integer

        ' This is a read only, so the connection is opened without a transaction and closed in
        ' Finally on every path.
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Chiave As Integer
            ' Passing Nothing makes the inner overload build its command without a transaction.
            Dim DBdataTran As OdbcTransaction = Nothing

            Chiave = RecuperaChiaveDaLavorazioneEsterna(DBdata, DBdataTran, ChiaveOrdineLavEst, ChiaveRigaOrdineLavEst)

            DBdata.Close()

            ' The result can be a positive key, 0 when no row matches, or -1 on error.
            Return Chiave

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return -1

        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try


    End Function

    ''' <summary>
    ''' Recupera la Chiave di testata di Ordine a cui è associata una lavorazione terzista
    ''' </summary>
    ''' <param name="ChiaveOrdineLavEst"></param>
    ''' <param name="ChiaveRigaOrdineLavEst"></param>
    ''' <returns></returns>
    Public Function RecuperaChiaveDaLavorazioneEsterna(ByRef DBdata As OdbcConnection, ChiaveOrdineLavEst As Integer, ChiaveRigaOrdineLavEst As Integer) As Integer

        Try
            ' The caller supplies an already open connection, which is left open; Nothing selects
            ' a command without a transaction.
            Return RecuperaChiaveDaLavorazioneEsterna(DBdata, Nothing, ChiaveOrdineLavEst, ChiaveRigaOrdineLavEst)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return -1

        End Try


    End Function

    ''' <summary>
    ''' Recupera la Chiave di testata di Ordine a cui è associata una lavorazione terzista
    ''' </summary>
    ''' <param name="DBdata">DBData</param>
    ''' <param name="DBdataTran">DBDataTran</param>
    ''' <param name="ChiaveOrdineLavEst">Chiave Ordine di Lavorazione</param>
    ''' <param name="ChiaveRigaOrdineLavEst">Chiave Riga Ordine</param>
    ''' <returns></returns>
    Public Function RecuperaChiaveDaLavorazioneEsterna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveOrdineLavEst As Integer, ChiaveRigaOrdineLavEst As Integer) As Integer

        Try
            Dim Chiave As Integer = 0

            Dim sSQL As String

            ' Both keys must match. ExecuteScalar returns only the first column of the first row,
            ' so if several rows match, the key is the one the database returns first.
            sSQL = "SELECT CHIAVE FROM dt_attr_coman WHERE CHIAVEORDINELAVEST=" & ChiaveOrdineLavEst
            sSQL &= " AND CHIAVERIGAORDINELAVEST=" & ChiaveRigaOrdineLavEst

            Dim MyCommand As OdbcCommand = Nothing
            ' The transaction is attached only when one is given, because a command on a
            ' connection with an open transaction must be enlisted in it.
            If DBdataTran Is Nothing Then
                MyCommand = New OdbcCommand(sSQL, DBdata)
            Else
                MyCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If

            Dim oChiave As Object = MyCommand.ExecuteScalar()

            ' Nothing (no row) and DBNull (a NULL column) both leave the result at 0, which is how
            ' "not found" is told apart from the -1 error value.
            If Not oChiave Is Nothing AndAlso Not oChiave Is DBNull.Value Then
                Chiave = Integer.Parse(oChiave)
            End If

            Return Chiave

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return -1

        End Try


    End Function

#End Region


#Region "Gestione Associazioni Attrezzatura"

    ''' <summary>
    ''' Riempie la struttura relativa all'Associazione Attrezzatura (datatable)
    ''' </summary>
    ''' <param name="RigheDati">Oggetto contenente la riga dei dati</param>
    ''' <returns></returns>
    Private Function RiempiStrutturaAssociazioneAttrezzatura(RigheDati As IEnumerator) As AssociazioneAttrezzatura

        ' RigheDati must already be positioned on a row by MoveNext. Columns are read by name, and
        ' a failed conversion is logged and returns Nothing, which the list readers add to their
        ' result like any other entry.
        Try
            Dim Struttura As New AssociazioneAttrezzatura

            Struttura.Chiave = RigheDati.Current("CHIAVE")
            Struttura.CodiceAttrezzatura = RigheDati.Current("CODICEATTREZZATURA")
            Struttura.CodiceFinale = RigheDati.Current("CODICEFINALE")
            Struttura.TipoCodiceAssociazione = RigheDati.Current("TIPOCODICEASSOCIAZIONE")

            Return Struttura

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera l'associazione attrezzatura
    ''' </summary>
    ''' <param name="Chiave">chiave di ricerca</param>
    ''' <returns></returns>
    Public Function RecuperaAssociazioneAttrezzatura(Chiave As Integer) As AssociazioneAttrezzatura
        ' The connection is opened here and always closed in Finally; the read runs without a
        ' transaction.
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DBdataTran As OdbcTransaction = Nothing

            Return RecuperaAssociazioneAttrezzatura(DBdata, DBdataTran, Chiave)


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera l'associazione attrezzatura
    ''' </summary>
    ''' <param name="DBdata">Riferimento DB dati</param>    
    ''' <param name="Chiave">chiave di ricerca</param>
    ''' <returns></returns>
    Public Function RecuperaAssociazioneAttrezzatura(ByRef DBdata As OdbcConnection, Chiave As Integer) As AssociazioneAttrezzatura

        Try
            ' This works on the caller's open connection, which is left open, and passes Nothing
            ' as the transaction.
            Return RecuperaAssociazioneAttrezzatura(DBdata, Nothing, Chiave)


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera l'associazione attrezzatura
    ''' </summary>
    ''' <param name="DBdata">Riferimento DB dati</param>    
    ''' <param name="DBdataTran">Riferimento Transaction DB</param>
    ''' <param name="Chiave">chiave di ricerca</param>
    ''' <returns></returns>
    Public Function RecuperaAssociazioneAttrezzatura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As AssociazioneAttrezzatura

        Try
            ' When no row matches, this empty structure is returned rather than Nothing, so
            ' callers must inspect its fields; Nothing means an error.
            Dim StrutturaAss As New AssociazioneAttrezzatura

            Dim sSQL As String
            ' The lookup is by CHIAVE alone, with no company or STATO filter, unlike the list
            ' readers below.
            sSQL = "SELECT * FROM an_prod_attr_apr WHERE CHIAVE=" & Chiave

            Dim Mycommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Mycommand = New OdbcCommand(sSQL, DBdata)
            Else
                Mycommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If

            Dim MyDA As New OdbcDataAdapter(Mycommand)
            Dim MyDT As New DataTable
            MyDA.Fill(MyDT)

            Dim myEnum As IEnumerator = MyDT.Rows.GetEnumerator()
            ' If several rows matched, each iteration overwrites the structure, so the last row
            ' wins.
            While myEnum.MoveNext()
                StrutturaAss = RiempiStrutturaAssociazioneAttrezzatura(myEnum)
            End While

            Return StrutturaAss
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera la collection delle associazioni dell'attrezzatura
    ''' </summary>
    ''' <param name="CodiceFinale">Codice da cui ricercare</param>
    ''' <param name="TipoCodiceAssociazione">Tipo Codice Associazione</param>
    ''' <returns></returns>
    Public Function RecuperaListaAssociazioniDaCodice(CodiceFinale As String, TipoCodiceAssociazione As TipoCodiceAssociazione) As List(Of AssociazioneAttrezzatura)
        ' The connection is opened for one read without a transaction and closed in Finally even
        ' when the inner call fails.
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DBdataTran As OdbcTransaction = Nothing

            Return RecuperaListaAssociazioniDaCodice(DBdata, DBdataTran, CodiceFinale, TipoCodiceAssociazione)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera la collection delle associazioni dell'attrezzatura
    ''' </summary>
    ''' <param name="DBdata">Riferimento DB Data</param>
    ''' <param name="CodiceFinale">Codice da cui ricercare</param>
    ''' <param name="TipoCodiceAssociazione">Tipo Codice Associazione</param>
    ''' <returns></returns>
    Public Function RecuperaListaAssociazioniDaCodice(ByRef DBdata As OdbcConnection, CodiceFinale As String, TipoCodiceAssociazione As TipoCodiceAssociazione) As List(Of AssociazioneAttrezzatura)

        ' The caller's connection must be open; the transaction is always Nothing in this
        ' overload.
        Try
            Dim DBdataTran As OdbcTransaction = Nothing

            Return RecuperaListaAssociazioniDaCodice(DBdata, DBdataTran, CodiceFinale, TipoCodiceAssociazione)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera la collection delle associazioni dell'attrezzatura
    ''' </summary>
    ''' <param name="DBdata">Riferimento DB Data</param>
    ''' <param name="DBdataTran">Riferimento Transaction db</param>
    ''' <param name="CodiceFinale">Codice da cui ricercare</param>
    ''' <param name="TipoCodiceAssociazione">Tipo Codice Associazione</param>
    ''' <returns></returns>
    Public Function RecuperaListaAssociazioniDaCodice(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, CodiceFinale As String, TipoCodiceAssociazione As TipoCodiceAssociazione) As List(Of AssociazioneAttrezzatura)

        Try
            Dim Coll As New List(Of AssociazioneAttrezzatura)

            Dim sSQL As String

            ' Only active rows are returned, meaning those with a null or empty STATO, that belong
            ' to the current company or to no company.
            sSQL = "SELECT * FROM an_prod_attr_apr WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            ' The association type is always applied as a numeric filter; unlike the search by
            ' equipment, there is no case that returns all types.
            sSQL &= " AND  CODICEFINALE=? AND TIPOCODICEASSOCIAZIONE = " & TipoCodiceAssociazione

            Dim MyCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                MyCommand = New OdbcCommand(sSQL, DBdata)
            Else
                MyCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            ' ODBC binds ? placeholders by position, not by name, so these parameters must be
            ' added in the order DITTA then CODICEFINALE to match the SQL.
            MyCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            ' A null code becomes an empty string and surrounding spaces are trimmed before
            ' matching.
            MyCommand.Parameters.AddWithValue("@CODICEFINALE", (If(CodiceFinale, "")).Trim)


            Dim MyDA As New OdbcDataAdapter(MyCommand)
            Dim MyDT As New DataTable
            MyDA.Fill(MyDT)

            Dim myEnum As IEnumerator = MyDT.Rows.GetEnumerator()
            While myEnum.MoveNext()
                ' Each row is mapped by the shared helper in the order the database returns the
                ' rows.
                Coll.Add(RiempiStrutturaAssociazioneAttrezzatura(myEnum))
            End While

            ' The result is an empty list when nothing matches, and Nothing only when an error was
            ' logged.
            Return Coll
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Recupera la collection delle associazioni dell'attrezzatura
    ''' </summary>
    ''' <param name="CodAttrezzatura">Codice da cui ricercare</param>
    ''' <param name="TipoCodiceAssociazione">Se Non Impostato allora cerca con tutti i tipi</param>
    ''' <returns></returns>
    Public Function RecuperaListaAssociazioniDaAttrezzatura(CodAttrezzatura As String, TipoCodiceAssociazione As TipoCodiceAssociazione) As List(Of AssociazioneAttrezzatura)
        ' The connection is opened for one read without a transaction and closed in Finally on
        ' every path.
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DBdataTran As OdbcTransaction = Nothing

            Return RecuperaListaAssociazioniDaAttrezzatura(DBdata, DBdataTran, CodAttrezzatura, TipoCodiceAssociazione)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera la collection delle associazioni dell'attrezzatura
    ''' </summary>
    ''' <param name="DBdata">Riferimento DB Data</param>
    ''' <param name="CodAttrezzatura">Codice da cui ricercare</param>
    ''' <param name="TipoCodiceAssociazione">Se Non Impostato allora cerca con tutti i tipi</param>
    ''' <returns></returns>
    Public Function RecuperaListaAssociazioniDaAttrezzatura(ByRef DBdata As OdbcConnection, CodAttrezzatura As String, TipoCodiceAssociazione As TipoCodiceAssociazione) As List(Of AssociazioneAttrezzatura)

        ' The caller's open connection is used and left open; the transaction is always Nothing
        ' here.
        Try
            Dim DBdataTran As OdbcTransaction = Nothing

            Return RecuperaListaAssociazioniDaAttrezzatura(DBdata, DBdataTran, CodAttrezzatura, TipoCodiceAssociazione)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera la collection delle associazioni dell'attrezzatura
    ''' </summary>
    ''' <param name="DBdata">Riferimento DB Data</param>
    ''' <param name="DBdataTran">Riferimento Transaction db</param>
    ''' <param name="CodAttrezzatura">Codice da cui ricercare</param>
    ''' <param name="TipoCodiceAssociazione">Se Non Impostato allora cerca con tutti i tipi</param>
    ''' <returns></returns>
    Public Function RecuperaListaAssociazioniDaAttrezzatura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, CodAttrezzatura As String, TipoCodiceAssociazione As TipoCodiceAssociazione) As List(Of AssociazioneAttrezzatura)

        Try
            Dim Coll As New List(Of AssociazioneAttrezzatura)

            Dim sSQL As String

            ' The filters on company and STATO are the same as in the search by final code, but
            ' rows are matched on CODICEATTREZZATURA.
            sSQL = "SELECT * FROM an_prod_attr_apr WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            sSQL &= " AND  CODICEATTREZZATURA=?"
            ' NonImpostato drops the type condition, so associations of all types are returned;
            ' any other value is added as its numeric value.
            If TipoCodiceAssociazione <> PWKernel.FunzioniAttrezzature.TipoCodiceAssociazione.NonImpostato Then
                sSQL &= " AND TIPOCODICEASSOCIAZIONE = " & TipoCodiceAssociazione
            End If

            Dim MyCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                MyCommand = New OdbcCommand(sSQL, DBdata)
            Else
                MyCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            ' The positional order DITTA then CODICEATTREZZATURA must match the ? placeholders in
            ' the SQL; the equipment code is trimmed and null becomes an empty string.
            MyCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            MyCommand.Parameters.AddWithValue("@CODICEATTREZZATURA", (If(CodAttrezzatura, "")).Trim)


            Dim MyDA As New OdbcDataAdapter(MyCommand)
            Dim MyDT As New DataTable
            MyDA.Fill(MyDT)

            Dim myEnum As IEnumerator = MyDT.Rows.GetEnumerator()
            ' Each row is mapped by the shared helper; an empty list means no match, and Nothing
            ' means a logged error.
            While myEnum.MoveNext()
                Coll.Add(RiempiStrutturaAssociazioneAttrezzatura(myEnum))
            End While

            Return Coll
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera la collection delle attrezzature associate a un codice finito
    ''' </summary>
    ''' <param name="CodiceProdottoFinale">Codice da cui ricercare</param>
    ''' <param name="TipoCodiceAssociazione">Se Non Impostato allora cerca con tutti i tipi</param>
    ''' <returns></returns>
    Public Function RecuperaAttrezzatureDaCodiceFinale(CodiceProdottoFinale As String, TipoCodiceAssociazione As TipoCodiceAssociazione) As List(Of Attrezzatura)
        ' This opens its own connection and delegates to the overload that takes a connection and
        ' transaction, passing Nothing as the transaction; errors are logged and return Nothing,
        ' and Finally closes the connection.
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DBdataTran As OdbcTransaction = Nothing

            Return RecuperaAttrezzatureDaCodiceFinale(DBdata, DBdataTran, CodiceProdottoFinale, TipoCodiceAssociazione)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function



#End Region

End Class
