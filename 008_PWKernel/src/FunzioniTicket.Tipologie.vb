' Computes a ticket's alert thresholds, widens or reads planned date ranges between parent and
' child tickets, and loads or inserts ticket typologies from an_ticket_tipologia. Most public
' operations come as a chain of overloads. The shortest opens an ODBC connection from
' Login.DBAziendaString, then passes it, with Nothing as the transaction, to the overload that
' takes a connection and a transaction, and closes it in Finally. The longest overload holds the
' real logic, so callers already inside a transaction can join it. Dates are handled as yyyyMMdd
' integers. Errors are logged with Login.Utente and turned into Nothing, False or stResult.KO
' instead of being rethrown, so callers must check the returned value.
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports System.Data.Odbc
Imports System.Web
Imports Ionic.Zip
Imports System.IO.Directory
Partial Public Class FunzioniTicket

#Region "Scaglioni Alert (Conferma dopo X giorni lavorativi)"
    ''' <summary>
    ''' Calcola gli scaglioni di Alert in Giorni effettivi a partire dalla data inizio e la data fine prevista del ticket (per Assegnazioni e verifiche di scadenza)
    ''' </summary>
    ''' <param name="objTicket"></param>
    ''' <param name="objArgomento"></param>
    ''' <returns></returns>
    Public Function CalcolaScaglioniAlert(ByVal objTicket As Ticket, ByVal objArgomento As Argomento, Optional ByRef StrListaGGLavConfAlert As String = "") As ArrayList
        ' The connection is owned by this overload and only lives for this call; the delegated
        ' overload gets Nothing as transaction, so the calendar lookups run outside any
        ' transaction.
        Dim DBData As OdbcConnection = New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Sc As ArrayList = CalcolaScaglioniAlert(DBData, Nothing, objTicket, objArgomento, StrListaGGLavConfAlert)

            ' Closed explicitly on success; the Finally block checks State so it does not close
            ' again, and it still closes the connection when an exception skips this line.
            DBData.Close()

            Return Sc
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            CalcolaScaglioniAlert = Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Calcola gli scaglioni di Alert in Giorni effettivi a partire dalla data inizio e la data fine prevista del ticket (per Assegnazioni e verifiche di scadenza)
    ''' </summary>
    ''' <param name="objNewTicket"></param>
    ''' <param name="objArgomento"></param>
    ''' <returns></returns>
    Public Function CalcolaScaglioniAlert(ByRef DBData As OdbcConnection, ByRef DBDatatran As OdbcTransaction, ByVal objNewTicket As Ticket, ByVal objArgomento As Argomento, Optional ByRef StrListaGGLavConfAlert As String = "") As ArrayList
        ' The alert configuration string has the shape "a-b;c-d": the part before ';' holds the
        ' first and second start alerts, and the part after holds the first and second end alerts,
        ' all in working days. For example, "3-1;5-2" gives GGAlert1INI=3, GGAlert2INI=1,
        ' GGAlert1FIN=5 and GGAlert2FIN=2. The returned list has one entry per threshold used,
        ' with end-based entries first.
        Try
            Dim sc As New ArrayList
            Dim FC As New FunzioniCalendario(Login)
            Dim DateTimeInizioPrevisto As Date = Nothing
            ' An unset or invalid start date leaves the variable at the Date default, and the
            ' start-based alerts are then skipped further down.
            If objNewTicket.DataInizioPrevista > 0 And Utility.IsDate(objNewTicket.DataInizioPrevista) Then DateTimeInizioPrevisto = Date.ParseExact(objNewTicket.DataInizioPrevista.ToString, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)

            Dim DateTimeFinePrevista As Date = Nothing
            If objNewTicket.DataFinePrevista > 0 And Utility.IsDate(objNewTicket.DataFinePrevista) Then DateTimeFinePrevista = Date.ParseExact(objNewTicket.DataFinePrevista.ToString, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)

            Dim GGAlert1INI As Integer = 0
            Dim GGAlert2INI As Integer = 0
            Dim GGAlert1FIN As Integer = 0
            Dim GGAlert2FIN As Integer = 0
            Dim ListaGGAlert1INI As String = ""
            Dim ListaGGAlert2FIN As String = ""

            ' The exact value "-;-" means no per-ticket setting, so the Argomento defaults are
            ' used. Any other value is parsed positionally. It must contain ';' and, on each side,
            ' '-', because the Split indexes below would otherwise fail and the method would log
            ' the error and return Nothing.
            If objNewTicket.ListaGGLavorativiConfAlert <> "-;-" Then
                ' A value is taken only when it is non-blank and greater than zero, so blanks,
                ' zeros and negatives leave the alert at 0 (disabled). Non-numeric text makes
                ' Integer.Parse throw, and the whole result becomes Nothing.
                If If(objNewTicket.ListaGGLavorativiConfAlert, "").Trim <> "" AndAlso If(objNewTicket.ListaGGLavorativiConfAlert.Split(";")(0).Split("-")(0), "").Trim <> "" AndAlso Integer.Parse(If(objNewTicket.ListaGGLavorativiConfAlert.Split(";")(0).Split("-")(0), "").Trim) > 0 Then
                    GGAlert1INI = Integer.Parse(If(objNewTicket.ListaGGLavorativiConfAlert.Split(";")(0).Split("-")(0), "").Trim)
                End If
                If If(objNewTicket.ListaGGLavorativiConfAlert, "").Trim <> "" AndAlso If(objNewTicket.ListaGGLavorativiConfAlert.Split(";")(0).Split("-")(1), "").Trim <> "" AndAlso Integer.Parse(If(objNewTicket.ListaGGLavorativiConfAlert.Split(";")(0).Split("-")(1), "").Trim) > 0 Then
                    GGAlert2INI = Integer.Parse(If(objNewTicket.ListaGGLavorativiConfAlert.Split(";")(0).Split("-")(1), "").Trim)
                End If

                If If(objNewTicket.ListaGGLavorativiConfAlert, "").Trim <> "" AndAlso If(objNewTicket.ListaGGLavorativiConfAlert.Split(";")(1).Split("-")(0), "").Trim <> "" AndAlso Integer.Parse(If(objNewTicket.ListaGGLavorativiConfAlert.Split(";")(1).Split("-")(0), "").Trim) > 0 Then
                    GGAlert1FIN = Integer.Parse(If(objNewTicket.ListaGGLavorativiConfAlert.Split(";")(1).Split("-")(0), "").Trim)
                End If
                If If(objNewTicket.ListaGGLavorativiConfAlert, "").Trim <> "" AndAlso If(objNewTicket.ListaGGLavorativiConfAlert.Split(";")(1).Split("-")(1), "").Trim <> "" AndAlso Integer.Parse(If(objNewTicket.ListaGGLavorativiConfAlert.Split(";")(1).Split("-")(1), "").Trim) > 0 Then
                    GGAlert2FIN = Integer.Parse(If(objNewTicket.ListaGGLavorativiConfAlert.Split(";")(1).Split("-")(1), "").Trim)
                End If
            Else
                ' When defaults are used, the output string built below reports these default
                ' values, not the "-;-" sentinel.
                GGAlert1INI = objArgomento.GGAlert1InizioDefault
                GGAlert2INI = objArgomento.GGAlert2InizioDefault
                GGAlert1FIN = objArgomento.GGAlert1FineDefault
                GGAlert2FIN = objArgomento.GGAlert2FineDefault
            End If

            ' Comparing with Nothing compares with the default Date, so this block runs only when
            ' an end date was actually parsed.
            If DateTimeFinePrevista > Nothing Then
                Dim GGEffettivi As Integer = 1
                If GGAlert1FIN > 0 Then
                    ' Converts the working-day count into effective days counted from the planned
                    ' end date through the calendar functions. The "F" suffix lets consumers tell
                    ' end-based thresholds from the start-based "I" ones; for example, a calendar
                    ' result of 7 is stored as "7F".
                    GGEffettivi = FC.RecuperaGGEffettiviDaGGlavorativi(DBData, DBDatatran, DateTimeFinePrevista, GGAlert1FIN, True)
                    sc.Add(GGEffettivi & "F")
                    ' The echo string records the configured working days, not the effective days
                    ' stored in the list.
                    ListaGGAlert2FIN &= GGAlert1FIN
                End If

                ' The separator is always appended once an end date exists, so a lone first alert
                ' gives "5-", a lone second alert gives "-2", and neither gives "-".
                ListaGGAlert2FIN &= "-"

                If GGAlert2FIN > 0 Then
                    GGEffettivi = FC.RecuperaGGEffettiviDaGGlavorativi(DBData, DBDatatran, DateTimeFinePrevista, GGAlert2FIN, True)
                    sc.Add(GGEffettivi & "F")
                    ListaGGAlert2FIN &= GGAlert2FIN
                End If
            End If

            ' Same procedure for the start date. Its entries go after any end entries, so the list
            ' holds at most four items.
            If DateTimeInizioPrevisto > Nothing Then
                Dim GGEffettivi As Integer = 1
                If GGAlert1INI > 0 Then
                    GGEffettivi = FC.RecuperaGGEffettiviDaGGlavorativi(DBData, DBDatatran, DateTimeInizioPrevisto, GGAlert1INI, True)
                    sc.Add(GGEffettivi & "I")
                    ListaGGAlert1INI &= GGAlert1INI
                End If

                ListaGGAlert1INI &= "-"

                If GGAlert2INI > 0 Then
                    GGEffettivi = FC.RecuperaGGEffettiviDaGGlavorativi(DBData, DBDatatran, DateTimeInizioPrevisto, GGAlert2INI, True)
                    sc.Add(GGEffettivi & "I")
                    ListaGGAlert1INI &= GGAlert2INI
                End If
            End If

            ' A section stays empty only when its date was missing; it is then written as "-". The
            ' ByRef output therefore keeps the "start;end" layout, for example "-;5-2" when there
            ' is no start date and end alerts of 5 and 2.
            If ListaGGAlert1INI = "" Then ListaGGAlert1INI = "-"
            If ListaGGAlert2FIN = "" Then ListaGGAlert2FIN = "-"
            StrListaGGLavConfAlert = ListaGGAlert1INI & ";" & ListaGGAlert2FIN

            Return sc
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            CalcolaScaglioniAlert = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Variant that takes the dates and the four working-day counts directly, skipping string
    ''' parsing and Argomento defaults. A date equal to the Date default skips its section, and
    ''' counts of zero or less skip that alert. The returned list and the output string are built
    ''' exactly as in the ticket-based overload.
    ''' </summary>
    Public Function CalcolaScaglioniAlert(ByRef DBData As OdbcConnection, ByRef DBDatatran As OdbcTransaction, ByVal DateTimeInizioPrevisto As Date, ByVal DateTimeFinePrevista As Date, ByVal GGAlert1INI As Integer, ByVal GGAlert2INI As Integer, ByVal GGAlert1FIN As Integer, ByVal GGAlert2FIN As Integer, Optional ByRef StrListaGGLavConfAlert As String = "") As ArrayList
        Try
            Dim sc As New ArrayList
            Dim FC As New FunzioniCalendario(Login)
            Dim ListaGGAlert1INI As String = ""
            Dim ListaGGAlert2FIN As String = ""
            If DateTimeFinePrevista > Nothing Then
                Dim GGEffettivi As Integer = 1
                If GGAlert1FIN > 0 Then
                    GGEffettivi = FC.RecuperaGGEffettiviDaGGlavorativi(DBData, DBDatatran, DateTimeFinePrevista, GGAlert1FIN, True)
                    sc.Add(GGEffettivi & "F")
                    ListaGGAlert2FIN &= GGAlert1FIN
                End If

                ListaGGAlert2FIN &= "-"

                If GGAlert2FIN > 0 Then
                    GGEffettivi = FC.RecuperaGGEffettiviDaGGlavorativi(DBData, DBDatatran, DateTimeFinePrevista, GGAlert2FIN, True)
                    sc.Add(GGEffettivi & "F")
                    ListaGGAlert2FIN &= GGAlert2FIN
                End If
            End If

            If DateTimeInizioPrevisto > Nothing Then
                Dim GGEffettivi As Integer = 1
                If GGAlert1INI > 0 Then
                    GGEffettivi = FC.RecuperaGGEffettiviDaGGlavorativi(DBData, DBDatatran, DateTimeInizioPrevisto, GGAlert1INI, True)
                    sc.Add(GGEffettivi & "I")
                    ListaGGAlert1INI &= GGAlert1INI
                End If

                ListaGGAlert1INI &= "-"

                If GGAlert2INI > 0 Then
                    GGEffettivi = FC.RecuperaGGEffettiviDaGGlavorativi(DBData, DBDatatran, DateTimeInizioPrevisto, GGAlert2INI, True)
                    sc.Add(GGEffettivi & "I")
                    ListaGGAlert1INI &= GGAlert2INI
                End If
            End If

            If ListaGGAlert1INI = "" Then ListaGGAlert1INI = "-"
            If ListaGGAlert2FIN = "" Then ListaGGAlert2FIN = "-"
            StrListaGGLavConfAlert = ListaGGAlert1INI & ";" & ListaGGAlert2FIN

            Return sc
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            CalcolaScaglioniAlert = Nothing
        End Try
    End Function
