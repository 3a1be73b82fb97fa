' Builds a fixed-width payroll text export, either for one employee over a date range or for every
' employee of a month written to a file. The per-employee routine emits one "00" header record,
' then walks each day to add an "01" record for the day's net overtime balance and one "01" record
' per absence alias with its minutes summed. Records are joined with the "#|INV|#" marker. The
' month routine concatenates each employee's text, reports progress, then removes the final marker
' and replaces the rest before writing. Failures are logged and returned as "" or False.
Imports System.Data.Odbc
Imports System.Web

Partial Public Class FunzioniMigrazioniDati

#Region "Zucchetti"
    ''' <summary>
    ''' Genera file .txt Zucchetti Studio Paghe
    ''' </summary>
    Private Function GeneraFileStudioPaghe_Zucchetti_TRRIPA_Dipendente(ByRef FunzioniHR As FunzioniHR, ByRef DBDataRead As OdbcConnection, ByVal CodAzienda As Integer, _
               ByVal CodFiliale As Integer, ByVal Anno As Integer, ByVal Mese As Integer, ByVal Dipendente As String, _
               ByVal DataInizio As DateTime, ByVal DataFine As DateTime, ByVal GiorniVuoti As Integer, ByRef HashAliasGiust As Hashtable) As String

        ' Any exception is logged and turned into an empty result, which the caller must treat as
        ' failure.
        Try

            Dim DatiHrDip = FunzioniHR.PrelevaAnagraficaDatiHR(DBDataRead, Dipendente)
            ' An empty Codice means the HR record was not found, so the whole employee fails
            ' rather than producing a file without a header.
            If (DatiHrDip.Codice).Trim = "" Then Throw New Exception("er_PrelevaAnagraficaDatiHR_" & Dipendente)

            Dim InDipendente As New FunzioniHR.TimbrRecap()
            Dim FindDipendente As Boolean = False
            ' Working copy of the start date, advanced one day per pass; the loop includes
            ' DataFine itself.
            Dim CurrData As New Date(DataInizio.Ticks)

            'Ore giorno
            Dim OreStraordinario As New TimeSpan()
            Dim OreLavoro As New TimeSpan()
            Dim ListaGiustGiorno As ArrayList = Nothing
            Dim HashGiustificativi As Hashtable = Nothing
            Dim OreEccezioniPresenzaDegenere As Double = 0

            Dim Riga As String = ""
            Dim CurrGiustificativo As String = ""

            'INIZIALIZAZIONE FILE PAGHE
            '---------------------------------------------------------------------------
            Riga = GeneraFileStudioPaghe_Zucchetti_TRRIPA_Dipendente_RIPA00(DatiHrDip)
            If (Riga).Trim = "" Then Throw New Exception("er_GeneraFileStudioPaghe_Zucchetti_TRRIPA_Dipendente_RIPA00_" & DatiHrDip.Codice)
            ' The marker stands in for the record separator and is only resolved when the month
            ' file is saved.
            Dim TmpRes As String = Riga & "#|INV|#"

            Dim CurrData_Int As Integer = 0
            While CurrData <= DataFine

                ' The day as an integer in year-month-day digit order, used as the key for every
                ' per-day lookup and written into the records.
                CurrData_Int = Utility.FormatDateTime(CurrData, "yyyyMMdd")

                'Sostituisco la funzione PrelevaAnagraficaDatiHR perchè questa è molto lenta e ingestibile
                HashGiustificativi = New Hashtable()
                ' HashGiustificativi is rebuilt just above so that alias totals never carry over
                ' from one day to the next.
                InDipendente = FunzioniHR.RecuperaTimbrRecap(DBDataRead, Dipendente, CurrData_Int)

                ' Days with no recap record produce no "01" balance record, and the alias loop
                ' below then runs over an empty table and writes nothing.
                If (InDipendente.Dipendente).Trim <> "" Then

                    'Verifico gli straordinari e lo straordinario negativo 
                    OreEccezioniPresenzaDegenere = (InDipendente.OreSaldo - InDipendente.OreGiustStraord) * 60

                    ' The balance above is in minutes, since OreSaldo and OreGiustStraord are
                    ' multiplied by 60, and reversal minutes are subtracted from it. A result of
                    ' -1 or less is read as a failed lookup, not as a real value.
                    Dim TotaleMinutiStorno As Integer = FunzioniHR.CalcolaTotaleMinutiStorno(DBDataRead, Dipendente, CurrData_Int)
                    If TotaleMinutiStorno <= -1 Then Throw New Exception("er_CalcolaTotaleMinutiStorno_" & Dipendente & "_" & CurrData_Int)
                    OreEccezioniPresenzaDegenere -= TotaleMinutiStorno

                    ' Splits minutes into hours and minutes, e.g. 135 gives 2 and 15. A negative
                    ' balance such as -30 gives -1 and -30, which RIPA01 clamps to 00 and 00.
                    Dim OreStraord As Integer = Math.Floor(OreEccezioniPresenzaDegenere / 60)
                    Dim MinutiStraord As Integer = OreEccezioniPresenzaDegenere Mod 60

                    'Ore di standard
                    Riga = GeneraFileStudioPaghe_Zucchetti_TRRIPA_Dipendente_RIPA01("01", CurrData_Int, OreStraord, MinutiStraord)
                    ' "01" is the payroll code used for the day's balance line, as opposed to the
                    ' alias codes written below.
                    If (Riga).Trim = "" Then Throw New Exception("er_GeneraFileStudioPaghe_Zucchetti_TRRIPA_Dipendente_RIPA01_ORDINARIO_" & CurrData_Int)

                    TmpRes &= Riga & "#|INV|#"

                    'Prelevo la lista dei giustificativi della giornata
                    ListaGiustGiorno = New ArrayList()
                    ' Absences for the day, ordered by DATAINIZIO; Nothing signals a read error
                    ' and aborts the employee.
                    ListaGiustGiorno = FunzioniHR.RecuperaListaGiustificativiGiorno(DBDataRead, Dipendente, CurrData_Int, False, True, FunzioniHR.OrigineGiustif.Nessuno, False, "", True, True, "DATAINIZIO")
                    If ListaGiustGiorno Is Nothing Then Throw New Exception("er_RecuperaListaGiustificativiGiorno_" & Dipendente & "_" & CurrData_Int)

                    For Each CurrGiust As FunzioniHR.Giustificativo In ListaGiustGiorno

                        CurrGiustificativo = ""

                        ' Entries with no code or flagged Abbuono are left out of the export.
                        If (CurrGiust.fi).Trim <> "" AndAlso Not CurrGiust.Abbuono Then

                            'Alias giustificativo Zucchetti
                            If HashAliasGiust.ContainsKey((CurrGiust.fi).Trim) = True Then

                                CurrGiustificativo = HashAliasGiust.Item((CurrGiust.fi).Trim)

                            Else

                                ' On a cache miss the ALIAS column of an_hr_giustif is read for
                                ' this CODICE. The trimmed value is cached even when empty, so
                                ' codes without an alias are not queried again.
                                CurrGiustificativo = Utility.GetCodeValue(DBDataRead, "an_hr_giustif", (CurrGiust.fi).Trim, "CODICE", "ALIAS") & ""
                                HashAliasGiust.Add((CurrGiust.fi).Trim, (CurrGiustificativo).Trim)

                            End If


                            ' Codes whose alias is empty are not exported.
                            If (CurrGiustificativo).Trim <> "" Then

                                If HashGiustificativi.ContainsKey((CurrGiustificativo).Trim) = True Then

                                    ' Minutes are summed per alias, so two codes sharing an alias
                                    ' become a single record for the day.
                                    HashGiustificativi((CurrGiustificativo).Trim) += CurrGiust.ValiditaMM

                                Else

                                    HashGiustificativi.Add((CurrGiustificativo).Trim, CurrGiust.ValiditaMM)

                                End If

                            End If

                        End If

                    Next

                End If

                'Inserisco i giustificativi
                For Each Err As DictionaryEntry In HashGiustificativi
                    ' e.g. 480 summed minutes give 8 hours and 0 minutes. Hashtable enumeration
                    ' order is not defined, so the order of alias records within a day is not
                    ' fixed.
                    Dim OreGiust As Integer = Math.Floor(Err.Value / 60)
                    Dim MinutiGiust As Integer = Err.Value Mod 60

                    Riga = GeneraFileStudioPaghe_Zucchetti_TRRIPA_Dipendente_RIPA01(Err.Key, CurrData_Int, OreGiust, MinutiGiust)
                    If Riga = "" Then Throw New Exception("er_GeneraFileStudioPaghe_Zucchetti_TRRIPA_Dipendente_RIPA01_GIUSTIFICATIVO_" & Err.Key & "_" & CurrData_Int)

                    TmpRes &= Riga & "#|INV|#"
                Next


                ' Moves to the next day.
                CurrData = CurrData.AddDays(1)

            End While

            Return TmpRes

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Inserisce il record RIPA00
    ''' </summary>
    Private Function GeneraFileStudioPaghe_Zucchetti_TRRIPA_Dipendente_RIPA00(ByVal ObjDatiHR As FunzioniHR.DatiHrDipendente) As String

        Try

            ' Layout: "00", the matricola right-aligned in 21 characters, 8 blanks, "000", "N" and
            ' 65 blanks, 100 characters in total. A matricola longer than 21 characters is not
            ' truncated and lengthens the record.
            Dim Riga As String = "00"

            Riga &= (ObjDatiHR.Matricola & "").Trim.PadLeft(21, " ")
            Riga &= "".PadLeft(8, " ")
            Riga &= "".PadLeft(3, "0")
            Riga &= "N"
            Riga &= "".PadRight(65, " ")

            Return Riga

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Inserisce il record RIPA01
    ''' </summary>
    Private Function GeneraFileStudioPaghe_Zucchetti_TRRIPA_Dipendente_RIPA01(ByVal CodGiustificativoPaghe As String, ByVal Data As Integer, _
                                                                              ByVal HHValidita As Integer, ByVal MMValidita As Integer) As String

        Try

            ' Layout: "01", 5 blanks, the code right-aligned in 2, the date padded to 8, hours and
            ' minutes in 2 each, "00", two blanks, "0", then 16 and 58 blanks, 100 characters.
            ' Negative values are written as 00, and values over 99 or codes over 2 characters
            ' widen the record.
            Dim Riga As String = "01"

            Riga &= "".PadLeft(5, " ")
            Riga &= (CodGiustificativoPaghe & "").Trim.PadLeft(2, " ")
            Riga &= Data.ToString.PadLeft(8, "0")
            Riga &= Math.Max(HHValidita, 0).ToString.PadLeft(2, "0")
            Riga &= Math.Max(MMValidita, 0).ToString.PadLeft(2, "0")
            Riga &= "00"
            Riga &= " "
            Riga &= " "
            Riga &= "0"
            Riga &= "".PadLeft(16, " ")
            Riga &= "".PadLeft(58, " ")

            Return Riga

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Month-wide export. Every employee returned for the year and month is processed in list
    ''' order, and the text is written to IndirizzoFile only if all of them succeed.
    ''' </summary>
    Private Function GeneraFileStudioPaghe_CentroPaghe_TRORAPRO(ByRef DBSys As OdbcConnection, ByRef DBDataRead As OdbcConnection, ByVal ListaParametri As Generic.Dictionary(Of String, String), _
                                                                ByVal Anno As Integer, ByVal Mese As Integer, ByVal IndirizzoFile As String, Optional ByVal ChiaveTask As Integer = 0) As Boolean
        Try

            Dim FunzioniHR As New FunzioniHR(Login)
            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)


            Dim CodAzienda As String = ""
            If ListaParametri.ContainsKey("CODICEAZIENDA") AndAlso (ListaParametri("CODICEAZIENDA") & "").Trim <> "" Then CodAzienda = (ListaParametri("CODICEAZIENDA") & "").Trim
            ' The company code must be exactly 7 characters after trimming.
            If String.IsNullOrEmpty(CodAzienda) OrElse CodAzienda.Length <> 7 Then Throw New Exception("er_PARAMETRO_CODICEAZIENDA")

            Dim DataInizio As New Date(Anno, Mese, 1)
            ' The last day of the month, found by moving one month ahead and one day back, e.g.
            ' the 30th for a 30-day month.
            Dim DataFine As Date = DataInizio.AddMonths(1).AddDays(-1)
            Dim ListaCodiciDip As ArrayList = FunzioniHR.RecuperaListaDipendentiAnnoMese(DBDataRead, Anno, Mese, True, 0, 0)
            If ListaCodiciDip Is Nothing Then Throw New Exception("er_RecuperaListaDipendentiAnnoMese_" & Anno & "_" & Mese)

            ' Both dictionaries are created once and handed to every per-employee call, so their
            ' contents are shared across employees.
            Dim HashTimbRecap As New Generic.Dictionary(Of String, String)()
            Dim HashGiustEnt As New Generic.Dictionary(Of String, String)()

            Dim RisGenFile As String = ""
            Dim RiscDip As String = ""
            ' IsFileFuoriAzienda stays False here, so no newline is appended per employee and the
            ' markers are replaced with "".
            Dim IsFileFuoriAzienda As Boolean = False

            'Variabili per informazioni aggiuntive sul progresso 
            Dim NDipTot As Integer = 0
            ' NDipSaved holds the total employee count and NDipTot the count processed so far,
            ' reported as e.g. "3-10".
            Dim NDipSaved As Integer = ListaCodiciDip.Count

            'Leggo il tracciato e comparo gli eventi LO FACCIO PER OGNI DIPENDENTE
            For Each CurrCodDip As String In ListaCodiciDip

                RiscDip = GeneraFileStdioPaghe_CentroPaghe_TRORAPRP_Dipendente(FunzioniHR, DBDataRead, CodAzienda, Anno, Mese, (CurrCodDip & "").Trim, DataInizio, DataFine, HashTimbRecap, HashGiustEnt)
                ' A single failing employee aborts the whole run before any file is created.
                If (RiscDip).Trim = "" Then Throw New Exception("er_GeneraFileStdioPaghe_CentroPaghe_TRORAPRP_Dipendente_" & CurrCodDip & "_" & Anno & "_" & Mese)

                'Concatenazione file
                RisGenFile = RisGenFile & RiscDip & If(IsFileFuoriAzienda, Environment.NewLine, "")


                'Informazioni aggiuntive sul progresso di esecuzione
                If ChiaveTask > 0 Then
                    NDipTot += 1
                    ' Progress is written only when a task key was supplied, and a failed update
                    ' aborts the export.
                    If Not FunzioniPegasoWeb.aggJobMonitorState(DBSys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, NDipTot & "-" & NDipSaved, "Generazione File Paghe") Then _
                        Throw New Exception("er_aggJobMonitorState_" & ChiaveTask)

                End If

            Next

            'Salvataggio file paghe
            Using SW As IO.StreamWriter = New IO.StreamWriter(IO.File.Open(IndirizzoFile, IO.FileMode.Create))
                'Rimozione dell'utlimo separatore di record
                If RisGenFile.EndsWith("#|INV|#") Then RisGenFile = RisGenFile.Substring(0, RisGenFile.Length - 7)
                ' The trailing 7-character marker was just removed so it does not become a final
                ' separator. FileMode.Create replaces any existing file.
                RisGenFile = RisGenFile.Replace("#|INV|#", If(IsFileFuoriAzienda, Environment.NewLine, ""))

                SW.Write(RisGenFile)
            End Using

            ' True is returned only after the file has been written.
            Return True

        Catch ex As Exception
            ' Errors from parameters, lookups, progress updates or file I/O all end here and give
            ' False.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

End Class
