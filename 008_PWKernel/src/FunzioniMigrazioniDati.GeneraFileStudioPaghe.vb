' Builds a month's payroll attendance export file in one of three fixed layouts and computes the
' file name to use for it. The public entry point opens three ODBC connections, starts a
' transaction on the company connection and hands everything to an overload. That overload picks
' the layout generator from TipoFile. Each generator shown fetches the month's employees, builds
' one record per employee from HR data and writes the result to IndirizzoFile, reporting progress
' to the job monitor when ChiaveTask is positive. Failures are logged and reported as False or an
' empty string rather than thrown to the caller.
Imports System.Data.Odbc
Imports System.IO

Partial Public Class FunzioniMigrazioniDati

#Region "Generazione File Studio Paghe"

#Region "Calcolo Nome File Studio Paghe"

    ''' <summary>
    ''' Returns the export file name, or "" after logging when validation fails, so callers must
    ''' treat "" as failure. For CentroPaghe the name is ORARIO_, the seven-character company code,
    ''' an underscore, DataFine as MMyyyy and .txt, so a DataFine in March gives "03" followed by
    ''' the four-digit year. Every other layout starts from Login.Azienda plus both dates as
    ''' yyyyMMdd and adds .txt for TeamSystem or .d for Zucchetti; any other type throws.
    ''' </summary>
    Public Function GeneraFileStudioPaghe_FileName(ByVal TipoFile As TipoFileStudioPaghe, ByVal DataInizio As Date, ByVal DataFine As Date,
                                                   ByVal ListaParametri As Generic.Dictionary(Of String, String)) As String
        Try

            Dim NomeFile As String = ""

            If TipoFile = TipoFileStudioPaghe.CentroPaghe_TRORAPRO Then
                Dim CodAzienda As String = ""
                If ListaParametri.ContainsKey("CODICEAZIENDA") AndAlso (ListaParametri("CODICEAZIENDA") & "").Trim <> "" Then
                    CodAzienda = (ListaParametri("CODICEAZIENDA") & "").Trim
                End If
                ' After trimming, the code must be exactly seven characters; a missing key, a
                ' blank value or any other length aborts naming.
                If CodAzienda = "" OrElse CodAzienda.Length <> 7 Then Throw New Exception("er_PARAMETRO_CODICEAZIENDA")
                NomeFile = "ORARIO_" & CodAzienda & "_" & Utility.FormatDateTime(DataFine, "MMyyyy") & ".txt"
            Else
                NomeFile = Login.Azienda & "_" & Utility.FormatDateTime(DataInizio, "yyyyMMdd") & "_" & Utility.FormatDateTime(DataFine, "yyyyMMdd")

                Select Case TipoFile
                    Case TipoFileStudioPaghe.TeamSystem_RILPRE
                        NomeFile &= ".txt"
                    Case TipoFileStudioPaghe.Zucchetti_TRRIPA
                        NomeFile &= ".d"
                    Case Else
                        Throw New Exception("er_TipoFilePaghe")
                End Select
            End If

            Return NomeFile

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

#End Region

#Region "Generazione File Studio Paghe"

    ''' <summary>
    ''' Owns the whole connection lifecycle: it opens the system DB and two company connections,
    ''' runs the work, commits only on success, rolls back on any exception and always closes
    ''' whatever is still open in Finally. The file itself is not rolled back, so a failed run can
    ''' still leave a file on disk.
    ''' </summary>
    Public Function GeneraFileStudioPaghe(ByVal ListaParametri As Generic.Dictionary(Of String, String), ByVal Anno As Integer, ByVal Mese As Integer, ByVal TipoFile As TipoFileStudioPaghe, ByVal IndirizzoFile As String, Optional ByVal ChiaveTask As Integer = 0) As Boolean

        Dim DBSys As New OdbcConnection
        Dim DBData As New OdbcConnection
        Dim DBDataRead As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            'ApreConnessioni
            DBSys.ConnectionString = Login.DBString
            DBData.ConnectionString = Login.DBAziendaString
            DBDataRead.ConnectionString = Login.DBAziendaString
            DBSys.Open()
            DBData.Open()
            DBDataRead.Open()
            ' Only DBData is transactional; the generators read through DBDataRead, a separate
            ' connection to the same company database, so their reads are not part of this
            ' transaction.
            DBDataTran = DBData.BeginTransaction

            'GeneraFileStudioPaghe: Apertura file
            If GeneraFileStudioPaghe(DBSys, DBData, DBDataTran, DBDataRead, ListaParametri, Anno, Mese, TipoFile, IndirizzoFile, ChiaveTask) = False Then Throw New Exception("er_GeneraFileStudioPaghe_" & Anno & "_" & Mese & "_" & TipoFile)

            DBDataTran.Commit()
            DBSys.Close()
            DBData.Close()
            DBDataRead.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
        End Try

    End Function

    ''' <summary>
    ''' Overload for callers that already hold open connections and a transaction, which it neither
    ''' commits nor closes. A TipoFile outside the three handled cases leaves Resp False, and a
    ''' generator returning False is turned into a logged exception that also yields False.
    ''' </summary>
    Public Function GeneraFileStudioPaghe(ByRef DBSys As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, ByVal ListaParametri As Generic.Dictionary(Of String, String), ByVal Anno As Integer, ByVal Mese As Integer, ByVal TipoFile As TipoFileStudioPaghe, ByVal IndirizzoFile As String, Optional ByVal ChiaveTask As Integer = 0) As Boolean

        Try
            Dim Resp As Boolean = False

            Select Case TipoFile
                Case TipoFileStudioPaghe.TeamSystem_RILPRE
                    If GeneraFileStudioPaghe_TeamSystem_RILPRE(DBSys, DBDataRead, ListaParametri, Anno, Mese, IndirizzoFile, ChiaveTask) = False Then Throw New Exception("er_GeneraFileStudioPaghe_TeamSystem_RILPRE_" & Anno & "_" & Mese)
                    Resp = True
                Case TipoFileStudioPaghe.Zucchetti_TRRIPA
                    If GeneraFileStudioPaghe_Zucchetti_TRRIPA(DBSys, DBDataRead, ListaParametri, Anno, Mese, IndirizzoFile, ChiaveTask) = False Then Throw New Exception("er_GeneraFileStudioPaghe_Zucchetti_TRRIPA_" & Anno & "_" & Mese)
                    Resp = True
                Case TipoFileStudioPaghe.CentroPaghe_TRORAPRO
                    If GeneraFileStudioPaghe_CentroPaghe_TRORAPRO(DBSys, DBDataRead, ListaParametri, Anno, Mese, IndirizzoFile, ChiaveTask) = False Then Throw New Exception("er_GeneraFileStudioPaghe_CentroPaghe_TRORAPRO_" & Anno & "_" & Mese)
                    Resp = True

            End Select

            Return Resp

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region


    ''' <summary>
    ''' TeamSystem RILPRE layout: one fixed-width record per employee, written straight to the file
    ''' as it is produced. CODICEAZIENDA and CODICEFILIALE must both parse as positive integers; a
    ''' non-numeric value makes Integer.Parse throw, which ends in a logged False.
    ''' </summary>
    Private Function GeneraFileStudioPaghe_TeamSystem_RILPRE(ByRef DBSys As OdbcConnection, ByRef DBDataRead As OdbcConnection, ByVal ListaParametri As Generic.Dictionary(Of String, String), ByVal Anno As Integer, ByVal Mese As Integer, ByVal IndirizzoFile As String, Optional ByVal ChiaveTask As Integer = 0) As Boolean
        Try
            Dim FunzioniHR As New FunzioniHR(Login)
            Dim FunzioniPWBWEB As New FunzioniPegasoWeb(Login)

            Dim CodAzienda As Integer = 0
            Dim CodFiliale As Integer = 0
            If ListaParametri.ContainsKey("CODICEAZIENDA") AndAlso (ListaParametri("CODICEAZIENDA") & "").Trim <> "" Then
                CodAzienda = Integer.Parse((ListaParametri("CODICEAZIENDA") & "").Trim)
            End If
            If ListaParametri.ContainsKey("CODICEFILIALE") AndAlso (ListaParametri("CODICEFILIALE") & "").Trim <> "" Then
                CodFiliale = Integer.Parse((ListaParametri("CODICEFILIALE") & "").Trim)
            End If

            If CodAzienda <= 0 Then Throw New Exception("er_PARAMETRO_CODICEAZIENDA")
            If CodFiliale <= 0 Then Throw New Exception("er_PARAMETRO_CODICEFILIALE")

            ' The period is the whole calendar month: DataFine is the day before the first of the
            ' next month.
            Dim DataInizio As New Date(Anno, Mese, 1)
            Dim DataFine As Date = DataInizio.AddMonths(1).AddDays(-1)
            ' Number of day blocks needed to pad the record to 31 days; for a 28-day February this
            ' is 3, for a 30-day month 1.
            Dim GiorniVuoti As Integer = 31 - DataFine.Day

            Dim ListaDipendenti As ArrayList = FunzioniHR.RecuperaListaDipendentiAnnoMese(DBDataRead, Anno, Mese, True, 0, 0)
            If ListaDipendenti Is Nothing Then Throw New Exception("er_RecuperaListaDipendentiAnnoMese_" & Anno & "_" & Mese)

            ' Alias cache shared by every employee in this run, so each justification code's ALIAS
            ' is read from an_hr_giustif at most once.
            Dim HashAliasGiust As New Hashtable

            Dim DatiPaghe As String = ""
            Dim RigaPaghe As String = ""

            ' AccoppaRighe is False here, so DatiPaghe stays empty and records are written back to
            ' back with no line separator.
            Dim AccoppaRighe As Boolean = False

            ' FileMode.Create truncates any existing file. An exception partway through leaves the
            ' file holding only the records written so far.
            Using FSMyFile As New StreamWriter(File.Open(IndirizzoFile, FileMode.Create))
                Dim TaskAttuale As Integer = 0
                Dim TaskTotali As Integer = ListaDipendenti.Count
                For Each Dipendente As String In ListaDipendenti
                    RigaPaghe = GeneraFileStudioPaghe_TeamSystem_RILPRE_Dipendente(FunzioniHR, DBDataRead, CodAzienda, CodFiliale, Anno, Mese, (Dipendente & "").Trim, DataInizio, DataFine, GiorniVuoti, HashAliasGiust)
                    ' The employee builder returns "" on any error, so one failing employee aborts
                    ' the whole export.
                    If (RigaPaghe & "").Trim = "" Then Throw New Exception("er_GeneraFinePresenzeStudioPaghe_Dipendente_" & Dipendente & "_" & Anno & "_" & Mese)
                    If AccoppaRighe Then DatiPaghe &= RigaPaghe & Environment.NewLine
                    FSMyFile.Write(RigaPaghe)

                    ' Progress is sent as "done-total", for example "3-40" after the third of
                    ' forty employees; a failed monitor update also aborts the export.
                    If ChiaveTask > 0 Then
                        TaskAttuale += 1
                        If Not FunzioniPWBWEB.aggJobMonitorState(DBSys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, TaskAttuale & "-" & TaskTotali, "Generazione File Paghe") Then Throw New Exception("er_aggJobMonitorState_" & ChiaveTask)
                    End If
                Next
            End Using

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds one employee's record. The header is company (4 digits), branch (2), registration
    ''' number (left-padded to 9), surname and first name (34 each), then period start and end as
    ''' ddMMyy. Next come one block per day of the month and filler blocks up to 31 days. Returns ""
    ''' after logging on any error.
    ''' </summary>
    Private Function GeneraFileStudioPaghe_TeamSystem_RILPRE_Dipendente(ByRef FunzioniHR As FunzioniHR, ByRef DBDataRead As OdbcConnection, ByVal CodAzienda As Integer, ByVal CodFiliale As Integer, ByVal Anno As Integer, ByVal Mese As Integer, ByVal Dipendente As String, ByVal DataInizio As Date, ByVal DataFine As Date, ByVal GiorniVuoti As Integer, ByRef HashAliasGiust As Hashtable) As String
        Try
            Dim DatiAnagrafici As FunzioniHR.DatiHrDipendente = FunzioniHR.PrelevaAnagraficaDatiHR(DBDataRead, Dipendente)
            ' An empty Codice means the HR master data was not found for this employee.
            If (DatiAnagrafici.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaDatiHR_" & Dipendente)

            Dim DatiTimbrRecap As New FunzioniHR.TimbrRecap
            Dim AccoppaRighe As Boolean = False

            Dim DataTracciato As New Date(DataInizio.Ticks)
            Dim TimeSpanGiust As New TimeSpan
            Dim TimeSpanStraord As New TimeSpan

            Dim ListaGiustif As ArrayList = Nothing

            Dim HashGiustifGiorno As Hashtable = Nothing

            Dim MinutiSaldo As Double = 0.0

            Dim CodiceLavoro2000 As String = ""

            'Preparo la stringa da rendere da parametro di ritorno
            Dim RigaPaghe As String = ""

            'Creo la prima parte della riga
            'CODICE AZIENDA
            RigaPaghe &= CodAzienda.ToString.PadLeft(4, "0")

            'CODICE FILIALE
            RigaPaghe &= CodFiliale.ToString.PadLeft(2, "0")

            'MATRICOLA DIPENDENTE
            RigaPaghe &= DatiAnagrafici.Matricola.PadLeft(9, "0")

            'COGNOME DIPENDENTE
            If (DatiAnagrafici.Cognome & "").Trim.Length <= 34 Then
                ' Names up to 34 characters are trimmed and space-padded; longer ones are cut to
                ' their first 34 characters without trimming.
                RigaPaghe &= (DatiAnagrafici.Cognome & "").Trim.PadRight(34, " ")
            Else
                RigaPaghe &= (DatiAnagrafici.Cognome & "").Substring(0, 34)
            End If

            'NOME DIPENDENTE
            If (DatiAnagrafici.Nome & "").Trim.Length <= 34 Then
                RigaPaghe &= (DatiAnagrafici.Nome & "").Trim.PadRight(34, " ")
            Else
                RigaPaghe &= (DatiAnagrafici.Nome & "").Substring(0, 34)
            End If

            'DATA INIZIO
            RigaPaghe &= DataInizio.ToString("ddMMyy")

            'DATA FINE
            RigaPaghe &= DataFine.ToString("ddMMyy")

            If AccoppaRighe Then RigaPaghe &= Environment.NewLine

            Dim GiornoWrk As Integer = 0

            While DataTracciato <= DataFine

                ' The yyyyMMdd text is assigned to an Integer, so GiornoWrk holds the day as a
                ' number such as 20240315, the key the HR lookups take.
                GiornoWrk = Utility.FormatDateTime(DataTracciato, "yyyyMMdd")

                HashGiustifGiorno = New Hashtable

                'Timbrature periodo
                DatiTimbrRecap = FunzioniHR.RecuperaTimbrRecap(DBDataRead, Dipendente, GiornoWrk, False)
                ' A recap is considered present only when its Dipendente field is filled; days
                ' without one get "0000" as their hours field.
                If (DatiTimbrRecap.Dipendente & "").Trim <> "" Then

                    ' Minutes are the balance minus justified overtime, then minus the storno
                    ' total. For example OreSaldo 9.5 and OreGiustStraord 1 give 510 minutes, and
                    ' a storno of 30 leaves 480 before conversion to HHCC.
                    Dim MinutiGiorno As Decimal = New Decimal((DatiTimbrRecap.OreSaldo - DatiTimbrRecap.OreGiustStraord) * 60)

                    'Calcolo il totale dei minuti come per  ESTRCAUS
                    Dim TotMinuti As Integer = FunzioniHR.CalcolaTotaleMinutiStorno(DBDataRead, Dipendente, GiornoWrk)
                    ' A negative total signals a failed calculation rather than a real value.
                    If TotMinuti <= -1 Then Throw New Exception("er_CalcolaTotaleMinutiStorno_" & Dipendente & "_" & GiornoWrk)
                    MinutiGiorno -= TotMinuti

                    Dim OreMinuti As String = Utility.ConvertToHHCC(MinutiGiorno)

                    'ORE DI STRAORDINARIO NEL GIORNO
                    RigaPaghe &= OreMinuti
                Else
                    RigaPaghe &= "".PadRight(4, "0")

                End If

                ListaGiustif = FunzioniHR.RecuperaListaGiustificativiGiorno(DBDataRead, Dipendente, GiornoWrk, False, True, FunzioniHR.OrigineGiustif.Nessuno, False, "", True, True, "DATAINIZIO")
                If ListaGiustif Is Nothing Then Throw New Exception("er_RecuperaListaGiustificativiGiorno_" & Dipendente & "_" & GiornoWrk)

                ' Justifications with no code or marked Abbuono are ignored. The rest are mapped
                ' to their ALIAS; an empty alias is cached too, so that code is looked up once and
                ' then skipped every time.
                For Each Giust As FunzioniHR.Giustificativo In ListaGiustif
                    CodiceLavoro2000 = ""
                    If (Giust.fi & "").Trim = "" Then Continue For
                    If Giust.Abbuono Then Continue For

                    If HashAliasGiust.ContainsKey((Giust.fi & "").Trim) Then
                        'Se il giustificativo è in HashAliasGiust prelevo da lì il codice
                        CodiceLavoro2000 = HashAliasGiust((Giust.fi & "").Trim)
                    Else
                        'Leggo dalla tabella Giustif il campo ALIAS
                        CodiceLavoro2000 = Utility.GetCodeValue(DBDataRead, "an_hr_giustif", (Giust.fi & "").Trim, "CODICE", "ALIAS", True, Nothing, "", -1) & ""
                        'E lo aggiungo a HashAliasGiust
                        HashAliasGiust.Add((Giust.fi & "").Trim, (CodiceLavoro2000 & "").Trim)
                    End If
                    If (CodiceLavoro2000 & "").Trim = "" Then Continue For

                    ' Durations are summed per alias, so two justifications sharing an alias on
                    ' the same day, say 120 and 60 minutes, become one 180-minute slot.
                    If HashGiustifGiorno.ContainsKey((CodiceLavoro2000 & "").Trim) Then
                        HashGiustifGiorno((CodiceLavoro2000 & "").Trim) += Giust.ValiditaMM
                    Else
                        HashGiustifGiorno.Add((CodiceLavoro2000 & "").Trim, Giust.ValiditaMM)
                    End If
                Next


                ' At most six alias slots are written per day: the counter starts at 1 and the
                ' loop exits on reaching 7. Hashtable enumeration order is unspecified, so slot
                ' order, and which aliases survive when there are more than six, is not
                ' controlled.
                Dim numRigaGiust As Integer = 1
                For Each DictionaryEntry As DictionaryEntry In HashGiustifGiorno
                    If numRigaGiust = 7 Then
                        Exit For
                    End If
                    ' Alias codes are cut or space-padded to exactly four characters.
                    If (DictionaryEntry.Key & "").Trim.Length <= 4 Then
                        RigaPaghe &= (DictionaryEntry.Key & "").Trim.PadRight(4, " ")
                    Else
                        RigaPaghe &= (DictionaryEntry.Key & "").Substring(0, 4)
                    End If

                    RigaPaghe &= Utility.ConvertToHHCC(DictionaryEntry.Value)
                    numRigaGiust += 1
                Next
                'Se ci sono meno di 6 giustificativi li devo chiudere tutti
                If numRigaGiust <= 6 Then
                    ' Unused slots get four spaces and "0000" each; with two aliases written,
                    ' numRigaGiust is 3 and slots 3 to 6 are filled.
                    For i As Integer = numRigaGiust To 6
                        RigaPaghe &= "".PadRight(4, " ")
                        RigaPaghe &= "".PadRight(4, "0")
                    Next
                End If

                If AccoppaRighe Then RigaPaghe &= Environment.NewLine

                DataTracciato = DataTracciato.AddDays(1)
            End While

            ' Extra days up to 31 repeat an empty day block, a "0000" hours field and six blank
            ' slots, so every record has the same length whatever the month.
            If GiorniVuoti > 0 Then
                For i As Integer = 1 To GiorniVuoti
                    RigaPaghe &= "".PadRight(4, "0")
                    For j As Integer = 1 To 6
                        RigaPaghe &= "".PadRight(4, " ")
                        RigaPaghe &= "".PadRight(4, "0")
                    Next
                    If AccoppaRighe Then RigaPaghe &= Environment.NewLine
                Next
            End If

            Return RigaPaghe
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Zucchetti TRRIPA layout. Unlike TeamSystem, company and branch codes are not read from
    ''' ListaParametri and are passed to the employee builder as 0. All records are gathered in
    ''' memory first, so the file is opened and overwritten only after every employee succeeded.
    ''' </summary>
    Private Function GeneraFileStudioPaghe_Zucchetti_TRRIPA(ByRef DBSys As OdbcConnection, ByRef DBDataRead As OdbcConnection, ByVal ListaParametri As Generic.Dictionary(Of String, String), ByVal Anno As Integer, ByVal Mese As Integer, ByVal IndirizzoFile As String, Optional ByVal ChiaveTask As Integer = 0) As Boolean
        Try
            Dim FunzioniHR As New FunzioniHR(Login)
            Dim FunzioniPWBWEB As New FunzioniPegasoWeb(Login)

            Dim CodAzienda As Integer = 0
            Dim CodFiliale As Integer = 0

            Dim DataInizio As New Date(Anno, Mese, 1)
            Dim DataFine As Date = DataInizio.AddMonths(1).AddDays(-1)
            Dim GiorniVuoti As Integer = 31 - DataFine.Day

            Dim ListaDipendenti As ArrayList = FunzioniHR.RecuperaListaDipendentiAnnoMese(DBDataRead, Anno, Mese, True, 0, 0)
            If ListaDipendenti Is Nothing Then Throw New Exception("er_RecuperaListaDipendentiAnnoMese_" & Anno & "_" & Mese)

            Dim HashAliasGiust As New Hashtable

            Dim DatiPaghe As String = ""
            Dim RigaPaghe As String = ""
            Dim RigaPagheFile As String = ""

            Dim AccoppaRighe As Boolean = False

            ' Progress is reported while records are being built, before anything is written to
            ' disk.
            Dim TaskAttuale As Integer = 0
            Dim TaskTotali As Integer = ListaDipendenti.Count
            For Each Dipendente As String In ListaDipendenti
                RigaPaghe = GeneraFileStudioPaghe_Zucchetti_TRRIPA_Dipendente(FunzioniHR, DBDataRead, CodAzienda, CodFiliale, Anno, Mese, (Dipendente & "").Trim, DataInizio, DataFine, GiorniVuoti, HashAliasGiust)
                If (RigaPaghe & "").Trim = "" Then Throw New Exception("er_GeneraFinePresenzeStudioPaghe_Dipendente_" & Dipendente & "_" & Anno & "_" & Mese)
                ' Records are concatenated with no separator of their own.
                RigaPagheFile &= RigaPaghe

                If ChiaveTask > 0 Then
                    TaskAttuale += 1
                    If Not FunzioniPWBWEB.aggJobMonitorState(DBSys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, TaskAttuale & "-" & TaskTotali, "Generazione File Paghe") Then Throw New Exception("er_aggJobMonitorState_" & ChiaveTask)
                End If
            Next

            Using FSMyFile As New StreamWriter(File.Open(IndirizzoFile, FileMode.Create))
                ' Any "#|INV|#" marker in the collected text is removed before writing; a trailing
                ' one is cut first, then every remaining occurrence is deleted.
                If RigaPagheFile.EndsWith("#|INV|#") Then RigaPagheFile = RigaPagheFile.Substring(0, RigaPagheFile.Length - 7)
                RigaPagheFile = RigaPagheFile.Replace("#|INV|#", "")
                FSMyFile.Write(RigaPagheFile)
            End Using

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
