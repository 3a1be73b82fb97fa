' Walks the reporting hierarchy stored in an_hr_dipendenti (each row's RESPONSABILE names its
' manager's CODICE) and loads shift definitions from an_turni. It can list a manager's direct
' subordinates, climb from an employee to every manager above, find the first manager entitled to
' approve absences or overtime, detect cycles in a manager chain, and measure how deep the
' subordinate tree goes. Each lookup has three overloads: one opens and closes its own connection
' from Login.DBAziendaString, one takes an open connection, and one also takes a transaction
' (possibly Nothing) and does the real work. Failures are logged through Utility.LogRecord and
' become sentinel results (Nothing, "", False or Integer.MinValue), so callers must test the
' result rather than catch exceptions. Shared Login values (DipendenteHR, Azienda) change approval
' routing and company filtering.
Imports TelnoVan.DataBase
Imports TelnoVan.DateTimeUtils
Imports TelnoVan.GenericUtils
Imports TelnoVan.StringCipher
Imports TelnoVan.Extensions.StringExtensions
Imports ConvalidateSerialKey
Imports System.Web.Script.Serialization
Imports FileManager
Imports System.Data.Odbc
Imports System.Web
Imports System.Xml.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports Siberix.ReportWriter

Partial Public Class FunzioniHR


