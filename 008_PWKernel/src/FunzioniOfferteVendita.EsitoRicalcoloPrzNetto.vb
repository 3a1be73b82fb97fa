' Updates sales-offer headers with a new outcome or with preparation data, rewrites row product
' descriptions when the computed text differs, and reads the net-price recalculation history
' stored per offer row. Public overloads without a connection open one from Login.DBAziendaString,
' start a transaction, delegate to the overload that takes connection and transaction, then commit
' or roll back. Inner overloads never throw: they log through Utility.LogRecord and return False
' or Nothing, leaving rollback to the caller. Every history read maps its rows to
' RicalcoloPrzNetto through RiempiStrutturaRicalcoloPrzNetto.
Imports TelnoVan


Partial Public Class FunzioniOfferteVendita

#Region "Imposta esito on InCorso"
    ''' <summary>
    ''' Runs inside the caller's transaction and writes the outcome letter, audit columns and
    ''' DATAESITO for one offer, then may recalculate stock commitments and send notifications. Any
    ''' failure after the UPDATE still returns False, so the caller must roll back to undo the
    ''' header change.
    ''' </summary>
    Public Function SettaEsitoOffertaVendita(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveOfferta As Integer, ByVal Esito As EsitoOffertaVendita, ByVal Data As Integer) As Boolean
        Dim SQLText As String
        Dim OdbcCommand As Odbc.OdbcCommand
        Dim QueryProgrammi As System.Collections.Generic.Dictionary(Of String, String)

        Try
            SQLText = "UPDATE dt_offven_head SET"
            SQLText = SQLText & " PWDATA=CURRENT_TIMESTAMP,"
            SQLText = SQLText & " PWUTENTE=?,"
            SQLText = SQLText & " PWPROGRAMMA=?,"
            ' Each branch ends with a comma so that DATAESITO can follow. An Esito outside these
            ' eight cases adds no ESITO column, and the statement then updates only the audit
            ' columns and DATAESITO.
            Select Case Esito
                Case EsitoOffertaVendita.InAttesa
                    SQLText = SQLText & " ESITO='I',"
                Case EsitoOffertaVendita.InElaborazione
                    SQLText = SQLText & " ESITO='E',"
                Case EsitoOffertaVendita.Accettata
                    SQLText = SQLText & " ESITO='A',"
                Case EsitoOffertaVendita.NonAccettata
                    SQLText = SQLText & " ESITO='N',"
                Case EsitoOffertaVendita.Parziale
                    SQLText = SQLText & " ESITO='P',"
                Case EsitoOffertaVendita.CreatoOrdine
                    SQLText = SQLText & " ESITO='O',"
                Case EsitoOffertaVendita.CreataRevisione
                    SQLText = SQLText & " ESITO='R',"
                Case EsitoOffertaVendita.Scaduta
                    SQLText = SQLText & " ESITO='S',"
            End Select
            ' Data and ChiaveOfferta are integers written straight into the SQL text. Only the two
            ' audit values are bound as parameters.
            SQLText = SQLText & " DATAESITO=" & Data
            SQLText = SQLText & " WHERE CHIAVE=" & ChiaveOfferta
            OdbcCommand = New Odbc.OdbcCommand(SQLText, DBData, DBDataTran)
            ' ODBC binds the ? placeholders by position, so the order of AddWithValue calls must
            ' match the placeholders in the text. The parameter names are only labels. A Nothing
            ' user or program is bound as an empty string.
            OdbcCommand.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            OdbcCommand.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))

            ' Exactly one header must change. A missing key (0 rows) or a duplicated key throws,
            ' and the Catch turns that into False.
            If OdbcCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_SettaEsitoOffertaVendita_" & ChiaveOfferta)

            ' Runs only when the company parameter exists and parses as a Boolean True. A value
            ' that Boolean.Parse rejects throws, and the whole call returns False.
            If Login.ParametriAziendali.ContainsKey("IMPEGNIMAGAOFFVEN") AndAlso Boolean.Parse(CStr(Login.ParametriAziendali("IMPEGNIMAGAOFFVEN"))) Then
                Dim myFunzioniMagazzino As New FunzioniMagazzino(Login)
                Dim listaRigheOfferta As ArrayList = RecuperaRigheOffertaVendita(DBData, DBDataTran, ChiaveOfferta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "")

                ' A product/warehouse pair repeated on several rows is recalculated once per row.
                ' The first recalculation that returns False aborts the loop.
                For Each Riga As RigaOfferta In listaRigheOfferta
                    If Not myFunzioniMagazzino.RicalcolaProgrGiacenze_ImpegniMaga_OffVen(DBData, DBDataTran, Riga.Prodotto, Riga.Magazzino) Then
                        Throw New Exception("er_RicalcolaProgrGiacenze_ImpegniMaga_OffVen_" & Riga.Magazzino & "_" & Riga.Prodotto)
                    End If
                Next
            End If

            'GESTIONE AVVISI PEGASO CON IL CAMBIO ESITO OFFERTA 
            QueryProgrammi = Utility.GetParameters("GestioneOfferteVendita", "", True)
            ' Notifications are sent only when UTENTIALERTESITO holds a non-blank, comma-separated
            ' list of users.
            If QueryProgrammi.ContainsKey("UTENTIALERTESITO") AndAlso (If(QueryProgrammi("UTENTIALERTESITO"), "")).Trim <> "" Then
                Dim myFunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
                Dim TestataOfferta As TestataOffertaVendita = RecuperaTestataOffertaVendita(DBData, DBDataTran, ChiaveOfferta)
                ' A header whose Chiave is zero or negative counts as not found.
                If TestataOfferta.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOffertaVendita_" & ChiaveOfferta)
                ' Localized labels come from the application's dictionary for Login.Lingua. Each
                ' lookup below falls back to a fixed Italian text when its key is missing.
                Dim dictionaryDocumento As System.Collections.Generic.Dictionary(Of String, String) = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\PWNET\Applications\GestioneOfferteVendita\Dictionary", "application")
                Dim Titolo As String = ""
                ' For offer number 123 with no dictionary entry, Titolo becomes "Esito Offerta
                ' numero 123".
                If dictionaryDocumento.ContainsKey("esitooffertanumero") Then Titolo = Titolo & dictionaryDocumento("esitooffertanumero") Else Titolo = Titolo & "Esito Offerta numero"
                Titolo = Titolo & " " & TestataOfferta.NumeroOfferta
                Dim Descrizione As String = ""
                If dictionaryDocumento.ContainsKey("esitooffertanumero") Then Descrizione = Descrizione & dictionaryDocumento("esitooffertanumero") Else Descrizione = Descrizione & "Esito Offerta numero"
                Descrizione = Descrizione & " " & TestataOfferta.NumeroOfferta
                ' Leading spaces of the translated "del" are trimmed because a separating space is
                ' already added before it.
                If dictionaryDocumento.ContainsKey("del") Then Descrizione = Descrizione & " " & If(dictionaryDocumento("del"), "").TrimStart Else Descrizione = Descrizione & " del"
                ' DataOfferta must be an eight-digit year-month-day value. It is rewritten as
                ' dd/MM/yyyy, and any other format throws.
                Descrizione = Descrizione & " " & Date.ParseExact(TestataOfferta.DataOfferta, "yyyyMMdd", (New System.Globalization.DateTimeFormatInfo)).ToString("dd/MM/yyyy")
                ' With fallback texts, the finished description reads "Esito Offerta numero 123
                ' del dd/MM/yyyy : ACCETTATA".
                Descrizione = Descrizione & " : "
                Select Case Esito
                    Case EsitoOffertaVendita.InAttesa
                        If dictionaryDocumento.ContainsKey("inattesa") Then Descrizione = Descrizione & dictionaryDocumento("inattesa") Else Descrizione = Descrizione & "IN ATTESA"
                    Case EsitoOffertaVendita.InElaborazione
                        If dictionaryDocumento.ContainsKey("inelaborazione") Then Descrizione = Descrizione & dictionaryDocumento("inelaborazione") Else Descrizione = Descrizione & "IN ELABORAZIONE"
                    Case EsitoOffertaVendita.Accettata
                        If dictionaryDocumento.ContainsKey("accettata") Then Descrizione = Descrizione & dictionaryDocumento("accettata") Else Descrizione = Descrizione & "ACCETTATA"
                    Case EsitoOffertaVendita.NonAccettata
                        If dictionaryDocumento.ContainsKey("nonaccettata") Then Descrizione = Descrizione & dictionaryDocumento("nonaccettata") Else Descrizione = Descrizione & "NON ACCETTATA"
                    Case EsitoOffertaVendita.Parziale
                        If dictionaryDocumento.ContainsKey("parziale") Then Descrizione = Descrizione & dictionaryDocumento("parziale") Else Descrizione = Descrizione & "PARZIALE"
                    Case EsitoOffertaVendita.CreatoOrdine
                        If dictionaryDocumento.ContainsKey("creatoordine") Then Descrizione = Descrizione & dictionaryDocumento("creatoordine") Else Descrizione = Descrizione & "CREATO ORDINE"
                    Case EsitoOffertaVendita.CreataRevisione
                        If dictionaryDocumento.ContainsKey("creatarevisione") Then Descrizione = Descrizione & dictionaryDocumento("creatarevisione") Else Descrizione = Descrizione & "CREATA REVISIONE"
                    Case EsitoOffertaVendita.Scaduta
                        If dictionaryDocumento.ContainsKey("scaduta") Then Descrizione = Descrizione & dictionaryDocumento("scaduta") Else Descrizione = Descrizione & "SCADUTA"
                End Select
                ' Entries are used exactly as split, with no per-entry trim. "a, b" therefore
                ' notifies "a" and " b", and an empty entry from ",," is also passed on.
                For Each UtenteAlert As String In (If(QueryProgrammi("UTENTIALERTESITO"), "")).Trim.Split(CChar(","))
                    ' The notification is linked to the offer key and the current application. A
                    ' result of zero or below aborts the loop, so the remaining users are not
                    ' notified.
                    If myFunzioniPegasoWeb.InserisciNotifica(Titolo, Descrizione, UtenteAlert, Date.Now, ChiaveOfferta, Login.ApplicazioneDelTab, "", FunzioniPegasoWeb.SendMail.DaInviare, FunzioniPegasoWeb.TipoNotifica.Generica, False, False) <= 0 Then Throw New Exception("er_InserisciNotifica_ESITOOFFERTA_" & UtenteAlert)
                Next
            End If

            Return True
        Catch ex As Exception
            ' Nothing is rolled back here, because the transaction belongs to the caller.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Self-contained variant that owns its connection and transaction. It commits only if the
    ''' inner update succeeds.
    ''' </summary>
    Public Function ModificaPreparazioneOffertaVendita(ByVal ChiaveOfferta As Integer, ByVal Utente As String, ByVal Data As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' The inner overload reports failure by returning False rather than throwing, so it is
            ' converted to an exception to reach the rollback.
            If ModificaPreparazioneOffertaVendita(DBdata, DBdataTran, ChiaveOfferta, Utente, Data) = False Then Throw New Exception("er_ModificaPreparazioneOffertaVendita")

            DBdataTran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, so there is nothing
            ' to roll back.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' A connection already closed in the Try is left alone. Any other state is closed,
            ' which covers the failure paths.
            Select Case DBdata.State
                Case ConnectionState.Closed
                Case Else : DBdata.Close()
            End Select
        End Try
    End Function

    ''' <summary>
    ''' Records who prepared the offer and when, and resets STAMPATO to false on the same update.
    ''' Like the outcome update, it requires exactly one matching header.
    ''' </summary>
    Public Function ModificaPreparazioneOffertaVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOfferta As Integer, ByVal Utente As String, ByVal Data As Integer) As Boolean
        Dim SQLText As String
        Dim OdbcCommand As Odbc.OdbcCommand

        Try
            SQLText = "UPDATE dt_offven_head SET"
            SQLText = SQLText & " PWDATA=CURRENT_TIMESTAMP,"
            SQLText = SQLText & " PWUTENTE=?,"
            SQLText = SQLText & " PWPROGRAMMA=?,"
            SQLText = SQLText & " STAMPATO='false',"
            SQLText = SQLText & " PREPARATOUSER=?,"
            SQLText = SQLText & " PREPARATODATA=" & Data
            SQLText = SQLText & " WHERE CHIAVE=" & ChiaveOfferta

            OdbcCommand = New Odbc.OdbcCommand(SQLText, DBdata, DBdataTran)
            OdbcCommand.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            OdbcCommand.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Third positional parameter, matching PREPARATOUSER, the third ? in the text. A
            ' Nothing user is stored as an empty string.
            OdbcCommand.Parameters.AddWithValue("PREPARATOUSER", If(Utente, ""))

            If OdbcCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaPreparazioneOffertaVendita_" & ChiaveOfferta)


            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region