#End Region

#Region "Sfora ticket figlio su ticket padre (FNC_sforaGannt..."
    ''' <summary>
    ''' Controlla, verifica e definisce l'espansione dell'intervallo date del ticket Padre ove il figlio sfori rispetto alle date del padre
    ''' </summary>
    ''' <param name="DataInizioPadre"></param>
    ''' <param name="DataFinePadre"></param>
    ''' <param name="DataInizioFiglio"></param>
    ''' <param name="DataFineFiglio"></param>
    ''' <param name="NewDataInizioPrevPadre"></param>
    ''' <param name="NewDataFinePrevPadre"></param>
    ''' <returns></returns>
    Public Function ControllaSforoDatePadreFiglio(ByVal DataInizioPadre As Integer, ByVal DataFinePadre As Integer, ByVal DataInizioFiglio As Integer, ByVal DataFineFiglio As Integer, ByRef NewDataInizioPrevPadre As Integer, ByRef NewDataFinePrevPadre As Integer) As Boolean
        ' The outputs are first set to the parent's own dates, so callers can use them even when
        ' nothing changes. The method returns True only if at least one bound moved. Because
        ' yyyyMMdd integers sort in calendar order, plain integer comparison decides which date is
        ' earlier.
        Try
            NewDataInizioPrevPadre = DataInizioPadre
            NewDataFinePrevPadre = DataFinePadre
            Dim Modificato As Boolean = False

            If Utility.IsDate(DataInizioPadre) Then
                ' A child starting before the parent pulls the parent start back to the child
                ' start.
                If Utility.IsDate(DataInizioFiglio) AndAlso NewDataInizioPrevPadre > DataInizioFiglio Then
                    NewDataInizioPrevPadre = DataInizioFiglio
                    Modificato = True
                End If
                ' Checked against the possibly updated start: if the child ends before the parent
                ' starts (for instance when the child start is invalid and was ignored), the
                ' parent start moves back to the child end.
                If Utility.IsDate(DataFineFiglio) AndAlso DataFineFiglio < NewDataInizioPrevPadre Then
                    NewDataInizioPrevPadre = DataFineFiglio
                    Modificato = True
                End If
            Else
                ' With no valid parent start, the child start is adopted as is; the child end is
                ' not considered for the start in this branch.
                If Utility.IsDate(DataInizioFiglio) Then
                    NewDataInizioPrevPadre = DataInizioFiglio
                    Modificato = True
                End If
            End If

            ' Mirror of the start logic: a child date after the parent end pushes the end forward.
            ' The child start is checked first, then the child end against the already updated
            ' value.
            If Utility.IsDate(DataFinePadre) Then
                If Utility.IsDate(DataInizioFiglio) AndAlso DataInizioFiglio > NewDataFinePrevPadre Then
                    NewDataFinePrevPadre = DataInizioFiglio
                    Modificato = True
                End If
                If Utility.IsDate(DataFineFiglio) AndAlso NewDataFinePrevPadre < DataFineFiglio Then
                    NewDataFinePrevPadre = DataFineFiglio
                    Modificato = True
                End If
            Else
                If Utility.IsDate(DataFineFiglio) Then
                    NewDataFinePrevPadre = DataFineFiglio
                    Modificato = True
                End If
            End If

            ' On an exception the ByRef outputs keep whatever was assigned before the failure
            ' while False is returned, so a False result does not guarantee untouched outputs.
            ControllaSforoDatePadreFiglio = Modificato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ControllaSforoDatePadreFiglio = False
        End Try
    End Function
    ''' <summary>
    ''' Recupera il range di data minima e massima di tutti i figli del ticket padre passato come parametro
    ''' </summary>
    ''' <param name="KPadre"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaRangeDate(ByVal KPadre As Integer, ByRef DataMin As Date, ByRef DataMax As Date) As stResult
        ' Owns its connection for this call only and runs the query with no transaction.
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()

            RecuperaRangeDate = RecuperaRangeDate(DBdata, Nothing, KPadre, DataMin, DataMax)

            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRangeDate = stResult.KO
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function
    ''' <summary>
    ''' Recupera il range di data minima e massima di tutti i figli del ticket padre passato come parametro
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="KPadre"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaRangeDate(ByRef DBdata As OdbcConnection, ByVal KPadre As Integer, ByRef DataMin As Date, ByRef DataMax As Date) As stResult
        Try
            ' Uses the caller's open connection without a transaction; the caller keeps ownership
            ' and must close it.
            RecuperaRangeDate = RecuperaRangeDate(DBdata, Nothing, KPadre, DataMin, DataMax)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRangeDate = stResult.KO
        End Try

    End Function
    ''' <summary>
    ''' Recupera il range di data minima e massima di tutti i figli del ticket padre passato come parametro
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="KPadre"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaRangeDate(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KPadre As Integer, ByRef DataMin As Date, ByRef DataMax As Date) As stResult
        Try
            ' The CTE named T is built by CreaSQL_CTE_AlberoTicketDiscendente over dt_ticket for
            ' KPadre. NULLIF turns unset (0) dates into NULL so MIN and MAX ignore them, and
            ' COALESCE returns 0 when no ticket in T has the date set.
            Dim strSQL As String = CreaSQL_CTE_AlberoTicketDiscendente(KPadre, "dt_ticket", False, "T") & " SELECT COALESCE(MAX(NULLIF(DATAFINEPREVISTA,0)),0) AS DATAMAX,COALESCE(MIN(NULLIF(DATAINIZIOPREVISTA,0)),0) AS DATAMIN FROM T"

            Dim c As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, strSQL, Nothing)
            ' An aggregate query with no GROUP BY yields one row, so NotFound is reached only if
            ' the enumerator produces no row at all.
            If c.MoveNext Then
                ' Appending "" turns a DBNull into a string before the DateFromString extension
                ' converts it; a 0 from COALESCE is passed through that same conversion.
                DataMin = (c.Current("DATAMIN") & "").DateFromString
                DataMax = (c.Current("DATAMAX") & "").DateFromString
                Return stResult.OK
            End If

            RecuperaRangeDate = stResult.NotFound
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRangeDate = stResult.KO
        End Try

    End Function