#Region "Assenze Progrmmate"

    ''' <summary>
    ''' Self-contained overload: owns the connection, closes it on success, and the Finally block
    ''' closes it again if an exception struck after Open. Returns Nothing on any failure.
    ''' </summary>
    Public Function RecuperaListaDipendentiSottopostiDaResponsabile(ByVal CodiceResponsabile As String, _
                                                                    ByVal EscludiAnnullati As Boolean) As ArrayList

        Dim CLDati As New OdbcConnection
        Try
            CLDati.ConnectionString = Login.DBAziendaString
            CLDati.Open()

            Dim ListaDipendenti As ArrayList
            ListaDipendenti = RecuperaListaDipendentiSottopostiDaResponsabile(CLDati, Nothing, CodiceResponsabile, EscludiAnnullati)

            CLDati.Close()

            Return ListaDipendenti

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If CLDati.State <> ConnectionState.Closed Then CLDati.Close()
        End Try

    End Function


    ''' <summary>
    ''' Runs on the caller's open connection without a transaction; the connection is passed ByRef
    ''' but never reassigned here.
    ''' </summary>
    Public Function RecuperaListaDipendentiSottopostiDaResponsabile(ByRef DBData As OdbcConnection, _
                                                                    ByVal CodiceResponsabile As String, _
                                                                    ByVal EscludiAnnullati As Boolean) As ArrayList

        Try

            Dim ListaDipendenti As ArrayList
            ListaDipendenti = RecuperaListaDipendentiSottopostiDaResponsabile(DBData, Nothing, CodiceResponsabile, EscludiAnnullati)

            Return ListaDipendenti

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Returns only direct subordinates, one level down, as trimmed-free strings in reader order;
    ''' an empty list means the manager has none, Nothing means an error.
    ''' </summary>
    Public Function RecuperaListaDipendentiSottopostiDaResponsabile(ByRef DBData As OdbcConnection, _
                                                                    ByRef DBDataTran As OdbcTransaction, _
                                                                    ByVal CodiceResponsabile As String, _
                                                                    ByVal EscludiAnnullati As Boolean) As ArrayList

        Try
            Dim SQLScript As String

            ' CODICE<>RESPONSABILE drops a row whose manager is itself, so a top-level manager
            ' that points to itself is not listed among its own subordinates.
            SQLScript = "SELECT CODICE FROM an_hr_dipendenti WHERE RESPONSABILE='" & Utility.ValidateString((CodiceResponsabile & ""), TelnoVan.TelnoVan.MatchType.PartialExactMatch) & "' AND CODICE<>RESPONSABILE"
            ' Annulled rows are those with a non-empty STATO; when asked, only rows with null or
            ' empty STATO are kept.
            If EscludiAnnullati Then SQLScript = SQLScript & " AND (STATO IS NULL OR STATO = '')"

            Dim DRDipendente As IDataReader
            DRDipendente = Utility.GetIDataReader(DBData, DBDataTran, SQLScript)
            ' A missing reader is turned into an exception so the failing SQL text reaches the
            ' log.
            If DRDipendente Is Nothing Then Throw New Exception("er_GetIDataReader_" & SQLScript)

            Dim ListaDipendenti As ArrayList

            ListaDipendenti = New ArrayList

            While DRDipendente.Read
                ' Appending "" turns a DBNull code into an empty string instead of failing.
                ListaDipendenti.Add(DRDipendente("CODICE") & "")
            End While
            DRDipendente.Close()

            Return ListaDipendenti

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    

    Public Function RecuperaListaResponsabiliDipendente(ByVal CodiceDipendente As String) As List(Of String)

        Dim CLDati As New OdbcConnection
        Try
            CLDati.ConnectionString = Login.DBAziendaString
            CLDati.Open()

            Dim ListaResponsabili As List(Of String)
            ListaResponsabili = RecuperaListaResponsabiliDipendente(CLDati, Nothing, CodiceDipendente)

            CLDati.Close()

            Return ListaResponsabili

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If CLDati.State <> ConnectionState.Closed Then CLDati.Close()
        End Try

    End Function


    Public Function RecuperaListaResponsabiliDipendente(ByRef DBData As OdbcConnection, _
                                                        ByVal CodiceDipendente As String) As List(Of String)

        Try

            Dim ListaResponsabili As List(Of String)
            ListaResponsabili = RecuperaListaResponsabiliDipendente(DBData, Nothing, CodiceDipendente)

            Return ListaResponsabili

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Climbs the chain: each pass reads the manager of the current code and then moves to that
    ''' manager. Example: A→B, B→C, C→C gives [B, C]; the third read returns C again, which is
    ''' already listed, so the loop stops. The starting employee appears only if the chain leads
    ''' back to it, e.g. A→A gives [A].
    ''' </summary>
    Public Function RecuperaListaResponsabiliDipendente(ByRef DBData As OdbcConnection, _
                                                        ByRef DBDataTran As OdbcTransaction, _
                                                        ByVal CodiceDipendente As String) As List(Of String)

        Try
            Dim SQLScript As String
            Dim ListaResponsabili As New List(Of String)

            SQLScript = "SELECT RESPONSABILE FROM an_hr_dipendenti WHERE CODICE = '{0}'"

            ' One command is reused; its text is rebuilt on every pass with the new code.
            Dim OCComando As New OdbcCommand("", DBData, DBDataTran)

            Dim Responsabile As Object

            Do

                OCComando.CommandText = String.Format(SQLScript, Utility.ValidateSQL(CodiceDipendente))
                ' ExecuteScalar yields the first column of the first row, or Nothing when no row
                ' matches.
                Responsabile = OCComando.ExecuteScalar

                ' Stops on no row, a null manager, or a repeat; the Contains check is what
                ' guarantees the loop ends when the hierarchy contains a cycle.
                If Responsabile Is Nothing OrElse _
                    Responsabile Is DBNull.Value OrElse _
                    ListaResponsabili.Contains(Responsabile) Then

                    Exit Do
                Else

                    ListaResponsabili.Add(Responsabile)
                    CodiceDipendente = Responsabile
                End If

            Loop

            Return ListaResponsabili

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Self-contained overload; owns the connection and returns Nothing on its own failure, while
    ''' the worker overload returns "".
    ''' </summary>
    Function RecuperaPrimoResponsabilePerApprovazione(ByVal CodiceDipendente As String, _
                                                      ByVal CodiceDipendenteOri As String, _
                                                      ByVal TipoApprovazione As TipoGiust) As String

        Dim CLDati As New OdbcConnection
        Try
            CLDati.ConnectionString = Login.DBAziendaString
            CLDati.Open()

            Dim PriimoResponsabilePerAppr As String
            PriimoResponsabilePerAppr = RecuperaPrimoResponsabilePerApprovazione(CLDati, Nothing, CodiceDipendente, CodiceDipendenteOri, TipoApprovazione)

            CLDati.Close()

            Return PriimoResponsabilePerAppr

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If CLDati.State <> ConnectionState.Closed Then CLDati.Close()
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's connection without a transaction.
    ''' </summary>
    Function RecuperaPrimoResponsabilePerApprovazione(ByRef DBData As OdbcConnection, _
                                                      ByVal CodiceDipendente As String, _
                                                      ByVal CodiceDipendenteOri As String, _
                                                      ByVal TipoApprovazione As TipoGiust) As String

        Try

            Dim PriimoResponsabilePerAppr As String
            PriimoResponsabilePerAppr = RecuperaPrimoResponsabilePerApprovazione(DBData, Nothing, CodiceDipendente, CodiceDipendenteOri, TipoApprovazione)

            Return PriimoResponsabilePerAppr

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the code of the first person, starting at CodiceDipendente and climbing managers,
    ''' whose flag for the requested type is not PermessoApprovazione.No and who is neither the
    ''' original requester nor the logged-in HR user. Example: requester E (flag No) reports to M
    ''' (flag enabled), so M is returned; if E's own flag were enabled, E is still skipped because
    ''' it equals CodiceDipendenteOri. Returns "" when the starting code has no row or on error.
    ''' </summary>
    Function RecuperaPrimoResponsabilePerApprovazione(ByRef DBData As OdbcConnection, _
                                                      ByRef DBDataTran As OdbcTransaction, _
                                                      ByVal CodiceDipendente As String, _
                                                      ByVal CodiceDipendenteOri As String, _
                                                      ByVal TipoApprovazione As TipoGiust) As String

        Try
            Dim PrimoResponsabilePerAppr As String = ""
            Dim TrovatoResponsabile As Boolean = True

            Dim SQLScript As String

            Dim ApprovazioneField As String = ""

            ' Only Assenze and Straordinari map to a flag column; any other TipoGiust leaves the
            ' field empty and raises the exception below, so the result is "".
            Select Case TipoApprovazione
                Case TipoGiust.Assenze
                    ApprovazioneField = "APPROVAZIONEPERMESSI"
                Case TipoGiust.Straordinari
                    ApprovazioneField = "APPROVAZIONESTRAORDINARI"
                Case Else
            End Select

            If ApprovazioneField.IsEmpty Then Throw New Exception("er_flagApprovazione_" & TipoApprovazione)

            ' When the logged-in user has an HR code and is not the employee being examined, the
            ' search may be redirected to the logged-in user.
            If Login.DipendenteHR <> "" AndAlso _
                CodiceDipendente <> Login.DipendenteHR Then

                Dim ListaSottoposti As ArrayList
                ListaSottoposti = RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile(DBData, DBDataTran, Login.DipendenteHR)
                If ListaSottoposti Is Nothing Then Throw New Exception("er_RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile_" & Login.DipendenteHR)

                ' If the employee sits anywhere in the logged-in user's subordinate tree, the
                ' search restarts from the logged-in user's own code and the direct lookup below
                ' is skipped. In that recursive call the codes are equal, so this block is
                ' bypassed, and the user is skipped by the approval test, so the approver comes
                ' from above the logged-in user.
                If ListaSottoposti.Contains(CodiceDipendente) Then
                    PrimoResponsabilePerAppr = RecuperaPrimoResponsabilePerApprovazione(DBData, DBDataTran, Login.DipendenteHR, CodiceDipendenteOri, TipoApprovazione)
                    TrovatoResponsabile = False
                End If

            End If

            If TrovatoResponsabile Then

                ' The type-specific flag column is aliased APPROVAZIONE so the test below works
                ' for both approval types.
                SQLScript = "SELECT CODICE, RESPONSABILE, " & ApprovazioneField & " AS APPROVAZIONE FROM an_hr_dipendenti"
                SQLScript = SQLScript & " WHERE CODICE='" & Utility.ValidateString((CodiceDipendente & ""), TelnoVan.TelnoVan.MatchType.PartialExactMatch) & "'"

                Dim dteDipendenti As IEnumerator(Of DataRow)
                dteDipendenti = Utility.GetIEnumerator(DBData, DBDataTran, SQLScript)
                If dteDipendenti Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQLScript)

                ' No matching row leaves the result as "".
                If dteDipendenti.MoveNext Then

                    ' Controllo sul responsabile: se ha i permessi abilitati ritorna il codice, altrimenti 
                    ' si sale di un livello nella catena gerarchica
                    If dteDipendenti.Current.Item("APPROVAZIONE") <> PermessoApprovazione.No AndAlso _
                        (dteDipendenti.Current.Item("CODICE") & "").Trim <> (CodiceDipendenteOri & "").Trim AndAlso _
                        CodiceDipendente <> Login.DipendenteHR Then

                        PrimoResponsabilePerAppr = (dteDipendenti.Current.Item("CODICE") & "").Trim

                    ElseIf (dteDipendenti.Current.Item("RESPONSABILE") & "").Trim <> "" AndAlso _
                        (dteDipendenti.Current.Item("RESPONSABILE") & "").Trim <> (dteDipendenti.Current.Item("CODICE") & "").Trim Then

                        PrimoResponsabilePerAppr = RecuperaPrimoResponsabilePerApprovazione(DBData, DBDataTran, (dteDipendenti.Current.Item("RESPONSABILE") & "").Trim, _
                                                                                            CodiceDipendenteOri, TipoApprovazione)

                    Else

                        ' In assenza di responsabili è demandata ad un gestore HR
                        PrimoResponsabilePerAppr = CodiceDipendente

                    End If

                End If

            End If

            Return PrimoResponsabilePerAppr

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The worker signals failure with "" rather than Nothing.
            Return ""
        End Try

    End Function


    ''' <summary>
    ''' Self-contained overload; a detected cycle is itself logged as an error by throwing. The
    ''' ByRef path string returns to the caller holding every code visited.
    ''' </summary>
    Function ControllaLoopResponsabili(ByVal Responsabile As String, _
                                        ByRef ListaResponsabiliAttraversati As String) As Boolean

        Dim CLDati As New OdbcConnection
        Try
            CLDati.ConnectionString = Login.DBAziendaString
            CLDati.Open()

            If ControllaLoopResponsabili(CLDati, Nothing, Responsabile, ListaResponsabiliAttraversati) = False Then
                Throw New Exception("er_ControllaLoopResponsabili_" & Responsabile)
            End If

            CLDati.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If CLDati.State <> ConnectionState.Closed Then CLDati.Close()
        End Try

    End Function


    ''' <summary>
    ''' Uses the caller's connection without a transaction.
    ''' </summary>
    Function ControllaLoopResponsabili(ByRef DBData As OdbcConnection, _
                                        ByVal Responsabile As String, _
                                        ByRef ListaResponsabiliAttraversati As String) As Boolean
        Try

            Return ControllaLoopResponsabili(DBData, Nothing, Responsabile, ListaResponsabiliAttraversati)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Follows managers upward, appending each code to a comma-separated path, and returns False as
    ''' soon as a manager is already on the path. Example: starting from A with an empty path gives
    ''' "A"; A's manager B is not in ",A," so recurse, giving "A,B"; B's manager A is found in
    ''' ",A,B," so the result is False. A row whose RESPONSABILE equals its own CODICE is reported
    ''' as a loop here.
    ''' </summary>
    Function ControllaLoopResponsabili(ByRef DBData As OdbcConnection, _
                                        ByRef DBDataTran As OdbcTransaction, _
                                        ByVal Responsabile As String, _
                                        ByRef ListaDipendentiAttraversati As String) As Boolean

        Try
            ' An empty code ends the chain successfully and leaves the path untouched.
            If (Responsabile & "").Trim = "" Then Return True

            ListaDipendentiAttraversati &= "," & (Responsabile & "").Trim

            ' Removes the leading comma left when the path started empty.
            If (ListaDipendentiAttraversati & "").StartsWith(",") Then ListaDipendentiAttraversati = (ListaDipendentiAttraversati & "").TrimStart(","c)

            Dim SQLScript As String

            'Se il dipendente è nello storico nella stessa azienda, nel caso di contratto ripetuto può comparire in più record nello storico
            'ed in questo caso lo storico non è unico e non se ne può recuperare il responsabile
            SQLScript = "SELECT RESPONSABILE FROM an_hr_dipendenti WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Utility.ValidateSQL(Login.Azienda & "") & "') AND (STATO IS NULL OR STATO = '') AND CODICE = '" & Utility.ValidateString((Responsabile & "").Trim, TelnoVan.TelnoVan.MatchType.PartialExactMatch) & "'"

            Dim OCComando As OdbcCommand = Nothing

            ' The transaction is attached only when one is supplied.
            If DBDataTran Is Nothing Then
                OCComando = New OdbcCommand(SQLScript, DBData)
            Else
                OCComando = New OdbcCommand(SQLScript, DBData, DBDataTran)
            End If

            Dim ResponsabileSuccessivo As String

            ' Appending "" maps both a missing row (Nothing) and a null manager (DBNull) to an
            ' empty string, which ends the walk with True.
            ResponsabileSuccessivo = (OCComando.ExecuteScalar & "").Trim
            If (ResponsabileSuccessivo & "").Trim <> "" Then

                ' Wrapping both sides in commas makes the match exact, so code A1 is not found
                ' inside A12.
                If ("," & ListaDipendentiAttraversati & ",").IndexOf("," & (ResponsabileSuccessivo & "").Trim & ",") > -1 Then
                    Return False
                Else
                    Return ControllaLoopResponsabili(DBData, DBDataTran, (ResponsabileSuccessivo & "").Trim, ListaDipendentiAttraversati)
                End If

            End If

            ' Reached when the chain ends: no active row for this company, or an empty manager.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try


    End Function

