' Reads and updates medical-visit notices stored in dt_hr_dip_vismed_avv, and loads cost-team
' records from an_hr_squadrecosti. Overloads that take a connection and a transaction run inside
' the caller's transaction and leave commit or rollback to the caller. Overloads without them open
' their own connection from Login.DBAziendaString, run the transactional overload, then commit or
' roll back. Errors are logged with Utility.LogRecord and come back as False, an empty string or
' Nothing rather than being thrown. A notice is cancelled by setting its STATO to "A" and restored
' by setting STATO to an empty string.
Option Strict On
Option Explicit On

Imports TelnoVan.TelnoVan
Imports TelnoVan.TelnoVan.StrutturaLogin
Imports PWKernel.FunzioniHR.VisitaMedica
Imports PWKernel.FunzioniHR.AvvisoVisitaMedica
Imports PEC3.ServizioPEC
Imports PWKernel.FunzioniHR.DocumentiAnagraficiHR
Imports PWKernel.FunzioniHR.CampiPersonalizzabili
Imports PWKernel.FunzioniHR.MansioneAttrezzature
Imports PWKernel.FunzioniHR.OggettoCommessaHR
Partial Public Class FunzioniHR

    ''' <summary>
    ''' Deletes every notice row whose CHIAVEAVVISODEF equals the given default key, inside the
    ''' caller's transaction.
    ''' </summary>
    Public Function EliminaAvvisiVisitaMedicaDaDefault(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveAvvisoDef As Integer) As Boolean
        Try
            'Elimino gli avvisi base 
            Dim ListaCampiAnnullamento As New Specialized.StringCollection
            ListaCampiAnnullamento.Add(String.Concat("CHIAVEAVVISODEF = ", ChiaveAvvisoDef))

            ' Only -1 from DeleteRecord counts as a failure, so deleting zero rows still returns
            ' True.
            If Me.Utility.DeleteRecord(DBData, DBDataTran, "dt_hr_dip_vismed_avv", ListaCampiAnnullamento, True) = -1 Then
                Throw New Exception(String.Concat("er_EliminaAvvisiVisitaMedicaDaDefault_", ChiaveAvvisoDef))
            End If

            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function
    ''' <summary>
    ''' Counts the visit's notice rows that belong to the current company or to no company.
    ''' AvvisiDefault selects which kind is counted. True adds "CHIAVEAVVISODEF &lt;&gt; 0", which
    ''' counts rows copied from a default. False adds "= 0", which counts rows with no default key.
    ''' A query error also returns False, so the caller cannot tell an error apart from "no
    ''' notices".
    ''' </summary>
    Public Function PresentiAvvisiVisitaMedica(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveVisita As Integer, ByVal AvvisiDefault As Boolean) As Boolean
        Try
            'verifico prima se sono già stati creati gli avvisi dipendente
            Dim CmdCheck As String = "SELECT COUNT(*) FROM dt_hr_dip_vismed_avv WHERE (DITTA='' OR DITTA IS NULL OR DITTA=?)" _
                                      & " AND CHIAVEVISITA=" & ChiaveVisita
            CmdCheck &= " AND CHIAVEAVVISODEF " & If(AvvisiDefault, "<>", "=") & " 0"
            Dim CmdChk As New Odbc.OdbcCommand(CmdCheck, DBData, DBDataTran)
            ' When Login.Azienda is Nothing, "" is sent, and the blank-company condition already
            ' matches it.
            CmdChk.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim ValPresenti As Integer = CInt(CmdChk.ExecuteScalar)
            Return ValPresenti > 0
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the visit, reads the default notices defined for the visit's ChiaveAnagrafica, and
    ''' inserts one notice per default. The default's own key is passed as the last argument.
    ''' Nothing here checks whether copies already exist. If one insert fails, the rows inserted
    ''' before it stay in the caller's transaction until the caller rolls back.
    ''' </summary>
    Public Function CopiaAvvisiDefaultVisitaMedica(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveVisita As Integer) As Boolean
        Try
            Dim VisitaSel As VisitaMedica = RecuperaVisitaMedica(DBData, DBDataTran, ChiaveVisita)

            ' A key of zero or less from RecuperaVisitaMedica means the visit was not found, so no
            ' notices are copied.
            If VisitaSel.Chiave <= 0 Then
                Throw New Exception("er_RecuperaVisitaMedica_" & ChiaveVisita)
            End If

            'memorizzazione tabella avvisi default 
            Dim ListaAvvisiDefault As List(Of AvvisoAnagraficaVisita) = RecuperaListaAvvisiAnagraficaVisita(DBData, DBDataTran, VisitaSel.ChiaveAnagrafica)

            For Each avvisoDefault As AvvisoAnagraficaVisita In ListaAvvisiDefault
                Dim ChiaveAvviso As Integer = InserisciAvvisoVisitaMedica(DBData, DBDataTran, VisitaSel.Chiave, avvisoDefault.TipoAvviso, avvisoDefault.Periodo, avvisoDefault.TipoPeriodo, avvisoDefault.Messaggio, avvisoDefault.Chiave)

                If ChiaveAvviso <= 0 Then
                    Throw New Exception("er_InserisciAvvisoVisitaMedica_" & avvisoDefault.Chiave)
                End If
            Next

            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes any given state into STATO for one notice. The key is written as a quoted literal
    ''' here, while the other notice methods write it unquoted.
    ''' </summary>
    Public Function SettaStatoAvvisoVisitaMedica(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveAvviso As Integer, ByVal Stato As String) As Boolean
        Try
            Dim ListaCampiChiave As New Specialized.StringCollection
            ListaCampiChiave.Add("CHIAVE='" & ChiaveAvviso & "'")
            ' SetFlag must report exactly one updated row; zero rows, meaning an unknown key, is
            ' treated as a failure.
            If Me.Utility.SetFlag(DBData, DBDataTran, "dt_hr_dip_vismed_avv", Stato, "STATO", ListaCampiChiave) <> 1 Then
                Throw New Exception("er_RipristinaAvvisoDefaultVisMed")
            End If

            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function
    ''' <summary>
    ''' Standalone cancel: owns its connection and its transaction, and delegates the update to the
    ''' transactional overload.
    ''' </summary>
    Public Function AnnullaAvvisoVisitaMedica(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' A False result is turned into an exception so that the catch block rolls back the
            ' transaction.
            If AnnullaAvvisoVisitaMedica(DBdata, DBdataTran, Chiave) = False Then
                Throw New Exception("er_AnnullaAvvisoVisitaMedica_" & Chiave)
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, so in that case
            ' there is nothing to roll back.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            Me.Utility.LogRecord(ex, Login.Utente)

            Return False
        Finally
            ' Closes the connection when the exception path left it open; after a successful Close
            ' this check does nothing.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Cancels one notice by setting STATO to "A" within the caller's transaction. The call
    ''' succeeds only if exactly one row changed.
    ''' </summary>
    Public Function AnnullaAvvisoVisitaMedica(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim ListaCampiChiave As New Specialized.StringCollection
            ListaCampiChiave.Add("CHIAVE = " & Chiave)
            If Me.Utility.SetFlag(DBdata, DBdataTran, "dt_hr_dip_vismed_avv", "A", "STATO", ListaCampiChiave) <> 1 Then
                Throw New Exception("er_AnnullaAvvisoVisitaMedica_" & Chiave)
            End If

            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function
    ''' <summary>
    ''' Standalone restore, with the same connection and transaction handling as the standalone
    ''' cancel.
    ''' </summary>
    Public Function RipristinaAvvisoVisitaMedica(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If RipristinaAvvisoVisitaMedica(DBdata, DBdataTran, Chiave) = False Then
                Throw New Exception("er_RipristinaAvvisoVisitaMedica_" & Chiave)
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            ' The error is logged before the rollback; either way the method returns False.
            Me.Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Restores one notice by clearing STATO to an empty string, which reverses the "A" written by
    ''' the cancel method. Exactly one row must change.
    ''' </summary>
    Public Function RipristinaAvvisoVisitaMedica(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim ListaCampiChiave As New Specialized.StringCollection
            ListaCampiChiave.Add("CHIAVE=" & Chiave)
            If Me.Utility.SetFlag(DBData, DBDataTran, "dt_hr_dip_vismed_avv", "", "STATO", ListaCampiChiave) <> 1 Then
                Throw New Exception("er_RipristinaAvvisoVisitaMedica_" & Chiave)
            End If

            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a plain-text notification body with one block per entry in ListaChiaviAvvisi. Both
    ''' dictionaries must already hold each notice key and that notice's visit key. A missing key
    ''' throws, the exception is caught, and the whole body comes back as "". An empty list gives
    ''' "".
    ''' </summary>
    Public Function GeneraCorpoNotificaVisiteMediche(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ListaChiaviAvvisi As List(Of FunzioniHR.OggettoListaAvvisi), ByVal HashVisite As Generic.Dictionary(Of Integer, VisitaMedica), ByVal HashAvvisiVisite As Generic.Dictionary(Of Integer, AvvisoVisitaMedica)) As String
        Try
            ' Labels come from the HR application dictionary for Login.Lingua; a label missing
            ' from it falls back to its lookup key.
            Dim HashDictionary As Collections.Generic.Dictionary(Of String, String) = Utility.GetDictionary(Login.Lingua,
                                                                                Login.RootPath & "\PWNET\Applications\HR_GestDipendenti\Dictionary", "application")
            Dim CorpoNotifica As String = ""
            For Each av As FunzioniHR.OggettoListaAvvisi In ListaChiaviAvvisi
                Dim VisAvv As AvvisoVisitaMedica = HashAvvisiVisite(av.ChiaveAvv)

                ' The employee is resolved through the visit's CodiceDipendente, so that the
                ' person's name can be shown next to the visit.
                Dim AnagVis As DatiHrDipendente = PrelevaAnagraficaDatiHR(HashVisite(VisAvv.ChiaveVisita).CodiceDipendente)

                CorpoNotifica &= If(HashDictionary.ContainsKey("visita"), HashDictionary("visita"), "visita") & ": "
                CorpoNotifica &= HashVisite(VisAvv.ChiaveVisita).OggettoVisita
                ' One notice yields "visita: <OggettoVisita> (<Nome> <Cognome>)", a newline,
                ' "messaggio: <Messaggio>" and then two newlines that separate it from the next
                ' block.
                CorpoNotifica &= " (" & AnagVis.Nome & " " & AnagVis.Cognome & ")" & System.Environment.NewLine
                CorpoNotifica &= If(HashDictionary.ContainsKey("messaggio"), HashDictionary("messaggio"), "messaggio") & ": " & HashAvvisiVisite(av.ChiaveAvv).Messaggio
                CorpoNotifica &= System.Environment.NewLine & System.Environment.NewLine
            Next

            Return CorpoNotifica
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)

            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Maps the enumerator's current row into a SquadraCosti, so the caller must already have
    ''' called MoveNext successfully. A DBNull in any mapped column makes its conversion throw, and
    ''' then Nothing is returned.
    ''' </summary>
    Private Function RiempiStrutturaSquadraCosti(ByVal RigheDati As IEnumerator(Of DataRow)) As SquadraCosti
        Try
            Dim Val As New SquadraCosti
            With Val
                .Inuse = CBool(RigheDati.Current.Item("INUSE"))
                .UserInuse = CStr(RigheDati.Current.Item("USERINUSE"))
                .PrgInuse = CStr(RigheDati.Current.Item("PRGINUSE"))
                .PWData = CDate(RigheDati.Current.Item("PWDATA"))
                .PWUtente = CStr(RigheDati.Current.Item("PWUTENTE"))
                .PWProgramma = CStr(RigheDati.Current.Item("PWPROGRAMMA"))
                .Stato = CStr(RigheDati.Current.Item("STATO"))
                .Ditta = CStr(RigheDati.Current.Item("DITTA"))
                .Codice = CStr(RigheDati.Current.Item("CODICE"))
                .Descrizione = CStr(RigheDati.Current.Item("DESCRIZIONE"))
                .CostoOrario = CDec(RigheDati.Current.Item("COSTOORARIO"))
            End With

            Return Val
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads a cost team by code on a fresh connection with no transaction. A result with a null or
    ''' blank Codice is treated as not found and yields Nothing.
    ''' </summary>
    Public Function RecuperaSquadraCosti(ByVal Codice As String) As SquadraCosti
        Dim DBData As New Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            Dim dRes As SquadraCosti = RecuperaSquadraCosti(DBData, Nothing, Codice)

            ' The inner overload returns an empty SquadraCosti when no row matches, so a blank
            ' Codice means nothing was found. If the inner overload returns Nothing, reading
            ' Codice throws, and that also ends in Nothing.
            If If(dRes.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaSquadraCosti_" & Codice)

            DBData.Close()

            Return dRes
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Convenience overload for a connection that has no open transaction; it passes Nothing as the
    ''' transaction.
    ''' </summary>
    Public Function RecuperaSquadraCosti(ByRef DBData As Odbc.OdbcConnection, ByVal Codice As String) As SquadraCosti
        Try
            Return RecuperaSquadraCosti(DBData, Nothing, Codice)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Queries by code with a bound parameter, after trimming and filtering the code.
    ''' </summary>
    Public Function RecuperaSquadraCosti(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Codice As String) As SquadraCosti
        Try

            Dim cmdText As String = "SELECT * FROM an_hr_squadrecosti" _
                                    & " WHERE CODICE = ?"
            Dim CodiceFiltrato As String = Me.Utility.ValidateString(If(Codice, "").Trim, TelnoVan.TelnoVan.MatchType.barra) 'filtro la barra perché screditerebbe l'uniqueid

            Dim CmdSel As New Odbc.OdbcCommand(cmdText, DBData, DBDataTran)
            CmdSel.Parameters.AddWithValue("@CODICE", CodiceFiltrato)
            Dim TabellaDati As New DataTable
            Using AdapterSel As New Odbc.OdbcDataAdapter(CmdSel)
                AdapterSel.Fill(TabellaDati)
            End Using
            ' The rows are copied into a typed list so that the typed enumerator expected by
            ' RiempiStrutturaSquadraCosti can be used.
            Dim ListaRighe As New List(Of Data.DataRow)
            For Each Riga As Data.DataRow In TabellaDati.Rows
                ListaRighe.Add(Riga)
            Next

            Dim RigheDati As IEnumerator(Of Data.DataRow) = ListaRighe.GetEnumerator()
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator " & cmdText)
            ' When no row matches, this empty instance is returned instead of Nothing; callers
            ' detect the "not found" case through its blank Codice.
            Dim dres As New SquadraCosti

            ' Only the first returned row is mapped, and any further rows are ignored.
            If RigheDati.MoveNext Then
                dres = RiempiStrutturaSquadraCosti(RigheDati)
            End If

            Return dres
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

End Class
