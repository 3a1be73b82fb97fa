' Loads quality-control specification records from table dt_captco and decides whether a form may
' edit one by checking, taking or releasing its record lock. Most operations come as overloads
' that open their own ODBC connection, reuse a caller's connection, or also join a caller's
' transaction. The last overload does the work and the others only supply the connection and
' transaction. Every row read passes through RiempiStrutturaCapitolatoControllo, which maps
' columns onto a CapitolatoControllo. The assigned-specification lookup searches from the most
' specific match to the most generic, then fills unset inspection level, plan and AQL from
' supplier, product and global settings. Errors are logged with the current user and reported as
' False or Nothing rather than thrown.
Imports System.Globalization
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniControlloQualita

    ''' <summary>
    ''' Releases dt_captco locks held by this program, either for one session or for every session
    ''' of the login. The filter names no record key, so all locks matching the owner are released
    ''' at once. Returns False, after logging, when the lock utility reports failure.
    ''' </summary>
    Public Function SbloccaRecordCapitolatoControllo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal SbloccaInteroLogin As Boolean _
                                        , Optional ByVal SessionID As String = "SessionID") As Boolean
        Try

            Dim filtro As New Specialized.StringCollection
            ' The LIKE prefix on Login.IDLogin matches every USERINUSE value that begins with the
            ' login id, so locks from other sessions of the same login are released too.
            If SbloccaInteroLogin Then
                filtro.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                ' The literal "SessionID" is the default and means the current session; any other
                ' value names another session whose locks are to be cleared.
                If SessionID = "SessionID" Then
                    filtro.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    filtro.Add("USERINUSE='" & SessionID & "'")
                End If
            End If
            ' Restricting PRGINUSE leaves untouched any locks placed on the same table by other
            ' programs.
            filtro.Add("PRGINUSE='GestioneControlloQualita'")
            ' A False result is turned into an exception so that the single catch path logs it and
            ' returns False.
            If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_captco", filtro, False, "SessionID", "GestioneControlloQualita", True) Then
                Throw New Exception("er_DBRecordLock")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Opens its own connection and transaction and delegates the decision to the overload below.
    ''' It then commits, so any lock taken or released there is persisted. RecordLock is ByRef and
    ''' carries back the lock state read by that overload.
    ''' </summary>
    Public Function ImpostaModalitaCapitolatoControllo(ByVal ChiaveOrdine As Integer, ByRef RecordLock As RecordLock _
                                                       , Optional ByVal ModalitaDaImpostare As String = "") As ModalitaScheda
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The lock check and the lock change run in one transaction, so the rollback in the
            ' catch undoes a half-made lock change.
            DBdataTran = DBdata.BeginTransaction

            ImpostaModalitaCapitolatoControllo = ImpostaModalitaCapitolatoControllo(DBdata, DBdataTran, ChiaveOrdine, RecordLock, ModalitaDaImpostare)
            ' The inner overload decides Modify or ReadOnly; Nothing (0) comes only from its error path.
            If ImpostaModalitaCapitolatoControllo = Nothing Then Throw New Exception("er_ImpostaModalitaCapitolatoControllo")

            DBdataTran.Commit()

            DBdata.Close()
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' DBdata.State converts to True for any state other than Closed (0), so the connection
            ' is closed on every exit path, including after a rollback.
            If DBdata.State Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Chooses Modify or ReadOnly from the current lock on record ChiaveCapitolato and the
    ''' requested mode, compared case-insensitively. Example: if the record is unlocked and
    ''' "modifica" is requested, BloccaRecordCapitolatoControllo is called, giving Modify if it
    ''' succeeds and ReadOnly otherwise. A record locked by another session always gives ReadOnly.
    ''' An empty request on an unlocked record gives ReadOnly without locking.
    ''' </summary>
    Public Function ImpostaModalitaCapitolatoControllo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveCapitolato As Integer, ByRef RecordLock As RecordLock _
                                                       , Optional ByVal ModalitaDaImpostare As String = "") As ModalitaScheda
        Try

            Dim Modalita As New ModalitaScheda
            Dim filtro As New Specialized.StringCollection
            filtro.Add("CHIAVE=" & ChiaveCapitolato)
            ' RecordLock is ByRef, so the caller receives the holder details even when ReadOnly is
            ' chosen.
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, filtro, "dt_captco", True)
            If RecordLock.isLock Then
                ' When the lock is held by this very session, Modify is kept unless the caller
                ' asks to switch to view mode.
                If RecordLock.UserCode = Login.SessionID Then
                    If ModalitaDaImpostare.ToLower = "visualizza" Then
                        ' Switching to view releases every lock this session holds for this
                        ' program, not just this record. If the release fails, the form stays in
                        ' Modify because the lock is still held.
                        If SbloccaRecordCapitolatoControllo(DBdata, DBdataTran, False, "SessionID") Then
                            Modalita = ModalitaScheda.ReadOnly
                        Else
                            Modalita = ModalitaScheda.Modify
                        End If
                    Else
                        Modalita = ModalitaScheda.Modify
                    End If
                Else
                    Modalita = ModalitaScheda.ReadOnly
                End If
            Else
                If ModalitaDaImpostare.ToLower = "modifica" Then
                    If BloccaRecordCapitolatoControllo(DBdata, DBdataTran, ChiaveCapitolato) Then
                        Modalita = ModalitaScheda.Modify
                    Else
                        Modalita = ModalitaScheda.ReadOnly
                    End If
                Else
                    Modalita = ModalitaScheda.ReadOnly
                End If
            End If

            Return CType(Modalita, ModalitaScheda)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing converts to the enum value 0, which the wrapper above treats as failure.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Maps the row at RigheDati.Current onto a new CapitolatoControllo, so the caller must already
    ''' have called MoveNext. Columns are read through late binding. A missing column or an
    ''' unconvertible value raises an error that is logged and yields Nothing, and in the callers'
    ''' loops that Nothing replaces the record.
    ''' </summary>
    Private Function RiempiStrutturaCapitolatoControllo(ByVal RigheDati As IEnumerator) As CapitolatoControllo
        Try

            Return New CapitolatoControllo With {.Chiave = RigheDati.Current("CHIAVE") _
                                           , .Descrizione = RigheDati.Current("DESCRIZIONE") _
                                           , .Famiglia = RigheDati.Current("FAMIGLIA") _
                                           , .Prodotto = RigheDati.Current("PRODOTTO") _
                                           , .Intestatario = RigheDati.Current("INTESTATARIO") _
                                           , .FaseControllo = RigheDati.Current("FASECONTROLLO") _
                                           , .LivelloIspezione = RigheDati.Current("LIVELLOISPEZIONE") _
                                           , .AQL = RigheDati.Current("AQL") _
                                           , .Nota = RigheDati.Current("NOTA") _
                                           , .TipoControllo = RigheDati.Current("TIPOCONTROLLO") _
                                           , .pianoIspezione = RigheDati.Current("PIANOISPEZIONE") _
                                           }

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens a connection only for this read and closes it in Finally; no transaction is used.
    ''' </summary>
    Public Function RecuperaCapitolatoControllo(ByVal Chiave As Integer) As CapitolatoControllo
        Dim DBdata As New Odbc.OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DBdataTran As Odbc.OdbcTransaction = Nothing
            Return RecuperaCapitolatoControllo(DBdata, DBdataTran, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reuses an open connection that has no transaction; the caller keeps ownership and must close
    ''' it.
    ''' </summary>
    Public Function RecuperaCapitolatoControllo(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As CapitolatoControllo
        Try
            Dim DBdataTran As Odbc.OdbcTransaction = Nothing
            Return RecuperaCapitolatoControllo(DBdata, DBdataTran, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads the record whose CHIAVE equals Chiave. When no row matches, the empty
    ''' CapitolatoControllo created first is returned, so Nothing signals only an error. If several
    ''' rows matched, the last one read would win.
    ''' </summary>
    Public Function RecuperaCapitolatoControllo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As CapitolatoControllo
        Try

            Dim Capitolato As New CapitolatoControllo
            Dim sSQL As String
            sSQL = "SELECT * FROM dt_captco WHERE CHIAVE=" & Chiave

            Dim DBCommand As Odbc.OdbcCommand = Nothing
            ' Given a transaction, the command runs inside it and sees changes the caller has not
            ' yet committed.
            If DBdataTran Is Nothing Then
                DBCommand = New Odbc.OdbcCommand(sSQL, DBdata)
            Else
                DBCommand = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            Dim DBAdapter As New Odbc.OdbcDataAdapter(DBCommand)
            Dim dataTable As New DataTable()
            DBAdapter.Fill(dataTable)

            Dim RigaDati As System.Collections.IEnumerator = dataTable.Rows.GetEnumerator
            Do While RigaDati.MoveNext
                Capitolato = RiempiStrutturaCapitolatoControllo(RigaDati)
            Loop

            Return Capitolato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Works like the overload below, but opens and closes its own connection around the call.
    ''' </summary>
    Public Function RecuperaCapitolatoControlloAssegnato(ByVal Famiglia As String, ByVal Prodotto As String _
                                                         , ByVal Intestatario As String, ByVal FaseControllo As String, ByVal tipoControl As TipoControllo) As CapitolatoControllo
        Dim DBdata As New Odbc.OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DBdataTran As Odbc.OdbcTransaction = Nothing
            Return RecuperaCapitolatoControlloAssegnato(DBdata, DBdataTran, Famiglia, Prodotto, Intestatario, FaseControllo, tipoControl)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reuses an open connection without a transaction. Famiglia is ByRef here, but it is only
    ''' passed on ByVal, so it is not changed.
    ''' </summary>
    Public Function RecuperaCapitolatoControlloAssegnato(ByRef DBdata As Odbc.OdbcConnection, ByRef Famiglia As String, ByVal Prodotto As String _
                                                       , ByVal Intestatario As String, ByVal FaseControllo As String, ByVal tipoControl As TipoControllo) As CapitolatoControllo
        Try
            Dim DBdataTran As Odbc.OdbcTransaction = Nothing
            Return RecuperaCapitolatoControlloAssegnato(DBdata, DBdataTran, Famiglia, Prodotto, Intestatario, FaseControllo, tipoControl)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Finds the specification assigned to a product or family for a supplier, control phase and
    ''' control type, then completes unset sampling data. Up to four queries run in order, each only
    ''' if the previous one found no row: product with this supplier, product with no supplier,
    ''' family with this supplier, family with no supplier. Every query accepts rows for any company
    ''' or the current one, with empty STATO, and with TIPOCONTROLLO equal to the requested type or
    ''' 0.
    ''' </summary>
    Public Function RecuperaCapitolatoControlloAssegnato(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction _
                                                         , ByVal Famiglia As String, ByVal Prodotto As String, ByVal Intestatario As String, ByVal FaseControllo As String, ByVal tipoControl As TipoControllo) As CapitolatoControllo
        Try
            Dim Capitolato As New CapitolatoControllo
            ' These three values mark "not set": the later fallbacks fill any field still empty,
            ' at AQL 0 or at asDefault. When a row is found, the record is replaced by the row's
            ' values and the same test applies to them.
            Capitolato.LivelloIspezione = ""
            Capitolato.pianoIspezione = PianoIspezione.asDefault
            Capitolato.AQL = 0
            Dim sSQL As String

            sSQL = "SELECT * FROM dt_captco WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            sSQL = sSQL & " AND PRODOTTO=?"
            sSQL = sSQL & " AND FAMIGLIA=''"
            sSQL = sSQL & " AND INTESTATARIO=?"
            sSQL = sSQL & " AND FASECONTROLLO=?"
            ' The control type is concatenated as its numeric enum value, and rows with
            ' TIPOCONTROLLO 0 serve every type.
            sSQL = sSQL & " AND (TIPOCONTROLLO=" & tipoControl & " OR TIPOCONTROLLO=0)"

            Dim DBCommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCommand = New Odbc.OdbcCommand(sSQL, DBdata)
            Else
                DBCommand = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            ' ODBC binds "?" placeholders by position, so parameters must be added in placeholder
            ' order; the names given are not used for matching. Appending "" turns a Nothing
            ' argument into an empty string.
            DBCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            DBCommand.Parameters.AddWithValue("PRODOTTO", Prodotto & "")
            DBCommand.Parameters.AddWithValue("INTESTATARIO", Intestatario & "")
            DBCommand.Parameters.AddWithValue("FASECONTROLLO", FaseControllo & "")
            Dim DBAdapter As New Odbc.OdbcDataAdapter(DBCommand)
            Dim dataTable As New DataTable()
            DBAdapter.Fill(dataTable)

            Dim RigaDati As System.Collections.IEnumerator
            If dataTable.Rows.Count > 0 Then
                RigaDati = dataTable.Rows.GetEnumerator
                ' If more than one row matches, each overwrites the previous, so the last row
                ' returned is kept.
                Do While RigaDati.MoveNext
                    Capitolato = RiempiStrutturaCapitolatoControllo(RigaDati)
                Loop
            Else
                ' Second tier: the same product, but with a record valid for any supplier
                ' (INTESTATARIO='').
                sSQL = "SELECT * FROM dt_captco WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
                sSQL = sSQL & " AND PRODOTTO=?"
                sSQL = sSQL & " AND FAMIGLIA=''"
                sSQL = sSQL & " AND INTESTATARIO=''"
                sSQL = sSQL & " AND FASECONTROLLO=?"
                sSQL = sSQL & " AND (TIPOCONTROLLO=" & tipoControl & " OR TIPOCONTROLLO=0)"
                If DBdataTran Is Nothing Then
                    DBCommand = New Odbc.OdbcCommand(sSQL, DBdata)
                Else
                    DBCommand = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
                End If
                DBCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
                DBCommand.Parameters.AddWithValue("PRODOTTO", Prodotto & "")
                DBCommand.Parameters.AddWithValue("FASECONTROLLO", FaseControllo & "")
                DBAdapter = New Odbc.OdbcDataAdapter(DBCommand)
                dataTable = New DataTable()
                DBAdapter.Fill(dataTable)
                If dataTable.Rows.Count > 0 Then
                    RigaDati = dataTable.Rows.GetEnumerator
                    Do While RigaDati.MoveNext
                        Capitolato = RiempiStrutturaCapitolatoControllo(RigaDati)
                    Loop
                Else
                    ' The family tiers run only for a non-blank Famiglia and match family-wide
                    ' rows, which are stored with PRODOTTO=''.
                    If (Famiglia & "").Trim <> "" Then
                        sSQL = "SELECT * FROM dt_captco WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
                        sSQL = sSQL & " AND PRODOTTO=''"
                        sSQL = sSQL & " AND FAMIGLIA=?"
                        sSQL = sSQL & " AND INTESTATARIO=?"
                        sSQL = sSQL & " AND FASECONTROLLO=?"
                        sSQL = sSQL & " AND (TIPOCONTROLLO=" & tipoControl & " OR TIPOCONTROLLO=0)"
                        If DBdataTran Is Nothing Then
                            DBCommand = New Odbc.OdbcCommand(sSQL, DBdata)
                        Else
                            DBCommand = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
                        End If
                        DBCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
                        DBCommand.Parameters.AddWithValue("FAMIGLIA", Famiglia & "")
                        DBCommand.Parameters.AddWithValue("INTESTATARIO", Intestatario & "")
                        DBCommand.Parameters.AddWithValue("FASECONTROLLO", FaseControllo & "")
                        DBAdapter = New Odbc.OdbcDataAdapter(DBCommand)
                        dataTable = New DataTable()
                        DBAdapter.Fill(dataTable)
                        If dataTable.Rows.Count > 0 Then
                            RigaDati = dataTable.Rows.GetEnumerator
                            Do While RigaDati.MoveNext
                                Capitolato = RiempiStrutturaCapitolatoControllo(RigaDati)
                            Loop
                        Else
                            ' Fourth tier: a family-wide record valid for any supplier.
                            sSQL = "SELECT * FROM dt_captco WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
                            sSQL = sSQL & " AND PRODOTTO=''"
                            sSQL = sSQL & " AND FAMIGLIA=?"
                            sSQL = sSQL & " AND INTESTATARIO=''"
                            sSQL = sSQL & " AND FASECONTROLLO=?"
                            sSQL = sSQL & " AND (TIPOCONTROLLO=" & tipoControl & " OR TIPOCONTROLLO=0)"
                            If DBdataTran Is Nothing Then
                                DBCommand = New Odbc.OdbcCommand(sSQL, DBdata)
                            Else
                                DBCommand = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
                            End If
                            DBCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
                            DBCommand.Parameters.AddWithValue("FAMIGLIA", Famiglia & "")
                            DBCommand.Parameters.AddWithValue("FASECONTROLLO", FaseControllo & "")
                            DBAdapter = New Odbc.OdbcDataAdapter(DBCommand)
                            dataTable = New DataTable()
                            DBAdapter.Fill(dataTable)
                            If dataTable.Rows.Count > 0 Then
                                RigaDati = dataTable.Rows.GetEnumerator
                                Do While RigaDati.MoveNext
                                    Capitolato = RiempiStrutturaCapitolatoControllo(RigaDati)
                                Loop
                            End If
                        End If
                    End If
                End If
            End If

            ' Created once and used by both product-level fallbacks below; each lookup reuses this
            ' method's connection and transaction.
            Dim fProd As New FunzioniProdotti(Login)


            ' Supplier-specific values from RecuperaCOQU_LivelFor are tried first. This happens
            ' only for a matched record with a non-blank Intestatario and only for the two
            ' receiving control types. Each field is filled only if still unset, so values stored
            ' on the record take precedence.
            If Capitolato.Chiave > 0 Then
                If (Capitolato.LivelloIspezione = "" OrElse Capitolato.pianoIspezione = PianoIspezione.asDefault OrElse Capitolato.AQL = 0) AndAlso (Intestatario & "").Trim <> "" Then

                    Dim Liv As FunzioniProdotti.COQU_LivelFor = fProd.RecuperaCOQU_LivelFor(DBdata, DBdataTran, Prodotto, Intestatario)
                    If Liv.Chiave > 0 Then
                        Select Case tipoControl
                            Case TipoControllo.RiceFornitore
                                If Capitolato.LivelloIspezione = "" Then Capitolato.LivelloIspezione = Liv.CoAcquisti_Liv
                                If Capitolato.AQL = 0 Then Capitolato.AQL = Liv.CoAcquisti_AQL
                                If Capitolato.pianoIspezione = PianoIspezione.asDefault Then Capitolato.pianoIspezione = Liv.CoAcquisti_Pia
                            Case TipoControllo.RiceTerzista
                                If Capitolato.LivelloIspezione = "" Then Capitolato.LivelloIspezione = Liv.CoTerzisti_Liv
                                If Capitolato.AQL = 0 Then Capitolato.AQL = Liv.CoTerzisti_AQL
                                If Capitolato.pianoIspezione = PianoIspezione.asDefault Then Capitolato.pianoIspezione = Liv.CoTerzisti_Pia
                        End Select
                    End If
                End If
            End If

            If Capitolato.Chiave > 0 Then
                ' Next, the product's quality parameters fill whatever is still unset, using the
                ' field set that matches the control type. Generico, Riqualifica and
                ' FinaleProduzione all take the production values. Example: a RiceFornitore record
                ' with AQL 0 and no supplier AQL takes Par.CoAcquisti_AQL here.
                If (Capitolato.LivelloIspezione = "" OrElse Capitolato.pianoIspezione = PianoIspezione.asDefault OrElse Capitolato.AQL = 0) Then
                    Dim Par As FunzioniProdotti.ParametriControlloQualita = fProd.RecuperaParametriControlloQualitaDaCodiceProdotto(DBdata, DBdataTran, Prodotto)
                    If Par.Chiave > 0 Then
                        Select Case tipoControl
                            Case TipoControllo.Generico, TipoControllo.Riqualifica
                                If Capitolato.LivelloIspezione = "" Then Capitolato.LivelloIspezione = Par.CoProduzione_Liv
                                If Capitolato.AQL = 0 Then Capitolato.AQL = Par.CoProduzione_AQL
                                If Capitolato.pianoIspezione = PianoIspezione.asDefault Then Capitolato.pianoIspezione = Par.ControlloQualita_StoccaggioProduzione
                            Case TipoControllo.RiceFornitore
                                If Capitolato.LivelloIspezione = "" Then Capitolato.LivelloIspezione = Par.CoAcquisti_Liv
                                If Capitolato.AQL = 0 Then Capitolato.AQL = Par.CoAcquisti_AQL
                                If Capitolato.pianoIspezione = PianoIspezione.asDefault Then Capitolato.pianoIspezione = Par.ControlloQualita_RicezioneAcquisto
                            Case TipoControllo.RiceTerzista
                                If Capitolato.LivelloIspezione = "" Then Capitolato.LivelloIspezione = Par.CoTerzisti_Liv
                                If Capitolato.AQL = 0 Then Capitolato.AQL = Par.CoTerzisti_AQL
                                If Capitolato.pianoIspezione = PianoIspezione.asDefault Then Capitolato.pianoIspezione = Par.ControlloQualita_RicezioneContoLavoro
                            Case TipoControllo.FinaleProduzione
                                If Capitolato.LivelloIspezione = "" Then Capitolato.LivelloIspezione = Par.CoProduzione_Liv
                                If Capitolato.AQL = 0 Then Capitolato.AQL = Par.CoProduzione_AQL
                                If Capitolato.pianoIspezione = PianoIspezione.asDefault Then Capitolato.pianoIspezione = Par.ControlloQualita_StoccaggioProduzione
                            Case TipoControllo.inProduzione
                                If Capitolato.LivelloIspezione = "" Then Capitolato.LivelloIspezione = Par.CoFasiProduz_Liv
                                If Capitolato.AQL = 0 Then Capitolato.AQL = Par.CoFasiProduz_AQL
                                If Capitolato.pianoIspezione = PianoIspezione.asDefault Then Capitolato.pianoIspezione = Par.ControlloQualita_InProduzione
                        End Select
                    End If

                End If
            End If

            ' Last, the program-wide GestioneControlloQualita parameters supply defaults. Unlike
            ' the steps above, this runs even when no record matched, so an empty result can still
            ' carry a default level, plan and AQL. Blank parameter values are ignored.
            If Capitolato.LivelloIspezione = "" OrElse Capitolato.pianoIspezione = PianoIspezione.asDefault OrElse Capitolato.AQL = 0 Then
                Dim Par As Dictionary(Of String, String) = Utility.GetParameters("GestioneControlloQualita", "", True)
                If Capitolato.LivelloIspezione = "" AndAlso Par.ContainsKey("LIVELISPDEF") AndAlso (Par.Item("LIVELISPDEF") & "").Trim <> "" Then
                    Capitolato.LivelloIspezione = Par.Item("LIVELISPDEF")
                End If
                If Capitolato.pianoIspezione = PianoIspezione.asDefault AndAlso Par.ContainsKey("PIANOISPDEF") AndAlso (Par.Item("PIANOISPDEF") & "").Trim <> "" Then
                    ' PIANOISPDEF is stored as a number and converted to the plan value. A
                    ' non-numeric value raises an error, and the whole method then returns
                    ' Nothing.
                    Capitolato.pianoIspezione = CInt(Par.Item("PIANOISPDEF"))
                End If
                If Capitolato.AQL = 0 AndAlso Par.ContainsKey("VALAQLDEF") AndAlso (Par.Item("VALAQLDEF") & "").Trim <> "" Then
                    Dim nfi As New NumberFormatInfo
                    nfi.CurrencyDecimalSeparator = ","
                    ' The stored AQL may use a comma, which is replaced by a dot before parsing.
                    ' So "1,5" becomes 1.5, and "0.65" parses unchanged.
                    Capitolato.AQL = Decimal.Parse(Par.Item("VALAQLDEF").Replace(",", "."), nfi)
                End If
            End If

            Return Capitolato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens a connection, fetches the list from the transaction overload and returns the
    ''' ArrayList. No return type is declared, so callers receive it as Object; Nothing means an
    ''' error was logged.
    ''' </summary>
    Public Function RecuperaListaCapitlatiControlloAssegnati(ByVal Famiglia As String, ByVal Prodotto As String)
        Dim DBdata As New Odbc.OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DBdataTran As Odbc.OdbcTransaction = Nothing
            Dim dtCapitolatiAssegnati As ArrayList = RecuperaListaCapitlatiControlloAssegnati(DBdata, DBdataTran, Famiglia, Prodotto)


            DBdata.Close()

            Return dtCapitolatiAssegnati

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reuses the caller's open connection without a transaction; the caller keeps ownership of the
    ''' connection and closes it.
    ''' </summary>
    Public Function RecuperaListaCapitlatiControlloAssegnati(ByRef DBdata As Odbc.OdbcConnection, ByVal Famiglia As String, ByVal Prodotto As String)
        Try
            Dim DBdataTran As Odbc.OdbcTransaction = Nothing
            Dim dtCapitolatiAssegnati As ArrayList = RecuperaListaCapitlatiControlloAssegnati(DBdata, DBdataTran, Famiglia, Prodotto)



            Return dtCapitolatiAssegnati

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
End Class