#Region "RiallineaDescrizioniOffertaVendita"
    ''' <summary>
    ''' Wraps the realignment in its own transaction, so either every changed row description is
    ''' committed or none is.
    ''' </summary>
    Public Function RiallineaDescrizioniOffertaVendita(ByVal ChiaveOfferta As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If RiallineaDescrizioniOffertaVendita(DBdata, DBdataTran, ChiaveOfferta) = False Then Throw New Exception("er_RiallineaDescrizioniOffertaVendita_" & ChiaveOfferta)

            DBdataTran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            Select Case DBdata.State
                Case ConnectionState.Closed
                Case Else : DBdata.Close()
            End Select
        End Try
    End Function

    ''' <summary>
    ''' Recomputes each row's active-cycle product description and writes it back only where it
    ''' differs from the stored one. The customer record is loaded once, from the first row's
    ''' CodiceCliente, and is then reused for every later row.
    ''' </summary>
    Public Function RiallineaDescrizioniOffertaVendita(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveOfferta As Integer) As Boolean
        Dim SQLText As String
        Dim OdbcCommand As Odbc.OdbcCommand

        Try
            Dim myFunzioniProdotti As New FunzioniProdotti(Login)
            Dim myAnagraficaCliente As New FunzioniElementi.AnagraficaElementi
            Dim RigheOfferta As ArrayList = RecuperaRigheOffertaVendita(DBData, DBDataTran, ChiaveOfferta, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, 1)
            For Each Riga As RigaOfferta In RigheOfferta
                ' A product returned with an empty Codice counts as not found and aborts the whole
                ' realignment.
                Dim ProdottoRigaOrdine As FunzioniProdotti.Prodotto = myFunzioniProdotti.PrelevaProdotto(DBData, DBDataTran, Riga.Prodotto, True, True)
                If ProdottoRigaOrdine.Codice = "" Then Throw New Exception("er_PrelevaProdotto_" & Riga.Prodotto)

                Dim FunzioniElementi As New FunzioniElementi(Login)
                ' After the first row, myAnagraficaCliente already has a Codice, so the
                ' CodiceCliente of later rows is never read.
                If myAnagraficaCliente.Codice Is Nothing OrElse myAnagraficaCliente.Codice = "" Then
                    myAnagraficaCliente = FunzioniElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, Riga.CodiceCliente, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                    If myAnagraficaCliente.Codice = "" Then Throw New Exception("er_prelevaAnagraficaElementi_" & Riga.CodiceCliente)

                End If
                ' The string "er_description" is the failure marker returned by
                ' RecuperaDescrizioneProdotto, not a real description.
                Dim sDescrProd As String = myFunzioniProdotti.RecuperaDescrizioneProdotto(DBData, DBDataTran, ProdottoRigaOrdine, myAnagraficaCliente, FunzioniProdotti.TipoDesc.CicloAttivo)
                If sDescrProd = "er_description" Then Throw New Exception("er_recuperaDescrizioneProdotto_" & Riga.Prodotto & "_Elemento_" & Riga.CodiceCliente & "_Attivo_generica")

                ' Rows whose text already matches get no UPDATE, so their audit columns stay
                ' unchanged.
                If sDescrProd <> Riga.DescrizioneProdotto Then
                    SQLText = "UPDATE dt_offven_rows"
                    SQLText = SQLText & " SET PWDATA=CURRENT_TIMESTAMP,"
                    SQLText = SQLText & " PWUTENTE=?,"
                    SQLText = SQLText & " PWPROGRAMMA=?,"
                    ' Unlike the audit values, the description is placed inside the SQL text as a
                    ' quoted literal after passing through Utility.ValidateString with the Stringa
                    ' match type.
                    SQLText = SQLText & " DESCRIZIONEARTICOLO='" & Utility.ValidateString(If(sDescrProd, ""), TelnoVan.TelnoVan.MatchType.Stringa) & "'"
                    SQLText = SQLText & " WHERE CHIAVE=" & Riga.Chiave

                    OdbcCommand = New Odbc.OdbcCommand(SQLText, DBData, DBDataTran)
                    OdbcCommand.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
                    OdbcCommand.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))

                    ' Each row update must affect exactly one row, or the realignment fails and
                    ' the caller rolls back.
                    If OdbcCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_RiallineaDescrizioniOffertaVendita_" & Riga.Chiave)
                End If
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Storia ricalcolo prezzo netto"
    ''' <summary>
    ''' Maps the DataRow at the enumerator's current position, so the caller must have had MoveNext
    ''' return True. Only PWDATA is checked for DBNull. Any exception is logged and yields Nothing.
    ''' </summary>
    Private Function RiempiStrutturaRicalcoloPrzNetto(ByVal RigheDati As System.Collections.IEnumerator) As RicalcoloPrzNetto
        Try
            Dim myRicalcolo As New RicalcoloPrzNetto
            If RigheDati.Current("PWDATA") IsNot DBNull.Value Then myRicalcolo.PWData = RigheDati.Current("PWDATA")
            myRicalcolo.PWUtente = RigheDati.Current("PWUTENTE")
            myRicalcolo.PWProgramma = RigheDati.Current("PWPROGRAMMA")
            myRicalcolo.Chiave = RigheDati.Current("CHIAVE")
            myRicalcolo.ChiaveRiga = RigheDati.Current("CHIAVERIGA")
            myRicalcolo.ChiaveOfferta = RigheDati.Current("CHIAVEOFFERTA")
            myRicalcolo.Promozione = RigheDati.Current("PROMOZIONE")
            myRicalcolo.UnitaMisura = RigheDati.Current("UM")
            myRicalcolo.Quantita = RigheDati.Current("QUANTITA")
            myRicalcolo.Prezzo = RigheDati.Current("PREZZO")
            myRicalcolo.Sconto1 = RigheDati.Current("SCONTO1")
            myRicalcolo.Sconto2 = RigheDati.Current("SCONTO2")
            myRicalcolo.Sconto3 = RigheDati.Current("SCONTO3")
            myRicalcolo.Sconto4 = RigheDati.Current("SCONTO4")
            myRicalcolo.Sconto5 = RigheDati.Current("SCONTO5")
            myRicalcolo.Sconto6 = RigheDati.Current("SCONTO6")
            myRicalcolo.Sconto7 = RigheDati.Current("SCONTO7")
            myRicalcolo.Sconto8 = RigheDati.Current("SCONTO8")
            myRicalcolo.Sconto9 = RigheDati.Current("SCONTO9")
            myRicalcolo.ScontoNC = RigheDati.Current("SCONTONC")
            myRicalcolo.UMVendita = RigheDati.Current("UMVEN")
            myRicalcolo.QuantitaVendita = RigheDati.Current("QTAVEN")
            myRicalcolo.PrezzoVendita = RigheDati.Current("PRZVEN")

            Return myRicalcolo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection with no transaction and closes it both on success and in Finally.
    ''' </summary>
    Public Function RecuperaRigaRicalcoloPrzNetto(ByVal Chiave As Integer) As RicalcoloPrzNetto
        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim ricalcolo As RicalcoloPrzNetto = RecuperaRigaRicalcoloPrzNetto(DBdata, Nothing, Chiave)

            DBdata.Close()

            Return ricalcolo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passes Nothing as the transaction, so the read runs outside any transaction on the given
    ''' connection.
    ''' </summary>
    Public Function RecuperaRigaRicalcoloPrzNetto(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As RicalcoloPrzNetto
        Try
            Return RecuperaRigaRicalcoloPrzNetto(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads by CHIAVE, limited to rows of the current company or rows with a null or empty DITTA.
    ''' With no match it returns a new empty RicalcoloPrzNetto, not Nothing; Nothing means an error
    ''' occurred.
    ''' </summary>
    Public Function RecuperaRigaRicalcoloPrzNetto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As RicalcoloPrzNetto
        Try
            Dim myRicalcolo As New RicalcoloPrzNetto
            Dim strSQL As String

            strSQL = "SELECT * FROM dt_offven_rows_rp WHERE (DITTA=? OR DITTA IS NULL OR DITTA='') AND CHIAVE=" & Chiave

            Dim cmd As Odbc.OdbcCommand = Nothing
            ' The command is enlisted in a transaction only when one is supplied.
            If DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(strSQL, DBdata)
            Else
                cmd = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            cmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))

            Dim myDA As New Odbc.OdbcDataAdapter(cmd)
            Dim myDT As New DataTable
            myDA.Fill(myDT)
            Dim RigheDati As System.Collections.IEnumerator = myDT.Rows.GetEnumerator
            ' Each matching row overwrites the previous result, so with several matches the last
            ' row returned wins.
            While RigheDati.MoveNext
                myRicalcolo = RiempiStrutturaRicalcoloPrzNetto(RigheDati)
            End While

            Return myRicalcolo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection for the history read and closes it whether or not the read
    ''' succeeds.
    ''' </summary>
    Public Function RecuperaStoricoRicalcoloPrzNetto(ByVal ChiaveRiga As Integer) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim ricalcolo As ArrayList = RecuperaStoricoRicalcoloPrzNetto(DBdata, Nothing, ChiaveRiga)

            DBdata.Close()

            Return ricalcolo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Delegates with a Nothing transaction, so the history read runs outside any transaction.
    ''' </summary>
    Public Function RecuperaStoricoRicalcoloPrzNetto(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveRiga As Integer) As ArrayList
        Try
            Return RecuperaStoricoRicalcoloPrzNetto(DBdata, Nothing, ChiaveRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the recalculation history of one offer row, in ascending CHIAVE order. No history
    ''' gives an empty list, while an error gives Nothing.
    ''' </summary>
    Public Function RecuperaStoricoRicalcoloPrzNetto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer) As ArrayList
        Try
            Dim myRicalcolo As New RicalcoloPrzNetto
            Dim strSQL As String

            ' ChiaveRiga is concatenated into the SQL text. DITTA is the only bound parameter, and
            ' it uses the same company filter as the single-row read.
            strSQL = "SELECT * FROM dt_offven_rows_rp WHERE (DITTA=? OR DITTA IS NULL OR DITTA='') AND CHIAVERIGA=" & ChiaveRiga & " ORDER BY CHIAVE"

            Dim cmd As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(strSQL, DBdata)
            Else
                cmd = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            cmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))

            Dim myDA As New Odbc.OdbcDataAdapter(cmd)
            Dim myDT As New DataTable
            myDA.Fill(myDT)
            Dim RigheDati As System.Collections.IEnumerator = myDT.Rows.GetEnumerator
            Dim myArrayRicalcoli As New ArrayList
            While RigheDati.MoveNext
                ' If mapping a row fails, RiempiStrutturaRicalcoloPrzNetto returns Nothing, and
                ' that Nothing is still added as a list element.
                myArrayRicalcoli.Add(RiempiStrutturaRicalcoloPrzNetto(RigheDati))
            End While
            Return myArrayRicalcoli
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

End Class
