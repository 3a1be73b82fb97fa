' Keeps the rows of dt_cespiti_prat (pratiche) consistent when they are edited, change state, are
' re-evaluated against their orders or are deleted, and propagates those changes to order and cost
' tables and to a linked ticket. Most operations come in pairs: a public overload opens its own
' connection to Login.DBAziendaString, begins a transaction, delegates to the overload taking a
' connection and transaction, then commits or rolls back. The inner overloads work inside whatever
' transaction the caller passes and never let an exception escape; they log it and return False or
' -1, so the caller must check the result to decide on rollback. Every UPDATE is built as text
' with positional "?" placeholders whose values are collected in Parametri, and ODBC binds them
' strictly by position, so the list order must follow the order of the placeholders in the SQL.
Imports TelnoVan.TelnoVan
Imports System.IO
Imports FileManager
Partial Public Class FunzioniCespiti

#Region "Pratiche"

    ''' <summary>
    ''' Rewrites every editable column of the pratica with key Chiave and returns True on success.
    ''' It checks that the record exists, runs the UPDATE, optionally copies the new Oggetto to the
    ''' order and cost tables, and finally recalculates the capitalized amount of the affected
    ''' cespiti when the project type changes.
    ''' </summary>
    Public Function ModificaPratica(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal Oggetto As String, ByVal Descrizione As String, ByVal StatoPratica As StatoPratica, ByVal UtenteAssegnato As String, ByVal DataAssegnazione As Integer, ByVal DataChiusura As Integer, ByVal UtenteChiusura As String, ByVal UnitaProduttiva As String, ByVal TipoProgetto As String, ByVal TipoCosto As String, ByVal Cespiti As String, ByVal ChiaveRichiesta As Integer, ByVal Numero As String, ByVal AggiornaTabelleOrdiniFatture As Boolean, ByVal ChiaveTicket As Integer, ByVal UsaDitta As Boolean) As Boolean
        Try
            ' The record is read before the UPDATE because the TipoProgetto comparison further
            ' down needs the old value; reading it afterwards would always find the two values
            ' equal.
            Dim PraticaBeforeFunzioneModifica As Pratica = RecuperaPratica(DBdata, DBdataTran, Chiave, UsaDitta)

            ' A key of zero or less is treated as "not found" and aborts before anything is
            ' written.
            If PraticaBeforeFunzioneModifica.Chiave <= 0 Then
                Throw New Exception("er_RecuperaPratica_" & Chiave)
            End If

            ' Nine values are added, in the order PWUTENTE, PWPROGRAMMA, UTENTEASSEGNATO,
            ' UTENTECHIUSURA, UNITAPRODUTTIVA, TIPOPROGETTO, TIPOCOSTO, CESPITI, NUMERO; a new
            ' placeholder must have its value inserted at the matching position.
            Dim Parametri As New List(Of Object)
            Dim strSQL As String = "UPDATE dt_cespiti_prat SET"
            strSQL = strSQL & " PWDATA=CURRENT_TIMESTAMP,"
            strSQL = strSQL & " PWUTENTE=?,"
            Parametri.Add(If(Login.Utente, ""))
            strSQL = strSQL & " PWPROGRAMMA=?,"
            Parametri.Add(If(Login.ApplicazioneDelTab, ""))
            ' Oggetto and Descrizione are not bound as parameters but passed through
            ' Utility.ValidateString and inlined as quoted literals, each with its own MatchType;
            ' Nothing becomes an empty string first.
            strSQL = strSQL & " OGGETTO='" & Utility.ValidateString(If(Oggetto, ""), TelnoVan.TelnoVan.MatchType.DescrittoreOggetto) & "',"
            strSQL = strSQL & " DESCRIZIONE='" & Utility.ValidateString(If(Descrizione, ""), TelnoVan.TelnoVan.MatchType.DescrittoreLungo) & "',"
            strSQL = strSQL & " STATOPRATICA='" & StatoPratica & "',"
            strSQL = strSQL & " UTENTEASSEGNATO=?,"
            Parametri.Add(If(UtenteAssegnato, ""))
            ' The dates are inlined integers; CambiaStatoPratica writes the same columns as
            ' yyyyMMdd numbers and uses 0 for no date.
            strSQL = strSQL & " DATAASSEGNAZIONE=" & DataAssegnazione & ","
            strSQL = strSQL & " DATACHIUSURA=" & DataChiusura & ","
            strSQL = strSQL & " UTENTECHIUSURA=?,"
            Parametri.Add(If(UtenteChiusura, ""))
            strSQL = strSQL & " UNITAPRODUTTIVA=?,"
            Parametri.Add(If(UnitaProduttiva, ""))
            strSQL = strSQL & " TIPOPROGETTO=?,"
            Parametri.Add(If(TipoProgetto, ""))
            strSQL = strSQL & " TIPOCOSTO=?,"
            Parametri.Add(If(TipoCosto, ""))
            strSQL = strSQL & " CESPITI=?,"
            Parametri.Add(If(Cespiti, ""))
            strSQL = strSQL & " CHIAVERICHIESTA=" & ChiaveRichiesta & ","
            strSQL = strSQL & " NUMERO=?,"
            Parametri.Add(If(Numero, ""))
            strSQL = strSQL & " CHIAVETICKET=" & ChiaveTicket

            ' The existence check above honours UsaDitta through RecuperaPratica, while this
            ' UPDATE addresses the row by key alone.
            strSQL = strSQL & " WHERE CHIAVE=" & Chiave

            Dim Comando As Odbc.OdbcCommand = Nothing
            ' An OdbcCommand on a connection with a pending transaction must be given that
            ' transaction, so the command is built with or without it depending on what the caller
            ' passed.
            If DBdataTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(strSQL, DBdata)
            Else
                Comando = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            For Each Valore As Object In Parametri
                Comando.Parameters.AddWithValue("?", Valore)
            Next
            Dim righe As Integer = Comando.ExecuteNonQuery()
            ' Exactly one row must change; zero rows (key no longer present) or several rows both
            ' throw and end as a False return.
            If righe <> 1 Then
                Throw New Exception()
            End If

            ' Copies the new Oggetto into the order and cost rows of this pratica; zero matching
            ' rows is acceptable, so a pratica with no orders or costs still succeeds.
            If AggiornaTabelleOrdiniFatture Then
                strSQL = "UPDATE an_prod_cesp_ord SET OGGETTOPRATICA='" & Utility.ValidateString(If(Oggetto, ""), TelnoVan.TelnoVan.MatchType.DescrittoreOggetto) & "' WHERE CHIAVEPRATICA=" & Chiave
                Comando = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
                righe = Comando.ExecuteNonQuery()
                If righe < 0 Then
                    Throw New Exception()
                End If

                strSQL = "UPDATE an_prod_cesp_cost SET OGGETTOPRATICA='" & Utility.ValidateString(If(Oggetto, ""), TelnoVan.TelnoVan.MatchType.DescrittoreOggetto) & "' WHERE CHIAVEPRATICA=" & Chiave
                Comando = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
                righe = Comando.ExecuteNonQuery()
                If righe < 0 Then
                    Throw New Exception()
                End If
            End If

            ' The recalculation runs only on a change into "000001": old "000002" and new "000001"
            ' triggers it, while old "000001" and new "000001", or a change away from "000001",
            ' does not.
            If PraticaBeforeFunzioneModifica.TipoProgetto <> TipoProgetto AndAlso TipoProgetto = "000001" Then

                ' Several cost lines can share a cespite, so this list makes each cespite
                ' recalculated once; costs on A, A and B give two calls, for A and B.
                Dim ListaCespitiAggiornati As ArrayList = New ArrayList()

                Dim ListaCosti As ArrayList = RecuperaListaCostiFatture(DBdata, DBdataTran, UsaDitta, Chiave, 0)

                For Each Costo As CostoFattura In ListaCosti

                    If Not ListaCespitiAggiornati.Contains(Costo.Cespite) Then

                        ' A failed recalculation aborts the whole edit; the UPDATE already
                        ' executed stays in the caller's transaction, and rolling it back is up to
                        ' the caller.
                        If Not AggiornaCapitalizzatoCespite(DBdata, DBdataTran, Costo.Cespite, UsaDitta) Then
                            Throw New Exception("er_AggiornaCapitalizzatoCespite_" & Costo.Cespite)
                        End If

                        ListaCespitiAggiornati.Add(Costo.Cespite)

                    End If

                Next

            End If

            Return True
        Catch ex As Exception
            ' No rollback here because the transaction belongs to the caller; the False return is
            ' the only signal of failure.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Self-contained form of the state change: it owns the connection and transaction and commits
    ''' only when the inner overload returns True.
    ''' </summary>
    Public Function CambiaStatoPratica(ByVal ChiavePratica As Integer, ByVal StatoPratica As StatoPratica, ByVal UsaDitta As Boolean, Optional ByVal InserisciAttivitaProject As Boolean = True) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBTran = DBData.BeginTransaction()

            ' The inner overload swallows its own exceptions, so its False is turned into an
            ' exception here to reach the rollback path.
            If Not CambiaStatoPratica(DBData, DBTran, ChiavePratica, StatoPratica, UsaDitta, InserisciAttivitaProject) Then
                Throw New Exception("Er_CambiaStatoPratica")
            End If

            DBTran.Commit()
            ' The Finally block closes the connection again only if it is still open, which covers
            ' the error paths where this line is never reached.
            DBData.Close()

            Return True
        Catch ex As Exception
            ' DBTran is still Nothing when Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sets the state of a pratica, stamps or clears its closure fields according to the target
    ''' state, reloads the record and, when asked, records the change as an activity on the linked
    ''' ticket.
    ''' </summary>
    Public Function CambiaStatoPratica(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiavePratica As Integer, ByVal StatoPratica As StatoPratica, ByVal UsaDitta As Boolean, Optional ByVal InserisciAttivitaProject As Boolean = True) As Boolean
        Try
            Dim inserisciChiusura As Boolean = False
            Dim utenteChiusura As String = ""
            Dim dataChiusura As Integer = 0

            ' Closing states (Approvata, ApprovataConOrdine, NonApprovata) record the current user
            ' and today as closure; open states (Assegnata, Nuova) clear them to "" and 0; any
            ' other state, for example Confermata, leaves inserisciChiusura False and the closure
            ' columns untouched.
            Select Case StatoPratica
                Case StatoPratica.Approvata, StatoPratica.ApprovataConOrdine, StatoPratica.NonApprovata
                    inserisciChiusura = True
                    utenteChiusura = Login.Utente
                    ' The eight-digit year-month-day string is converted implicitly to Integer, so
                    ' stored dates compare correctly as plain numbers.
                    dataChiusura = System.DateTime.Now.ToString("yyyyMMdd")
                Case StatoPratica.Assegnata, StatoPratica.Nuova
                    inserisciChiusura = True
                    utenteChiusura = ""
                    dataChiusura = 0
            End Select

            Dim Parametri As New List(Of Object)
            Dim strSQL As String = "UPDATE dt_cespiti_prat SET"
            strSQL = strSQL & " PWDATA=CURRENT_TIMESTAMP,"
            strSQL = strSQL & " PWUTENTE=?,"
            Parametri.Add(If(Login.Utente, ""))
            strSQL = strSQL & " PWPROGRAMMA=?,"
            Parametri.Add(If(Login.ApplicazioneDelTab, ""))
            If inserisciChiusura Then
                strSQL = strSQL & " UTENTECHIUSURA=?,"
                Parametri.Add(If(utenteChiusura, ""))
                strSQL = strSQL & " DATACHIUSURA=" & dataChiusura & ","
            End If
            ' STATOPRATICA is the last SET column and has no trailing comma, which is why every
            ' optional column before it must end with one.
            strSQL = strSQL & " STATOPRATICA='" & StatoPratica & "'"

            strSQL = strSQL & " WHERE CHIAVE=" & ChiavePratica
            ' With UsaDitta only rows whose DITTA is null, empty or Login.Azienda match; a row of
            ' another ditta matches nothing, gives zero rows and fails. Its placeholder comes
            ' after all SET placeholders, so its value is added last.
            If UsaDitta Then
                strSQL = strSQL & " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
                Parametri.Add(If(Login.Azienda, ""))
            End If

            Dim Comando As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(strSQL, DBdata)
            Else
                Comando = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            For Each Valore As Object In Parametri
                Comando.Parameters.AddWithValue("?", Valore)
            Next
            Dim righe As Integer = Comando.ExecuteNonQuery()
            If righe <> 1 Then
                Throw New Exception()
            End If

            ' Reloaded inside the same transaction, so it sees the uncommitted new state and
            ' provides ChiaveTicket.
            Dim Pratica As Pratica = RecuperaPratica(DBdata, DBdataTran, ChiavePratica, UsaDitta)

            If Pratica.Chiave <= 0 Then
                Throw New Exception("Er_RecuperaPratica")
            End If

            ' The ticket activity is written only when requested and a ticket is linked; if it
            ' fails, the whole state change reports False.
            If InserisciAttivitaProject AndAlso Pratica.ChiaveTicket > 0 Then
                Dim FunzioniTicket As New FunzioniTicket(Login, Nothing)

                If Not FunzioniTicket.InserisciAttivitaCambioStatoPratica(DBdata, DBdataTran, Nothing, Pratica.ChiaveTicket, Pratica.Chiave, StatoPratica, Nothing, Nothing, Nothing) Then
                    Throw New Exception("er_InserisciAttivitaCambioStatoPratica_" & Pratica.ChiaveTicket)
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same transaction wrapper as CambiaStatoPratica, but the ditta filter comes from DittaDaUsare
    ''' instead of the login.
    ''' </summary>
    Public Function CambiaStatoPraticaConDitta(ByVal ChiavePratica As Integer, ByVal StatoPratica As StatoPratica, ByVal DittaDaUsare As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBTran = DBData.BeginTransaction()

            If Not CambiaStatoPraticaConDitta(DBData, DBTran, ChiavePratica, StatoPratica, DittaDaUsare) Then
                Throw New Exception("Er_CambiaStatoPratica")
            End If

            DBTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same closure rules and UPDATE as CambiaStatoPratica, but filtered by an explicit ditta and
    ''' with the ticket activity built here: a localized text is composed and inserted directly
    ''' through FunzioniTicket.
    ''' </summary>
    Public Function CambiaStatoPraticaConDitta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiavePratica As Integer, ByVal StatoPratica As StatoPratica, ByVal DittaDaUsare As String) As Boolean
        Try
            Dim inserisciChiusura As Boolean = False
            Dim utenteChiusura As String = ""
            Dim dataChiusura As Integer = 0

            Select Case StatoPratica
                Case StatoPratica.Approvata, StatoPratica.ApprovataConOrdine, StatoPratica.NonApprovata
                    inserisciChiusura = True
                    utenteChiusura = Login.Utente
                    dataChiusura = System.DateTime.Now.ToString("yyyyMMdd")
                Case StatoPratica.Assegnata, StatoPratica.Nuova
                    inserisciChiusura = True
                    utenteChiusura = ""
                    dataChiusura = 0
            End Select

            Dim Parametri As New List(Of Object)
            Dim strSQL As String = "UPDATE dt_cespiti_prat SET"
            strSQL = strSQL & " PWDATA=CURRENT_TIMESTAMP,"
            strSQL = strSQL & " PWUTENTE=?,"
            Parametri.Add(If(Login.Utente, ""))
            strSQL = strSQL & " PWPROGRAMMA=?,"
            Parametri.Add(If(Login.ApplicazioneDelTab, ""))
            If inserisciChiusura Then
                strSQL = strSQL & " UTENTECHIUSURA=?,"
                Parametri.Add(If(utenteChiusura, ""))
                strSQL = strSQL & " DATACHIUSURA=" & dataChiusura & ","
            End If
            strSQL = strSQL & " STATOPRATICA='" & StatoPratica & "'"

            strSQL = strSQL & " WHERE CHIAVE=" & ChiavePratica
            ' A null or blank DittaDaUsare drops the filter so any row with the key matches; when
            ' present, the value is bound as given, without trimming.
            If If(DittaDaUsare, "").Trim <> "" Then
                strSQL = strSQL & " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
                Parametri.Add(DittaDaUsare)
            End If

            Dim Comando As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(strSQL, DBdata)
            Else
                Comando = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            For Each Valore As Object In Parametri
                Comando.Parameters.AddWithValue("?", Valore)
            Next
            Dim righe As Integer = Comando.ExecuteNonQuery()
            If righe <> 1 Then
                Throw New Exception()
            End If

            Dim Pratica As Pratica = RecuperaPraticaConDitta(DBdata, DBdataTran, ChiavePratica, DittaDaUsare)

            If Pratica.Chiave <= 0 Then
                Throw New Exception("Er_RecuperaPratica")
            End If

            ' Unlike CambiaStatoPratica there is no switch to skip the activity: any linked ticket
            ' receives it.
            If Pratica.ChiaveTicket > 0 Then
                Dim dictAT As Dictionary(Of String, String) = Utility.GetParameters("GestioneCespiti", "", True)

                ' USADITTA in the GestioneTicket parameters defaults to True; Boolean.Parse
                ' accepts only true or false (any case), and any other text throws and fails the
                ' whole state change.
                Dim UsaDittaTICKET As Boolean = True
                Dim dictTK As Dictionary(Of String, String) = Utility.GetParameters("GestioneTicket", "", True)
                If dictTK.ContainsKey("USADITTA") AndAlso dictTK("USADITTA") <> "" Then
                    UsaDittaTICKET = Boolean.Parse(dictTK("USADITTA"))
                End If

                ' A non-blank CODLINGUAATTIVITALINK setting overrides the user's language for the
                ' activity text.
                Dim LinguaAttivita As String = Login.Lingua
                If dictTK.ContainsKey("CODLINGUAATTIVITALINK") AndAlso If(dictTK("CODLINGUAATTIVITALINK"), "").Trim() <> "" Then
                    LinguaAttivita = dictTK("CODLINGUAATTIVITALINK")
                End If

                Dim dictAS As Dictionary(Of String, String) = Utility.GetDictionary(LinguaAttivita, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")

                ' The text has the form "<variatapratica>. <nuovovalore>: <state>", and each piece
                ' falls back to its own key when the dictionary lacks it; with an empty dictionary
                ' and state Approvata it reads "variatapratica. nuovovalore: approvata".
                Dim OggettoAttivita As String = ""
                If dictAS.ContainsKey("variatapratica") Then
                    OggettoAttivita = dictAS("variatapratica")
                Else
                    OggettoAttivita = "variatapratica"
                End If
                OggettoAttivita = OggettoAttivita & ". "
                If dictAS.ContainsKey("nuovovalore") Then
                    OggettoAttivita = OggettoAttivita & dictAS("nuovovalore")
                Else
                    OggettoAttivita = OggettoAttivita & "nuovovalore"
                End If
                OggettoAttivita = OggettoAttivita & ": "

                ' A state with no Case here leaves the text ending in ": ".
                Select Case StatoPratica
                    Case StatoPratica.Nuova
                        If dictAS.ContainsKey("nuova") Then
                            OggettoAttivita = OggettoAttivita & dictAS("nuova")
                        Else
                            OggettoAttivita = OggettoAttivita & "nuova"
                        End If
                    Case StatoPratica.Assegnata
                        If dictAS.ContainsKey("assegnata") Then
                            OggettoAttivita = OggettoAttivita & dictAS("assegnata")
                        Else
                            OggettoAttivita = OggettoAttivita & "assegnata"
                        End If
                    Case StatoPratica.Approvata
                        If dictAS.ContainsKey("approvata") Then
                            OggettoAttivita = OggettoAttivita & dictAS("approvata")
                        Else
                            OggettoAttivita = OggettoAttivita & "approvata"
                        End If
                    Case StatoPratica.ApprovataConOrdine
                        If dictAS.ContainsKey("approvataconordine") Then
                            OggettoAttivita = OggettoAttivita & dictAS("approvataconordine")
                        Else
                            OggettoAttivita = OggettoAttivita & "approvataconordine"
                        End If
                    Case StatoPratica.NonApprovata
                        If dictAS.ContainsKey("nonapprovata") Then
                            OggettoAttivita = OggettoAttivita & dictAS("nonapprovata")
                        Else
                            OggettoAttivita = OggettoAttivita & "nonapprovata"
                        End If
                    Case StatoPratica.Confermata
                        If dictAS.ContainsKey("confermata") Then
                            OggettoAttivita = OggettoAttivita & dictAS("confermata")
                        Else
                            OggettoAttivita = OggettoAttivita & "confermata"
                        End If
                    Case StatoPratica.ConfermataConOrdine
                        If dictAS.ContainsKey("confermataconordine") Then
                            OggettoAttivita = OggettoAttivita & dictAS("confermataconordine")
                        Else
                            OggettoAttivita = OggettoAttivita & "confermataconordine"
                        End If
                End Select

                Dim FunzioniTicket As New FunzioniTicket(Login, UsaDittaTICKET)

                Dim Ticket As FunzioniTicket.Ticket = FunzioniTicket.RecuperaTicket(DBdata, DBdataTran, Pratica.ChiaveTicket)

                ' The linked ticket must still exist; otherwise the state change reports failure,
                ' with the ticket key in the message.
                If Ticket.Chiave <= 0 Then
                    Throw New Exception("Er_RecuperaTicket_" & Pratica.ChiaveTicket)
                End If

                ' Looks up the activity that links this pratica to the ticket; its key is passed
                ' below as the reference of the new activity.
                Dim AttivitaRiferimentoPratica As FunzioniTicket.AttivitaTicket = FunzioniTicket.RecuperaAttivitaCreazioneRiferimentoTicket(DBdata, DBdataTran, Pratica.Chiave, FunzioniTicket.TipoRiferimentoAttivita.Pratica, FunzioniTicket.TipoAttivita.Pratica, FunzioniCommenti.ModalitaRestituzioneNota.Html)

                ' The ticket's state, progress and priority are passed as both old and new values,
                ' so the activity records the change without altering the ticket; a returned key
                ' of zero or less counts as failure.
                If FunzioniTicket.InserisciAttivitaTicket(DBdata, DBdataTran, Ticket.Chiave, Login.Utente, Date.Now, OggettoAttivita, FunzioniTicket.TipoAttivita.VariazionePratica, "", "", "", Ticket.StatoTicket, Ticket.StatoTicket, Ticket.Avanzamento, FunzioniTicket.Esito.NessunEsito, dictAS, FunzioniTicket.TipoRiferimentoAttivita.Pratica, 0, 0, AttivitaRiferimentoPratica.Chiave, Ticket.Priorita, Ticket.Priorita, FunzioniTicket.approvazioneProject.inAttesa, Nothing) <= 0 Then
                    Throw New Exception("er_InserisciAttivitaTicket")
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper returning the pratica key on success or -1, committing only in the success case.
    ''' </summary>
    Public Function ControllaStatoPratica(ByVal Pratica As Pratica, ByVal UsaDitta As Boolean) As Integer
        Dim DBData As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBTran = DBData.BeginTransaction()

            Dim ChiavePratica As Integer = ControllaStatoPratica(DBData, DBTran, Pratica, UsaDitta)

            ' Any result of zero or less is treated as failure, so a Pratica whose Chiave is zero
            ' fails here even when no update was needed.
            If ChiavePratica <= 0 Then
                Throw New Exception("er_ControllaStatoPratica")
            End If

            DBTran.Commit()
            DBData.Close()

            Return ChiavePratica
        Catch ex As Exception
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Aligns the state with whether the pratica has orders: an order flag is added to, or removed
    ''' from, Approvata and Confermata, and the new state is written only when it changes.
    ''' </summary>
    Public Function ControllaStatoPratica(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Pratica As Pratica, ByVal UsaDitta As Boolean) As Integer
        Try
            Dim exists As Boolean = False

            Dim ListaAttivita As ArrayList = RecuperaListaAttivitaOrdine(DBdata, DBdataTran, Pratica.Chiave, 0, UsaDitta)

            For Each Attivita As AttivitaOrdine In ListaAttivita
                ' An activity counts as an order when it is linked to one (ChiaveOrdine above
                ' zero) or was inserted manually; the first such activity ends the scan.
                If Attivita.ChiaveOrdine > 0 OrElse Attivita.Manuale = Manuale.Inserita Then
                    exists = True
                    Exit For
                End If
            Next

            ' With orders, Approvata becomes ApprovataConOrdine and Confermata becomes
            ' ConfermataConOrdine; without orders the reverse applies. Any other combination, for
            ' example Approvata with no orders, returns the key without writing anything.
            If exists Then
                If Pratica.StatoPratica = StatoPratica.Approvata Then
                    ' The new state is set on the passed Pratica before being written, because the
                    ' UPDATE below reads it from there.
                    Pratica.StatoPratica = StatoPratica.ApprovataConOrdine
                ElseIf Pratica.StatoPratica = StatoPratica.Confermata Then
                    Pratica.StatoPratica = StatoPratica.ConfermataConOrdine
                Else
                    Return Pratica.Chiave
                End If
            Else
                If Pratica.StatoPratica = StatoPratica.ApprovataConOrdine Then
                    Pratica.StatoPratica = StatoPratica.Approvata
                ElseIf Pratica.StatoPratica = StatoPratica.ConfermataConOrdine Then
                    Pratica.StatoPratica = StatoPratica.Confermata
                Else
                    Return Pratica.Chiave
                End If
            End If

            Dim Parametri As New List(Of Object)
            Dim strSQL As String = "UPDATE dt_cespiti_prat SET"
            strSQL = strSQL & " PWDATA=CURRENT_TIMESTAMP,"
            strSQL = strSQL & " PWUTENTE=?,"
            Parametri.Add(If(Login.Utente, ""))
            strSQL = strSQL & " PWPROGRAMMA=?,"
            Parametri.Add(If(Login.ApplicazioneDelTab, ""))
            ' Only the state and audit columns change here; closure user and date are left as they
            ' are.
            strSQL = strSQL & " STATOPRATICA='" & Pratica.StatoPratica & "'"
            strSQL = strSQL & " WHERE CHIAVE=" & Pratica.Chiave
            If UsaDitta Then
                strSQL = strSQL & " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
                Parametri.Add(If(Login.Azienda, ""))
            End If

            Dim Comando As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(strSQL, DBdata)
            Else
                Comando = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            For Each Valore As Object In Parametri
                Comando.Parameters.AddWithValue("?", Valore)
            Next
            Dim righe As Integer = Comando.ExecuteNonQuery()
            ' Zero rows, for example a ditta mismatch under UsaDitta, fails with the pratica key
            ' in the message.
            If righe <> 1 Then
                Throw New Exception("er_ControllaStatoPratica_ModificaStato_" & Pratica.Chiave)
            End If

            Return Pratica.Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Deletion spans two databases, azienda and archivio, each with its own connection and
    ''' transaction; both are passed to the inner overload and committed only if it returns True.
    ''' </summary>
    Public Function EliminaPratica(ByVal Chiave As Integer, ByVal UsaDitta As Boolean, ByVal ListaParametriCespiti As Dictionary(Of String, String)) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing

        Dim DBDataArchivio As New Odbc.OdbcConnection
        Dim DBTranArchivio As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBTran = DBData.BeginTransaction()

            DBDataArchivio.ConnectionString = Login.DBArchivioString
            DBDataArchivio.Open()

            DBTranArchivio = DBDataArchivio.BeginTransaction()

            If Not EliminaPratica(DBData, DBTran, DBDataArchivio, DBTranArchivio, Chiave, UsaDitta, ListaParametriCespiti) Then
                Throw New Exception("er_EliminaPratica_" & Chiave)
            End If

            ' The azienda transaction is committed first and DBTran is then cleared, so if the
            ' archive commit fails the catch block does not roll back a transaction that is
            ' already committed; only the archive side is then rolled back.
            DBTran.Commit()
            DBTran = Nothing
            DBData.Close()
            DBTranArchivio.Commit()
            DBDataArchivio.Close()

            Return True
        Catch ex As Exception
            ' Either transaction variable may still be Nothing if the failure happened while
            ' opening or beginning, so each rollback is guarded separately.
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            If DBTranArchivio IsNot Nothing Then
                DBTranArchivio.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Both connections are closed here whatever happened, unless they were already closed
            ' on the success path.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBDataArchivio.State <> ConnectionState.Closed Then DBDataArchivio.Close()
        End Try
    End Function

#End Region

End Class