#End Region

#Region "Tipologie"
    ''' <summary>
    ''' Opens and owns its connection; returns Nothing when no row matches or when any step fails.
    ''' </summary>
    Public Function RecuperaTipologia(ByVal Codice As String) As Tipologia
        Dim DBData As OdbcConnection = New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Sp As Tipologia = RecuperaTipologia(DBData, Codice)

            DBData.Close()

            Return Sp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaTipologia = Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's connection with no transaction.
    ''' </summary>
    Public Function RecuperaTipologia(ByRef DBdata As OdbcConnection, ByVal Codice As String) As Tipologia
        Try
            Return RecuperaTipologia(DBdata, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaTipologia = Nothing
        End Try
    End Function


    Public Function RecuperaTipologia(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As Tipologia
        Try
            ' The code is embedded as a literal with apostrophes doubled. When UsaDittaNuovo is
            ' set, rows with no company, an empty company or the login company all match.
            Dim strSQL As String = "SELECT * FROM an_ticket_tipologia WHERE CODICE='" & (Codice & "").Replace("'", "''") & "'"
            If UsaDittaNuovo Then strSQL &= " AND ( DITTA IS NULL OR DITTA='' OR DITTA='" & (Login.Azienda & "").Replace("'", "''") & "') "

            Dim c As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, strSQL, Nothing)
            Dim Tip As Tipologia = Nothing
            ' Each matching row overwrites the previous one, so with several matches (for example
            ' a shared row and a company-specific row) the last row returned wins. The SQL has no
            ' ORDER BY, so that order is up to the database. With no rows the result stays
            ' Nothing.
            While c.MoveNext
                Tip = RiempiStrutturaTipologia(c)
            End While

            Return Tip
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaTipologia = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the insert overload inside its own transaction, so the whole insert is committed or
    ''' rolled back as a unit.
    ''' </summary>
    Public Function InserisciTipologia(ByVal Codice As String, _
                                             ByVal Descrizione As String, _
                                             ByVal DaApporvare As Boolean, _
                                             ByVal Categoria As Categoria, _
                                             ByVal AssegnaAppr As AssegnazioneApprovazione, _
                                             ByVal Icona As Integer, _
                                             ByVal PrevistoOrdineAcq As Boolean, _
                                             ByVal IsTipoGlobale As Boolean, _
                                             ByVal TipoDocAllegatoDefault As String, _
                                             ByVal UtenzeGestioneEsclusiva As String, _
                                             ByVal UtenzeVisualizzaAll As String, _
                                             ByVal ModUtilizzoEventualiPA As FunzioniParametriAggiuntivi.ModalitaGestione, _
                                             ByVal NomeEventualiPA As String, _
                                             ByVal ListaLingueDettagli As String, _
                                             ByVal FocusAutoParamAgg As Boolean, _
                                             ByVal InsDirettoParamAgg As Boolean, _
                                             ByVal GestisciOrari As Boolean, _
                                             ByVal EscludiDaRapp As Boolean, _
                                             ByVal TipoAvanz As TipoAvanzamento, _
                                             ByVal CaricoGiornaliero As Integer) As Boolean
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim Dbtran As OdbcTransaction = Nothing
        Try
            DBdata.Open()
            Dbtran = DBdata.BeginTransaction()

            ' A False result from the inner overload is turned into an exception so it reaches the
            ' single rollback path in Catch.
            If Not InserisciTipologia(DBdata, Dbtran, Codice, Descrizione, DaApporvare, Categoria, AssegnaAppr, Icona, PrevistoOrdineAcq, IsTipoGlobale, TipoDocAllegatoDefault, UtenzeGestioneEsclusiva, UtenzeVisualizzaAll, ModUtilizzoEventualiPA, NomeEventualiPA, ListaLingueDettagli, FocusAutoParamAgg, InsDirettoParamAgg, GestisciOrari, EscludiDaRapp, TipoAvanz, CaricoGiornaliero) Then Throw New Exception("er_InserisciTipologia")

            Dbtran.Commit()

            DBdata.Close()
            Return True
        Catch ex As Exception
            ' The transaction exists only if Open and BeginTransaction succeeded, hence the
            ' Nothing check before Rollback.
            If Dbtran IsNot Nothing Then Dbtran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            InserisciTipologia = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Delegates to the category overload; ObjTipo must not be Nothing.
    ''' </summary>
    Public Shared Function IsApproval(ByVal ObjTipo As Tipologia) As Boolean
        Return IsApproval(ObjTipo.Categoria)
    End Function

    Public Shared Function IsApproval(ByVal Categ As Categoria) As Boolean
        ' Six categories count as approval types. Any category added here must also be added to
        ' RecuperaListaCategorieApprovazione so that both stay consistent.
        Return Categ = Categoria.Approvazione OrElse Categ = Categoria.ApprovazioneAccesso OrElse Categ = Categoria.ApprovazionePermessi OrElse Categ = Categoria.ApprovazioneDocumenti OrElse Categ = Categoria.ApprovazioneAccessoPortale OrElse Categ = Categoria.ApprovazioneAccessoDashBoard
    End Function


    ''' <summary>
    ''' Builds a comma-separated list of the underlying numeric values of the same six approval
    ''' categories, in a form suited to an SQL IN clause.
    ''' </summary>
    Public Function RecuperaListaCategorieApprovazione() As String
        Try
            Return Categoria.Approvazione & "," & Categoria.ApprovazioneAccesso & "," & Categoria.ApprovazioneDocumenti & "," & _
            Categoria.ApprovazionePermessi & "," & Categoria.ApprovazioneAccessoPortale & "," & Categoria.ApprovazioneAccessoDashBoard
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaCategorieApprovazione = ""
        End Try
    End Function


    ''' <summary>
    ''' The caller must already have advanced the enumerator to a row. Several column names differ
    ''' from the property names (DAPPROVARE, INSPARAMAGGDIRETTAMENTE, ESCLUDIDARAPPORTINI, and
    ''' CARICOGIORNALIERO mapped to MinutiCaricoGiornaliero). Each value is implicitly converted to
    ''' its property type, so a DBNull or an incompatible value throws and the method returns
    ''' Nothing.
    ''' </summary>
    Private Function RiempiStrutturaTipologia(ByVal RigheDati As IEnumerator(Of DataRow)) As Tipologia
        Try
            Dim tg As New Tipologia With {.Codice = RigheDati.Current("CODICE"), .Descrizione = RigheDati.Current("DESCRIZIONE"), _
                               .DaApprovare = RigheDati.Current("DAPPROVARE"), .Categoria = RigheDati.Current("CATEGORIA"), _
                               .Icona = RigheDati.Current("ICONA"), .PrevistoOrdineAcq = RigheDati.Current("PREVISTOORDINEACQ"), .IsTipoGlobale = RigheDati.Current("ISTIPOGLOBALE"), _
                               .TipoDocAllegatoDefault = RigheDati.Current("TIPODOCDEFAULT"), _
                               .UtenzeGestioneEsclusiva = RigheDati.Current("UTENZEGESTIONEESCLUSIVA"), _
                               .UtenzeVisualizzaAll = RigheDati.Current("UTENZEVISUALIZZAALL"), _
                               .ModUtilizzoEventualiPA = RigheDati.Current("MODUTILIZZOEVENTUALIPA"), _
                               .NomeEventualiPA = RigheDati.Current("NOMEEVENTUALIPA"), _
                               .ListaLingueDettagli = RigheDati.Current("LISTALINGUEDETTAGLI"), _
                               .FocusAutoSuParamAgg = RigheDati.Current("FOCUSAUTOPARAMAGG"), _
                               .InsDirettoParamAgg = RigheDati.Current("INSPARAMAGGDIRETTAMENTE"), _
                               .GestisciOrari = RigheDati.Current("GESTISCIORARI"), _
                               .AssegnaApprovazione = RigheDati.Current("ASSEGNAAPPROVAZIONE"), _
                               .EscludiDaRapp = RigheDati.Current("ESCLUDIDARAPPORTINI"), _
                               .TipoAvanz = RigheDati.Current("TIPOAVANZAMENTO"), _
                               .MinutiCaricoGiornaliero = RigheDati.Current("CARICOGIORNALIERO")}
            Return tg
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RiempiStrutturaTipologia = Nothing
        End Try
    End Function

End Class