#End Region


#Region "Gestione Turni"

    ''' <summary>
    ''' Self-contained overload; returns Integer.MinValue on error, which callers must distinguish
    ''' from a real depth.
    ''' </summary>
    Function CalcolaLivelloMassimoSottoposto(ByVal Codice As String) As Integer

        Dim CLDati As New OdbcConnection(Login.DBAziendaString)
        Try
            CLDati.Open()

            Dim ResultLivelloMassimoSottoposto As Integer
            ResultLivelloMassimoSottoposto = CalcolaLivelloMassimoSottoposto(CLDati, Nothing, Codice)

            CLDati.Close()

            Return ResultLivelloMassimoSottoposto

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Integer.MinValue

        Finally
            If CLDati.State <> ConnectionState.Closed Then CLDati.Close()
        End Try


    End Function

    ''' <summary>
    ''' Uses the caller's connection without a transaction.
    ''' </summary>
    Function CalcolaLivelloMassimoSottoposto(ByRef DBData As OdbcConnection, _
                                             ByVal Codice As String) As Integer

        Try

            Dim ResultLivelloMassimoSottoposto As Integer
            ResultLivelloMassimoSottoposto = CalcolaLivelloMassimoSottoposto(DBData, Nothing, Codice)

            Return ResultLivelloMassimoSottoposto

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Integer.MinValue

        End Try

    End Function

    ''' <summary>
    ''' Builds the tree below Codice and returns how many levels of subordinates it has: 0 with
    ''' none, 1 when all are leaves.
    ''' </summary>
    Function CalcolaLivelloMassimoSottoposto(ByRef DBData As OdbcConnection, _
                                             ByRef DBDataTran As OdbcTransaction, _
                                             ByVal Codice As String) As Integer
        Try
            Dim Albero As AlberoResponsabile

            Albero = CompilaAlberoDipendenti(DBData, DBDataTran, Codice)
            If Albero Is Nothing Then Throw New Exception("er_CalcolaLivelloMassimoSottoposto_" & Codice)

            If Albero.Sottoposti.Count = 0 Then Return 0

            Return CalcolaLivelloMassimoSottoposto(Albero)

        Catch ex As Exception

            ' Unlike the other overloads, this path returns Integer.MinValue without logging.
            Return Integer.MinValue

        End Try


    End Function

    ''' <summary>
    ''' Depth is 1 plus the largest depth among children; leaf children add nothing beyond that 1.
    ''' Example: root → C → G: G is a leaf so C returns 1, and root takes Max(0, 1) + 1 = 2. Nothing
    ''' returns 0.
    ''' </summary>
    Private Function CalcolaLivelloMassimoSottoposto(ByVal Nodo As AlberoResponsabile) As Integer

        If Nodo Is Nothing Then Return 0

        Dim Result As Integer = 0

        For Each Nodo2 As AlberoResponsabile In Nodo.Sottoposti

            If Nodo2.Sottoposti.Count = 0 Then
                Result = Math.Max(Result, 0)
            Else
                Result = Math.Max(Result, CalcolaLivelloMassimoSottoposto(Nodo2))
            End If

        Next

        Return Result + 1


    End Function

    ''' <summary>
    ''' Copies the enumerator's current row into a new Turno; any missing column or failed
    ''' conversion is logged and returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaTurno(ByVal RigheDati As IEnumerator) As FunzioniHR.Turno

        Try
            Dim Result As New FunzioniHR.Turno

            Result.Codice = RigheDati.Current("CODICE")
            Result.Descrizione = RigheDati.Current("DESCRIZIONE")

            ' Time columns may arrive either as strings or as non-string values depending on the
            ' driver; strings are parsed with TimeSpan.Parse, anything else is assigned as is.
            Result.OraInizioTurno = If(Not TypeOf RigheDati.Current("ORAINIZIOTURNO") Is String, RigheDati.Current("ORAINIZIOTURNO"), TimeSpan.Parse(RigheDati.Current("ORAINIZIOTURNO")))
            Result.OraFineTurno = If(Not TypeOf RigheDati.Current("ORAFINETURNO") Is String, RigheDati.Current("ORAFINETURNO"), TimeSpan.Parse(RigheDati.Current("ORAFINETURNO")))

            Result.OraInizioPausa = If(Not TypeOf RigheDati.Current("ORAINIZIOPAUSA") Is String, RigheDati.Current("ORAINIZIOPAUSA"), TimeSpan.Parse(RigheDati.Current("ORAINIZIOPAUSA")))
            Result.OraFinePausa = If(Not TypeOf RigheDati.Current("ORAFINEPAUSA") Is String, RigheDati.Current("ORAFINEPAUSA"), TimeSpan.Parse(RigheDati.Current("ORAFINEPAUSA")))

            Result.TolleranzaInBef = RigheDati.Current("TOLLERANZAINBEF")
            Result.TolleranzaOutBef = RigheDati.Current("TOLLERANZAOUTBEF")
            Result.TolleranzaInAft = RigheDati.Current("TOLLERANZAINAFT")
            Result.TolleranzaOutAft = RigheDati.Current("TOLLERANZAOUTAFT")

            Result.TolleranzaInBefPausa = RigheDati.Current("TOLLERANZAINBEFPAUSA")
            Result.TolleranzaOutBefPausa = RigheDati.Current("TOLLERANZAOUTBEFPAUSA")
            Result.TolleranzaInAftPausa = RigheDati.Current("TOLLERANZAINAFTPAUSA")
            Result.TolleranzaOutAftPausa = RigheDati.Current("TOLLERANZAOUTAFTPAUSA")

            Result.Maggiorazioni = RigheDati.Current("MAGGIORAZIONI")

            Result.OreTeoriche = RigheDati.Current("ORETEORICHE")

            Return Result

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-contained overload; the Turno created on the next line is replaced by the worker's
    ''' result.
    ''' </summary>
    Function RecuperaTurno(ByVal Codice As String, ByVal filtraStato As Boolean) As Turno

        Dim CLDati As New OdbcConnection
        Try
            CLDati.ConnectionString = Login.DBAziendaString
            CLDati.Open()


            Dim TurnoRecuperato As New Turno
            TurnoRecuperato = RecuperaTurno(CLDati, Nothing, Codice, filtraStato)

            CLDati.Close()

            Return TurnoRecuperato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If CLDati.State <> ConnectionState.Closed Then CLDati.Close()
        End Try

    End Function

    ''' <summary>
    ''' filtraStato defaults to False, so annulled shifts are included unless asked otherwise.
    ''' </summary>
    Function RecuperaTurno(ByRef DBData As OdbcConnection, ByVal Codice As String, Optional ByVal filtraStato As Boolean = False) As Turno
        Try

            Dim TurnoRecuperato As New Turno
            TurnoRecuperato = RecuperaTurno(DBData, Nothing, Codice, filtraStato)

            Return TurnoRecuperato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the shift for the current company; rows with null or empty DITTA are shared by every
    ''' company. filtraStato keeps only rows with null or empty STATO.
    ''' </summary>
    Function RecuperaTurno(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String, ByVal filtraStato As Boolean) As Turno
        Try

            Dim SQLScript As String
            SQLScript = "SELECT * FROM an_turni WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Utility.ValidateSQL(Login.Azienda & "") & "')"
            If filtraStato Then
                SQLScript = SQLScript & "AND (STATO IS NULL OR STATO = '' ) "
            End If
            SQLScript = SQLScript & " AND CODICE = '" + Utility.ValidateString((Codice & "").Trim, TelnoVan.TelnoVan.MatchType.PartialExactMatch) + "'"

            Dim DTTurno As IEnumerator(Of DataRow)
            DTTurno = Utility.GetIEnumerator(DBData, DBDataTran, SQLScript)
            If DTTurno Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQLScript)

            ' With no matching row an empty Turno is returned rather than Nothing. If several rows
            ' match, the last one read wins; if mapping a row fails, the result becomes Nothing.
            RecuperaTurno = New Turno
            While DTTurno.MoveNext
                RecuperaTurno = RiempiStrutturaTurno(DTTurno)

            End While

        Catch ex As Exception
            ' Errors in the query or enumeration yield Nothing.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


#End Region

End Class
