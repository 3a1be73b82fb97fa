Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.Globalization
Imports TelnoVan.TelnoVan
Imports System.Math
Imports System.Data.OleDb
Imports System.IO
Imports System.Xml.Linq

Partial Public Class FunzioniTicket


    ''' <summary>
    ''' This works out the planned start and end of a ticket from its template, in working days
    ''' from the calendar. It returns False on any failure after logging it, and the ByRef
    ''' outputs may then hold values from a partial run.
    ''' </summary>
    Public Function CalcolaDateInizioFineTicketDaModello(ByRef DBDataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                                         ObjModello As TicketSave, ByVal DataInizio As Date, ByVal DataFine As Date,
                                                         ByRef DataInizioPrevista As Date, ByRef DataFinePrevista As Date,
                                                         Optional ByVal DataInizioPadre As Date = Nothing, Optional ByVal DataFinePadre As Date = Nothing) As Boolean

        Try

            Dim objFunzioniCalendario As New FunzioniCalendario(Login)

            Dim ModelloTicketOrigine As New TicketSave

            ' A positive TicketOrigine makes this a sub-ticket, and its origin template must
            ' exist, otherwise the whole calculation fails. With no origin,
            ' ModelloTicketOrigine stays a fresh TicketSave and the main-ticket branch below
            ' is taken.
            If ObjModello.TicketOrigine > 0 Then
                ModelloTicketOrigine = RecuperaModelloTicket(DBData, DBDataTran, ObjModello.TicketOrigine, False)
                If ModelloTicketOrigine.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaModelloTicket_" & ObjModello.TicketOrigine)
                End If
            End If

            Dim DataInizioPrevistaModello As Date = Nothing
            ' Template dates are stored as yyyyMMdd text. Date Nothing (Date.MinValue) is the
            ' "not set" marker in every comparison in this function.
            If Utility.IsDate(ObjModello.DataInizioPrevista) Then DataInizioPrevistaModello = Date.ParseExact(ObjModello.DataInizioPrevista, "yyyyMMdd", New DateTimeFormatInfo())
            Dim DataFinePrevistaModello As Date = Nothing
            If Utility.IsDate(ObjModello.DataFinePrevista) Then DataFinePrevistaModello = Date.ParseExact(ObjModello.DataFinePrevista, "yyyyMMdd", New DateTimeFormatInfo())

            If ModelloTicketOrigine.Chiave = 0 Then
                'caso ticket principale/padre
                If DataInizio = Nothing AndAlso DataFine = Nothing Then
                    'sto considerando le due date previste
                    DataInizioPrevista = DataInizioPrevistaModello
                    DataFinePrevista = DataFinePrevistaModello
                ElseIf DataFine = Nothing Then
                    'uso DataInizio e verifico le durate in gg lavorativi
                    DataInizioPrevista = DataInizio
                    ' The template's duration is used only when both of its dates are set.
                    ' Otherwise DataFinePrevista keeps whatever the caller passed in.
                    If DataInizioPrevistaModello <> Nothing AndAlso DataFinePrevistaModello <> Nothing Then
                        ' The template's working-day span becomes the duration projected
                        ' forward from the given start.
                        Dim intGiorniDiComposizione As Integer = objFunzioniCalendario.RecuperaGGlavorativiTraDate(DBDataRead, (DataInizioPrevistaModello), (DataFinePrevistaModello))
                        ' A zero span puts the end on the start without asking the calendar.
                        If intGiorniDiComposizione <> 0 Then
                            DataFinePrevista = objFunzioniCalendario.RecuperaDataTermineDaIntervalloGGlavorativi(DBDataRead, DataInizioPrevista, intGiorniDiComposizione, False)
                            ' The calendar signals failure by returning Nothing, which is
                            ' turned into an error here.
                            If DataFinePrevista = Nothing Then
                                Throw New Exception("er_RecuperaDataTermineDaIntervalloGGlavorativi_" & DataInizioPrevista & "_" & intGiorniDiComposizione)
                            End If
                        Else
                            DataFinePrevista = DataInizioPrevista
                        End If
                    End If
                ElseIf DataInizio = Nothing Then
                    'uso DataFine e verifico le durate in gg lavorativi
                    DataFinePrevista = DataFine
                    If DataInizioPrevistaModello <> Nothing AndAlso DataFinePrevistaModello <> Nothing Then
                        Dim intGiorniDiComposizione As Integer = objFunzioniCalendario.RecuperaGGlavorativiTraDate(DBDataRead, (DataInizioPrevistaModello), (DataFinePrevistaModello))
                        If intGiorniDiComposizione <> 0 Then
                            ' Passing True counts the working days backwards from the given
                            ' end. The error text shows the count negated to mark that
                            ' direction.
                            DataInizioPrevista = objFunzioniCalendario.RecuperaDataTermineDaIntervalloGGlavorativi(DBDataRead, DataFinePrevista, intGiorniDiComposizione, True)
                            If DataInizioPrevista = Nothing Then
                                Throw New Exception("er_RecuperaDataTermineDaIntervalloGGlavorativi_" & DataFinePrevista & "_" & (intGiorniDiComposizione * (-1)))
                            End If
                        Else
                            DataInizioPrevista = DataFinePrevista
                        End If
                    End If
                Else
                    'le date le conosco già entrambe (sarà sicuramente così all'inizio)
                    DataInizioPrevista = DataInizio
                    ' When both dates are given, they are used as they are and the template
                    ' dates are ignored.
                    DataFinePrevista = DataFine
                End If
            Else
                'caso di sottoticket
                'le date previste del modello origine
                Dim DataInizioPrevistaModelloOrigine As Date = Nothing
                If Utility.IsDate(ModelloTicketOrigine.DataInizioPrevista) Then DataInizioPrevistaModelloOrigine = Date.ParseExact(ModelloTicketOrigine.DataInizioPrevista, "yyyyMMdd", New DateTimeFormatInfo())
                Dim DataFinePrevistaModelloOrigine As Date = Nothing
                If Utility.IsDate(ModelloTicketOrigine.DataFinePrevista) Then DataFinePrevistaModelloOrigine = Date.ParseExact(ModelloTicketOrigine.DataFinePrevista, "yyyyMMdd", New DateTimeFormatInfo())

                'GGDiComposizioneModelloOrigine
                Dim GiorniDiCompModelloOrigine As Integer = 0

                ' The default start of a sub-ticket is the parent start, which may be Nothing.
                ' Later rules only move it, and the end-date block needs it set.
                DataInizioPrevista = DataInizioPadre
                ' When the parent starts and ends on the same day, the child gets that same
                ' end. Its start stays the parent start, and the end-date block below is
                ' skipped because DataFinePrevista is now set.
                If DataInizioPadre <> Nothing AndAlso DataInizioPadre = DataFinePadre Then
                    'Se la data Inizio e Fine del ticket Padre coincidono, la data fine è la stessa anche per i ticket figli coinvolti
                    DataFinePrevista = DataFinePadre
                ElseIf DataInizioPrevistaModello <> Nothing Then
                    'se ho impostato una data inizio prevista dal modello
                    If DataInizioPrevistaModelloOrigine <> Nothing Then
                        'e se la data inizio prevista modello origine è definita 
                        GiorniDiCompModelloOrigine = objFunzioniCalendario.RecuperaGGlavorativiTraDate(DBDataRead, (DataInizioPrevistaModelloOrigine), (DataInizioPrevistaModello))
                        ' This is the working-day distance from the origin template's start to
                        ' this template's start, reapplied from the parent's start. A zero
                        ' distance leaves the start on the parent start.
                        If GiorniDiCompModelloOrigine <> 0 Then
                            DataInizioPrevista = objFunzioniCalendario.RecuperaDataTermineDaIntervalloGGlavorativi(DBDataRead, DataInizioPadre, GiorniDiCompModelloOrigine, False)
                            If DataInizioPrevista = Nothing Then
                                Throw New Exception("er_RecuperaDataTermineDaIntervalloGGlavorativi_" & DataInizioPadre & "_" & GiorniDiCompModelloOrigine)
                            End If
                        End If
                    ElseIf DataInizioPadre <> Nothing AndAlso DataFinePadre <> Nothing Then
                        'se ho entrambe le date del padre, la data prevista inizio del modello viene usata solo se rientra tra di loro
                        If DataInizioPrevistaModello >= DataInizioPadre AndAlso DataInizioPrevistaModello <= DataFinePadre Then
                            'se è dentro tra le due date , allora va bene così
                            DataInizioPrevista = DataInizioPrevistaModello
                        End If
                    ElseIf DataInizioPadre <> Nothing Then
                        ' With only the parent start known, the template start is used only if
                        ' it is not before the parent start.
                        If DataInizioPrevistaModello >= DataInizioPadre Then
                            DataInizioPrevista = DataInizioPrevistaModello
                        End If
                    End If
                End If

                ' DataFinePrevista is ByRef and is not reset on this path. If the caller
                ' passes in a non-empty value, the whole end-date calculation is skipped
                ' unless the equal-parent-dates rule applies.
                If DataInizioPrevista <> Nothing AndAlso DataFinePrevista = Nothing Then

                    If DataInizioPrevistaModello <> Nothing AndAlso DataFinePrevistaModello <> Nothing Then
                        Dim GiorniDiCompModello As Integer = objFunzioniCalendario.RecuperaGGlavorativiTraDate(DBDataRead, (DataInizioPrevistaModello), (DataFinePrevistaModello))

                        Dim GiorniLavorativiModOrigine As Integer = 0
                        If DataInizioPrevistaModelloOrigine <> Nothing AndAlso DataFinePrevistaModelloOrigine <> Nothing Then
                            GiorniLavorativiModOrigine = objFunzioniCalendario.RecuperaGGlavorativiTraDate(DBDataRead, (DataInizioPrevistaModelloOrigine), (DataFinePrevistaModelloOrigine))
                        End If

                        ' The span stays 0 unless both parent dates are set. Both scaled
                        ' values then come out 0, so the start is not moved and the end falls
                        ' back to the start.
                        Dim GGTraPadre As Integer = 0
                        If DataInizioPadre <> Nothing AndAlso DataFinePadre <> Nothing Then
                            GGTraPadre = objFunzioniCalendario.RecuperaGGlavorativiTraDate(DBDataRead, DataInizioPadre, DataFinePadre)
                        End If

                        'calcolo GGDiComposizioneSottoticket (Opzionale) =(GGTraPadre*GiorniDiCompModelloOrigine)/GGLavorativiTraDate(DataInizioPrevistaModelloOrigine,DataFinePrevistaModelloOrigine)
                        Dim GiorniDiCompSottoticket As Integer = 0
                        ' The offset of this template from the origin template is scaled by
                        ' the parent's working span over the origin template's span. The guard
                        ' skips the division when the origin span is zero, and also when no
                        ' offset was computed in the start-date block above.
                        If GiorniDiCompModelloOrigine <> 0 AndAlso GiorniLavorativiModOrigine <> 0 Then
                            ' Floor truncates toward the lower whole day before the value goes
                            ' into an Integer. Example: parent span 20, offset 5, origin span
                            ' 10 gives Floor(100 / 10) = 10 working days from the parent
                            ' start.
                            GiorniDiCompSottoticket = Floor((GGTraPadre * GiorniDiCompModelloOrigine) / GiorniLavorativiModOrigine)
                        End If

                        ' This recomputes the start only when the scaled offset differs from
                        ' the unscaled one already applied from the parent start. A zero
                        ' result keeps the start chosen earlier.
                        If GiorniDiCompSottoticket <> 0 AndAlso GiorniDiCompSottoticket <> GiorniDiCompModelloOrigine Then
                            'Nuova data Inizio Prevista = RecuperaDataTermineDaIntervalloGGlavorativi(Date1, GGDiComposizioneSottoticket)
                            DataInizioPrevista = objFunzioniCalendario.RecuperaDataTermineDaIntervalloGGlavorativi(DBDataRead, DataInizioPadre, GiorniDiCompSottoticket, False)
                            If DataInizioPrevista = Nothing Then
                                Throw New Exception("er_RecuperaDataTermineDaIntervalloGGlavorativi_" & DataInizioPadre & "_" & GiorniDiCompSottoticket)
                            End If
                        End If
                        Dim GiorniFineSottoticket As Integer = 0
                        If GiorniLavorativiModOrigine <> 0 Then
                            ' The template's own duration is scaled by the same ratio and
                            ' counted from the start just chosen. Example: template 4 days,
                            ' parent 20, origin 10 gives 8 working days.
                            GiorniFineSottoticket = Floor((GGTraPadre * GiorniDiCompModello) / GiorniLavorativiModOrigine)
                        End If
                        If GiorniFineSottoticket <> 0 Then
                            'Nuova data Fine Prevista = RecuperaDataTermineDaIntervalloGGlavorativi(new data inizio, GGDiComposizioneSottoticket(originale))
                            DataFinePrevista = objFunzioniCalendario.RecuperaDataTermineDaIntervalloGGlavorativi(DBDataRead, DataInizioPrevista, GiorniFineSottoticket, False)
                            If DataFinePrevista = Nothing Then
                                Throw New Exception("er_RecuperaDataTermineDaIntervalloGGlavorativi_" & DataInizioPrevista & "_" & GiorniFineSottoticket)
                            End If
                        Else
                            DataFinePrevista = DataInizioPrevista
                        End If
                    ElseIf DataFinePrevistaModello <> Nothing Then
                        'se ho impostato una data fine prevista dal modello allora lascio tutta la data fine prevista padre come predefinita e vado a controllare se cade dentro all'intervallo begin date padre-end date padre
                        DataFinePrevista = DataFinePadre
                        If DataInizioPadre <> Nothing AndAlso DataFinePadre <> Nothing Then
                            If DataFinePrevistaModello >= DataInizioPadre AndAlso DataFinePrevistaModello <= DataFinePadre Then
                                DataFinePrevista = DataFinePrevistaModello
                            End If
                        ElseIf DataFinePadre <> Nothing Then 'cioè se end date padre è valorizzato e begin date padre è nothing allora dentro a end date padre
                            If DataFinePrevistaModello <= DataFinePadre Then
                                DataFinePrevista = DataFinePrevistaModello
                            End If
                            'se fine prevista modello cade dopo l'end date padre va messa comunque a end date padre
                        End If
                    End If

                    'Se ho un enddate padre e la data fine prevista è nothing oppure supera tale data allora attacco alla data Prevista fine quella del padre
                    If DataFinePadre <> Nothing AndAlso (DataFinePrevista = Nothing OrElse DataFinePrevista > DataFinePadre) Then
                        DataFinePrevista = DataFinePadre
                    End If

                End If

            End If

            Return True 'SUCCESSO

        Catch ex As Exception
            ' Every error is logged and swallowed, so callers see only the False result.
            Utility.LogRecord(ex, Login.Utente)
        End Try

        Return False
    End Function

    Private Function GeneraDescrizioneTicketModello(ByVal TestoBase As String, ByVal DTInizioPrev As Date, ByVal DTFinePrev As Date, ByVal HashPA As Dictionary(Of String, String)) As String

        Try

            Dim StrToReturn As String = ""

            ' Text without "{" is returned unchanged, including Nothing, so no replacement
            ' work is done.
            If (TestoBase Is Nothing) OrElse (TestoBase.Trim.IndexOf("{") = -1) Then
                Return TestoBase
            End If

            If TestoBase.Contains("{INIZIOPREV}") Then
                StrToReturn = ""
                ' An unset date removes the placeholder rather than leaving it in the text.
                If DTInizioPrev <> Nothing Then
                    ' In a .NET custom format, "/" is the current culture's date separator, so
                    ' the output follows the culture.
                    StrToReturn = DTInizioPrev.ToString("dd/MM/yyyy")
                End If
                TestoBase = TestoBase.Replace("{INIZIOPREV}", StrToReturn)
            End If

            If TestoBase.Contains("{FINEPREV}") Then
                StrToReturn = ""
                If DTFinePrev <> Nothing Then
                    StrToReturn = DTFinePrev.ToString("dd/MM/yyyy")
                End If
                TestoBase = TestoBase.Replace("{FINEPREV}", StrToReturn)
            End If

            If HashPA IsNot Nothing Then
                ' Custom keys are wrapped in braces and replaced in dictionary order, after
                ' the date placeholders. A value that itself contains "{Key}" can be replaced
                ' again by a later key.
                For Each ValoreHash As KeyValuePair(Of String, String) In HashPA
                    TestoBase = TestoBase.Replace("{" & ValoreHash.Key & "}", ValoreHash.Value)
                Next
            End If

            Return TestoBase

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

        ' On error this returns "", not the original text.
        Return ""
    End Function

    ''' <summary>
    ''' Questa funzione va a recuperare la descrizione del testo libero di un determinato modello Ticket per una specifica opzione e lingua
    ''' </summary>
    ''' <param name="CodiceParametro">Codice parametro aziendale</param>
    ''' <param name="ChiaveModello">Chiave Modello Ticket</param>
    ''' <param name="Lingua">Codice Lingua</param>
    ''' <param name="ForzaLingua">Parametro che se à true evita la ricerca per radice lingua (it_it, it_en)</param>
    ''' <returns>La Descrizione</returns>
    ''' <remarks></remarks>
    Public Function RecuperaDescrizioneTestoLiberoModello(ByVal CodiceParametro As String, ByVal ChiaveModello As Integer, ByVal Lingua As String, Optional ByVal ForzaLingua As Boolean = False) As String

        ' This uses its own connection on the company database, so it does not see uncommitted
        ' changes from another transaction.
        Dim DBDataRead As New OdbcConnection
        Try


            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()

            Dim DescrizioneTestoLibero As String = RecuperaDescrizioneTestoLiberoModello(DBDataRead, CodiceParametro, ChiaveModello, Lingua, ForzaLingua)

            DBDataRead.Close()

            Return DescrizioneTestoLibero

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBDataRead.State <> ConnectionState.Closed Then
                DBDataRead.Close()
            End If
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Questa funzione va a recuperare la descrizione del testo libero di un determinato modello Ticket per una specifica opzione e lingua
    ''' </summary>
    ''' <param name="CodiceParametro">Codice parametro aziendale</param>
    ''' <param name="ChiaveModello">Chiave Modello Ticket</param>
    ''' <param name="Lingua">Codice Lingua</param>
    ''' <param name="ForzaLingua">Parametro che se à true evita la ricerca per radice lingua (it_it, it_en)</param>
    ''' <returns>La Descrizione</returns>
    ''' <remarks></remarks>
    Public Function RecuperaDescrizioneTestoLiberoModello(ByRef DBData As OdbcConnection, ByVal CodiceParametro As String, ByVal ChiaveModello As Integer, ByVal Lingua As String, Optional ByVal ForzaLingua As Boolean = False) As String

        Try

            Dim LinguaFunction As New FunzioniLingue(Login)

            Dim DBDescrizione As String = "dt_ticket_save_text_desc"
            Dim Condizione As New Specialized.StringCollection
            Condizione.Add("CHIAVEMODELLO=" & ChiaveModello)
            Dim StringaLibera As String = ""

            ' A missing table is an error, so the caller gets Nothing rather than "".
            If Not Utility.DoesTableExists(DBData, Nothing, DBDescrizione, True) Then
                Throw New Exception("er_TabellaNonEsiste_" & DBDescrizione)
            End If

            If ForzaLingua Then
                ' The & "" turns a missing value into "", so Nothing from this function only
                ' ever means an error. ForzaLingua asks for the exact language code only.
                StringaLibera = LinguaFunction.RecuperaSingoloValore(DBData, DBDescrizione, CodiceParametro, Lingua, UsaDittaNuovo, Condizione) & ""
            Else
                StringaLibera = LinguaFunction.CalcolaDescrizioneInLingua_NoTabBase(DBData, DBDescrizione, CodiceParametro, Lingua, UsaDittaNuovo, Condizione) & ""
            End If

            Return StringaLibera

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Questa funzione permette di cambiare o inserire il testo libero di un determinato modello per una specifica opzione e lingua
    ''' </summary>
    ''' <param name="CodiceParametro">Codice parametro aziendale</param>
    ''' <param name="ChiaveModello">Chiave Modello Ticket</param>
    ''' <param name="Lingua">Codice Lingua</param>
    ''' <param name="Valore">Descrizione</param>
    ''' <returns>TRUE/FALSE</returns>
    ''' <remarks></remarks>
    Public Function CambiaDescrizioneTestoLiberoModello(ByVal CodiceParametro As String, ByVal ChiaveModello As Integer, ByVal Lingua As String, ByVal Valore As String) As Boolean

        Dim DBData As New OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' The inner function logs and returns False instead of throwing, so this check is
            ' what triggers the rollback.
            If Not CambiaDescrizioneTestoLiberoModello(DBData, DBDataTran, CodiceParametro, ChiaveModello, Lingua, Valore) Then
                Throw New Exception("er_CambiaDescrizioneTestoLiberoModello_" & ChiaveModello & "_" & CodiceParametro & "_" & Lingua)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Questa funzione permette di cambiare o inserire il testo libero di un determinato modello Doc per una specifica opzione e lingua
    ''' </summary>
    ''' <param name="CodiceParametro">Codice parametro aziendale</param>
    ''' <param name="ChiaveModello">Chiave Modello Ticket</param>
    ''' <param name="Lingua">Codice Lingua</param>
    ''' <param name="Valore">Descrizione</param>
    ''' <returns>TRUE/FALSE</returns>
    ''' <remarks></remarks>
    Public Function CambiaDescrizioneTestoLiberoModello(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceParametro As String, ByVal ChiaveModello As Integer, ByVal Lingua As String, ByVal Valore As String) As Boolean

        Try

            Dim Sql As String

            Sql = "SELECT COUNT(*) FROM dt_ticket_save_text_desc WHERE CHIAVEMODELLO=" & ChiaveModello
            Sql &= " AND CODICE = '" & Utility.ValidateString((CodiceParametro & "").Trim, MatchType.Exact) & "'"
            Sql &= " AND LINGUA = '" & Utility.ValidateString((Lingua & "").Trim, MatchType.Exact) & "'"

            ' With UsaDittaNuovo, rows with a NULL or empty DITTA also count as belonging to
            ' the current company.
            If UsaDittaNuovo Then Sql &= " AND (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"

            Dim objCommand As New OdbcCommand(Sql, DBData, DBDataTran)
            ' A count of zero means insert, anything else means update. Both use the same
            ' CHIAVEMODELLO, CODICE and LINGUA match, with trimmed values.
            If objCommand.ExecuteScalar = 0 Then
                'Non è inserito permette di fare l'inserimento
                Sql = "INSERT INTO dt_ticket_save_text_desc (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVEMODELLO, CODICE, LINGUA, VALORE) VALUES"
                ' A new row starts unlocked (INUSE 0). DITTA is the current company only when
                ' UsaDittaNuovo is set, otherwise it is empty.
                Sql &= " (0, '', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & If(UsaDittaNuovo, Login.Azienda, "") & "', '', "
                Sql &= ChiaveModello & ","
                Sql &= "'" & Utility.ValidateString((CodiceParametro & "").Trim, MatchType.Exact) & "',"
                Sql &= "'" & Utility.ValidateString((Lingua & "").Trim, MatchType.Exact) & "',"
                Sql &= "'" & Utility.ValidateString((Valore & "").Trim, MatchType.Exact) & "'"
                Sql &= ")"
                objCommand = New OdbcCommand(Sql, DBData, DBDataTran)
                If objCommand.ExecuteNonQuery <> 1 Then
                    Throw New Exception("er_INSERT_CambiaDescrizioneTestoLiberoModello_" & ChiaveModello & "_" & CodiceParametro & "_" & Lingua)
                End If
            Else
                Dim Condizione As New Specialized.StringCollection
                Condizione.Add("CHIAVEMODELLO=" & ChiaveModello)
                Condizione.Add("CODICE = '" & Utility.ValidateString((CodiceParametro & "").Trim, MatchType.Exact) & "'")
                Condizione.Add("LINGUA = '" & Utility.ValidateString((Lingua & "").Trim, MatchType.Exact) & "'")
                If UsaDittaNuovo Then Condizione.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')")

                ' Any result other than exactly one changed row is treated as failure, so the
                ' transaction in the caller is rolled back.
                If Utility.SetFlag(DBData, DBDataTran, "dt_ticket_save_text_desc", (Valore & "").Trim, "VALORE", Condizione) <> 1 Then
                    Throw New Exception("er_UPDATE_CambiaDescrizioneTestoLiberoModello_" & ChiaveModello & "_" & CodiceParametro & "_" & Lingua)
                End If

            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Questa funzione blocca il record identificato dalla chiave contenuta come parametro
    ''' </summary>
    ''' <param name="ChiaveTicket">Chiave del Ticket</param>
    ''' <returns>TRUE se il lock è andato a buon fine, FALSE altrimenti</returns>
    ''' <remarks></remarks>
    Public Function BloccaRecordModelloTicket(ByVal ChiaveTicket As Integer) As Boolean

        Dim DBData As New OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not BloccaRecordModelloTicket(DBData, DBDataTran, ChiaveTicket) Then
                Throw New Exception("er_BloccaRecordSchedaModelloTicket")
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Questa funzione blocca il record identificato dalla chiave contenuta come parametro
    ''' </summary>
    ''' <param name="ChiaveTicket">Chiave del Ticket</param>
    ''' <returns>TRUE se il lock è andato a buon fine, FALSE altrimenti</returns>
    ''' <remarks></remarks>
    Public Function BloccaRecordModelloTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTicket As Integer) As Boolean
        Try

            Dim Condizione As New Specialized.StringCollection
            Condizione.Add("CHIAVE=" & ChiaveTicket)
            If UsaDittaNuovo Then
                ' Unlike the free-text table, a NULL DITTA is not matched here, only the
                ' current company or an empty one.
                Condizione.Add("(DITTA='" & Login.Azienda & "' OR DITTA='')")
            End If
            ' A record that is already locked, by this session or another, is left as it is
            ' and True is returned.
            If Utility.IsDBRecordLock(DBdata, DBdataTran, Condizione, "dt_ticket_save", True).isLock = False Then
                ' The "GestioneTicket" program tag must match the one used when unlocking, or
                ' the lock is never released.
                If Utility.DBRecordLock(DBdata, DBdataTran, "dt_ticket_save", Condizione, True, "SessionID", "GestioneTicket", UsaDittaNuovo) = False Then
                    Throw New Exception("er_BloccaRecordModello")
                End If
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Questa Funzione Sblocca i Ticket sbloccabili con la SessionID 
    ''' </summary>
    ''' <param name="SbloccaInteroLogin">Porta False solo se la funzione viene chiamata dalla funzione di uscita, porta true se viene chiamata dalla x in alto a dx del sito</param>
    ''' <returns>Restituisce true o false sulla buona riuscita della funzione</returns>
    ''' <remarks></remarks>
    Public Function SbloccaRecordModelloTicket(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean

        Dim DBData As New OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not SbloccaRecordModelloTicket(DBData, DBDataTran, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SbloccaRecordTicket")
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Questa Funzione Sblocca i Ticket sbloccabili con la SessionID 
    ''' </summary>
    ''' <param name="SbloccaInteroLogin">Porta False solo se la funzione viene chiamata dalla funzione di uscita, porta true se viene chiamata dalla x in alto a dx del sito</param>
    ''' <returns>Restituisce true o false sulla buona riuscita della funzione</returns>
    ''' <remarks></remarks>
    Public Function SbloccaRecordModelloTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean

        Try

            Dim TipoCondizione As New Specialized.StringCollection
            ' This matches every USERINUSE that starts with the login id, which releases locks
            ' from all sessions of this login.
            If SbloccaInteroLogin Then
                TipoCondizione.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                ' The literal "SessionID" is a marker meaning the current session. Any other
                ' text is taken as the session id itself.
                If SessionID = "SessionID" Then
                    TipoCondizione.Add("USERINUSE='" & Login.SessionID & "'") 'Modalità Progressiva
                Else
                    TipoCondizione.Add("USERINUSE='" & SessionID & "'") 'Modalità Progressiva
                End If
            End If

            ' Only locks taken by GestioneTicket are released.
            TipoCondizione.Add("PRGINUSE='GestioneTicket'")

            If UsaDittaNuovo Then
                TipoCondizione.Add("(DITTA='" & Login.Azienda & "' OR DITTA='')")
            End If

            ' Passing False to DBRecordLock releases the lock. It applies to every row
            ' matching the conditions, not to a single key.
            If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_ticket_save", TipoCondizione, False, "SessionID", "GestioneTicket", UsaDittaNuovo) Then
                Throw New Exception("er_DBRecordLock")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Questa Funzione Imposta la Modalità di visualizzazione della scheda sulla base del blocco del record.
    ''' </summary>
    ''' <param name="ChiaveTicket">Chiave del Ticket Su cui effettuare le operazioni</param>
    ''' <param name="RecordLock">Parametro di Ritorno da attenzionare per individuare eventuali blocchi</param>
    ''' <param name="ModalitaDaImpostare">Impostare a Modifica, se si vuole ottenere la modalità modifica</param>
    ''' <returns>Restituisce la modalità di visualizzazione ([ModalitaScheda]Sola Lettura,Modifica)</returns>
    ''' <remarks></remarks>
    Public Function ImpostaModalitaSchedaModelloTicket(ByVal ChiaveTicket As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda

        Dim DBData As New OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            Dim ModalitaScheda As TelnoVan.TelnoVan.ModalitaScheda = ImpostaModalitaSchedaModelloTicket(DBData, DBDataTran, ChiaveTicket, RecordLock, ModalitaDaImpostare)

            DBDataTran.Commit()
            DBData.Close()

            Return ModalitaScheda

        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

        ' Nothing here is the zero value of ModalitaScheda and signals a failure that has
        ' already been logged.
        Return Nothing
    End Function

    ''' <summary>
    ''' Questa Funzione Imposta la Modalità di visualizzazione della scheda sulla base del blocco del record.
    ''' </summary>
    ''' <param name="ChiaveTicket">Chiave del Ticket Su cui effettuare le operazioni</param>
    ''' <param name="RecordLock">Parametro di Ritorno da attenzionare per individuare eventuali blocchi</param>
    ''' <param name="ModalitaDaImpostare">Impostare a Modifica, se si vuole ottenere la modalità modifica</param>
    ''' <returns>Restituisce la modalità di visualizzazione ([ModalitaScheda]Sola Lettura,Modifica)</returns>
    ''' <remarks></remarks>
    Public Function ImpostaModalitaSchedaModelloTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTicket As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda

        Try

            Dim ModalitaScheda As TelnoVan.TelnoVan.ModalitaScheda = Nothing
            Dim TipoCondizione As New Specialized.StringCollection
            TipoCondizione.Add("CHIAVE=" & ChiaveTicket)
            If UsaDittaNuovo Then
                TipoCondizione.Add("(DITTA='" & Login.Azienda & "' OR DITTA='')")
            End If
            ' RecordLock is handed back to the caller so the screen can show who holds the
            ' lock.
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, TipoCondizione, "dt_ticket_save", UsaDittaNuovo)
            If RecordLock.isLock = True Then

                ' The lock belongs to this session, so the record can stay editable.
                If RecordLock.UserCode = Login.SessionID Then
                    If ModalitaDaImpostare.ToLower = "visualizza" Then
                        ' The release covers every template lock of this session, not only
                        ' ChiaveTicket. If it fails, the screen stays in edit mode because the
                        ' lock is still held.
                        If SbloccaRecordModelloTicket(DBdata, DBdataTran, False, "SessionID") Then
                            ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.solalettura
                        Else
                            ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.modifica
                        End If
                    Else
                        ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.modifica
                    End If
                Else
                    ' A lock held by another session always forces read-only, whatever mode
                    ' was asked for.
                    ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.solalettura
                End If

            Else
                ' The mode is compared without regard to case, and the default "" gives
                ' read-only. A Nothing value throws, and the function then returns Nothing.
                If ModalitaDaImpostare.ToLower = "modifica" Then
                    ' The lock is taken inside the caller's transaction, so it only holds once
                    ' that transaction commits.
                    If BloccaRecordModelloTicket(DBdata, DBdataTran, ChiaveTicket) Then
                        ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.modifica
                    Else
                        ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.solalettura
                    End If
                Else
                    ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.solalettura
                End If

            End If

            Return ModalitaScheda

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Questa funzione va a riempire la struttura AllegatoTicketModello partendo da un datareader
    ''' </summary>
    ''' <param name="DBRead">Data reader su cui effettuare il caricamento dell'allegato ticket </param>
    ''' <returns>(AllegatoTicketSave) Se la funzione ha successo o Chiave=0 altrimenti</returns>
    ''' <remarks></remarks>
    Private Function RiempiStrutturaAllegatoTicketSave(ByRef DBRead As OdbcDataReader) As AllegatoTicketSave

        ' This fills the structure from the current reader row. Any read or conversion failure
        ' is logged and Nothing is returned.
        Dim AllegatoTicketSave As New AllegatoTicketSave

        Try

            AllegatoTicketSave.Chiave = DBRead("CHIAVE")
            AllegatoTicketSave.ChiaveTicket = DBRead("CHIAVETICKET")
            AllegatoTicketSave.CodiceDocumento = DBRead("CODICEDOCUMENTO")
            AllegatoTicketSave.Descrizione = DBRead("DESCRIZIONE")
            AllegatoTicketSave.TipoDocumento = DBRead("TIPODOCUMENTO")

            Return AllegatoTicketSave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

        Return Nothing

    End Function


End Class
