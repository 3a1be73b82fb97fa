' Holds HR routines for the daily justification records (giustificativi) of one employee. The main
' routine, CompensaAssenzeStraordinari, loads one day's records and their type master data. It
' then offsets absence minutes against overtime minutes, following the priority lists from
' RecuperaOrdiniGiustificativiGiorni, and writes every change through the caller's connection and
' transaction. The other routines read one justification type or one permission request into a
' structure, or sum the deductible minutes of a day. Their overloads either open their own
' connection from Login.DBAziendaString or reuse a connection and transaction the caller passes
' in.
Imports System.Math
Imports System.IO
Imports System.Data.Odbc
Imports System.Web.HttpContext
Imports TelnoVan.TelnoVan.MatchType
Imports TelnoVan.TelnoVan.GridType
Imports Siberix.ReportWriter.ReportManager
Imports TelnoVan.TelnoVan.AdditionalInfo
Imports TelnoVan.TelnoVan.StrutturaLK
Imports TelnoVan.TelnoVan
Imports TelnoVan.TelnoVan.Uri_allegato
Imports TelnoVan.TelnoVan.StoreType
Imports TelnoVan.TelnoVan.SortType
Imports TelnoVan.TelnoVan.Archivio
Imports TelnoVan.TelnoVan.Ordinamento
Imports TelnoVan.TelnoVan.OrdinamentoInverso
Imports TelnoVan.TelnoVan.StatoRecord

Imports TelnoVan.TelnoVan.PlainLink
Imports ConvalidateSerialKey
Imports TelnoVan.TelnoVan.Controlli
Imports TelnoVan.TelnoVan.FormRef
Imports TelnoVan.TelnoVan.StrutturaLogin

Partial Public Class FunzioniHR

    ''' <summary>
    ''' Returns False after logging on any failure, and True otherwise, including when nothing
    ''' needed compensating. It never commits or rolls back DBDataTran, so updates already written
    ''' before a failure stay in the caller's transaction for the caller to handle.
    ''' </summary>
    Public Function CompensaAssenzeStraordinari(ByRef DBDataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Dipendente As String, Data As Integer) As Boolean
        Try
            '---
            Dim TipoLav As Integer = 2
            ' Builds the text "2,1", which is passed as the type filter when the day's records are
            ' loaded.
            Dim FiltroTipiGiust As String = TipoLav & "," & 1

            Dim AnagraficheGiust As Hashtable = New Hashtable

            Dim AG As AnagraficaGiustif = New AnagraficaGiustif
            Dim Giust As Giustificativo = New Giustificativo
            Dim GiustExtra As Giustificativo = New Giustificativo

            ' GiustDaChiave and GiustDaTipoGiustif are filled but not read later in this method. A
            ' duplicate Chiave makes GiustDaChiave.Add throw, which ends the method with False.
            Dim GiustDaChiave As Hashtable = New Hashtable
            Dim GiustDaTipoGiustif As Hashtable = New Hashtable

            Dim SommeTipiGiust As Hashtable = New Hashtable

            Dim Straord As Hashtable = New Hashtable
            Dim Assenze As Hashtable = New Hashtable

            Dim TmpAssenze As Hashtable = New Hashtable

            Dim StraordNec As Integer

            Dim ListaGiornieOre As Hashtable
            Dim Giorni As Integer
            Dim Ore As Integer


            ' ricavo ore da lavorare assegnando la priorita piu alta mano a mano che scendo nella lista
            ListaGiornieOre = RecuperaOrdiniGiustificativiGiorni(DBDataRead, Dipendente, Data, Data, Ore, Giorni, True)
            ' A Nothing result means the priority lookup failed. An empty table is still accepted
            ' and leaves SolaListaOre empty, so no overtime is consumed.
            If ListaGiornieOre Is Nothing Then Throw New Exception("er_RecuperaOrdiniGiustificativiGiorni_" & Dipendente & "_" & Data)

            Dim SolaListaOre As SortedList = New SortedList
            If ListaGiornieOre.Count > 0 Then
                ' SolaListaOre maps an integer index to comma-separated overtime keys. The loop
                ' further down visits it from Giorni down to Ore.
                SolaListaOre = ListaGiornieOre(Data)
            End If


            ' The day's records come through the write connection and its transaction, so changes
            ' already made in the same transaction are visible here.
            Dim ListaGiust As ArrayList = RecuperaListaGiustificativiGiorno(DBData, DBDataTran, Dipendente, Data, False, True, OrigineGiustif.Nessuno, True, FiltroTipiGiust, False, False, "DATAINIZIO")
            If ListaGiust Is Nothing Then Throw New Exception("er_RecuperaListaGiustificativiGiorno_" & Dipendente & "_" & Data)

            For Each Giust In ListaGiust
                GiustDaChiave.Add(Giust.Chiave, Giust)

                ' recupero il tipo giustif se non l'ho già recuperato
                If AnagraficheGiust.ContainsKey(Giust.fi) Then
                    AG = AnagraficheGiust(Giust.fi)
                Else
                    AG = RecuperaAnagraficaGiustif(DBDataRead, Giust.fi)
                    ' An empty Codice means the lookup found no active type for this code, and the
                    ' whole compensation is aborted.
                    If (AG.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaAnagraficaGiustif_" & Giust.fi)
                End If


                If GiustDaTipoGiustif.ContainsKey(AG.TipoGiust) Then
                    GiustDaTipoGiustif(AG.TipoGiust).Add(Giust)
                Else
                    GiustDaTipoGiustif.Add(AG.TipoGiust, New ArrayList From {Giust})
                End If

                ' The per-type totals of ValiditaMM decide below whether any compensation is
                ' needed and which branch runs.
                If SommeTipiGiust.ContainsKey(AG.TipoGiust) Then
                    SommeTipiGiust(AG.TipoGiust) += Giust.ValiditaMM
                Else
                    SommeTipiGiust.Add(AG.TipoGiust, Giust.ValiditaMM)
                End If

                ' Only absences and overtime go into the working tables. Records of any other type
                ' are counted in the totals but never reduced one by one.
                Select Case AG.TipoGiust

                    Case TipoGiust.Assenze : Assenze.Add(Giust.Chiave, Giust)
                    Case TipoGiust.Straordinari : Straord.Add(Giust.Chiave, Giust)

                End Select

            Next

            'controllo se ci stanno sia assenze che straordinari
            If SommeTipiGiust.ContainsKey(TipoGiust.Assenze) = False OrElse SommeTipiGiust.ContainsKey(TipoGiust.Straordinari) = False Then
                ' If the day lacks either absences or overtime, nothing is offset and nothing is
                ' written.
                Return True
            End If

            ' A positive value means absences exceed overtime, and a negative value means overtime
            ' exceeds absences. For example, 120 absence minutes and 90 overtime minutes give 30.
            StraordNec = SommeTipiGiust(TipoGiust.Assenze) - SommeTipiGiust(TipoGiust.Straordinari)

            ' In the following ElseIf, StraordNec differs from the absence total only when the
            ' overtime total is not zero. It differs from minus the overtime total only when the
            ' absence total is not zero. So the compensation branch runs only when both totals are
            ' non-zero.
            If StraordNec = 0 Then
                'se gli straordinari sono uguali alle assenze azzero tutti i giustificativi
                For Each Giust In ListaGiust
                    ' An exact match zeroes every loaded record, not just the absences and
                    ' overtime, and clears its code because the empty string is passed.
                    If Not ModificaGiustificativo(DBData, DBDataTran, Giust.Chiave, "", Giust.Note, 0, True) Then Throw New Exception("er_ModificaGiustificativo_" & Giust.Chiave)
                Next

            ElseIf StraordNec <> SommeTipiGiust(TipoGiust.Assenze) AndAlso StraordNec <> -SommeTipiGiust(TipoGiust.Straordinari) Then
                ' gli straordinari sono diversi dalle assenze

                For i As Integer = Giorni To Ore Step -1

                    ' Indexes missing from the priority list are skipped. The loop counts down, so
                    ' higher indexes are consumed first.
                    If SolaListaOre.ContainsKey(i) = False Then Continue For

                    ' When every absence is used up, the remaining overtime records keep their
                    ' minutes unchanged.
                    If Assenze.Count = 0 Then Exit For

                    For Each ChiaveStraordTesto As String In (SolaListaOre(i) & "").Split(",")

                        If (ChiaveStraordTesto & "").Trim = "" Then Continue For

                        ' CInt throws on a key that is not numeric, which aborts with False.
                        Dim ChiaveStraord As Integer = CInt(ChiaveStraordTesto.Trim)

                        If Straord.ContainsKey(ChiaveStraord) Then

                            If Assenze.Count = 0 Then Exit For

                            Giust = Straord(ChiaveStraord)

                            ' MinMeno holds the overtime minutes still available to cancel
                            ' absences.
                            Dim MinMeno As Integer = Giust.ValiditaMM

                            ' The loop walks over a copy because it removes absences from Assenze
                            ' while it enumerates them. Hashtable order is not the DATAINIZIO
                            ' order of ListaGiust, so the order in which absences are consumed is
                            ' not defined.
                            TmpAssenze = Assenze.Clone

                            Dim DictEnum As IDictionaryEnumerator = TmpAssenze.GetEnumerator

                            While DictEnum.MoveNext
                                Dim Cop As DictionaryEntry = DictEnum.Current

                                GiustExtra = Cop.Value

                                ' If the overtime covers the whole absence, the absence is zeroed
                                ' and dropped. Otherwise only part of it is cancelled. For
                                ' example, 90 overtime minutes against absences of 60 and 60 zero
                                ' the first one, leave 30 minutes, and then cut the second to 30.
                                If MinMeno >= GiustExtra.ValiditaMM Then

                                    'ho tolto già completamente
                                    If Not ModificaGiustificativo(DBData, DBDataTran, GiustExtra.Chiave, "", GiustExtra.Note, 0, True) Then Throw New Exception("er_ModificaGiustificativo_" & GiustExtra.Chiave)

                                    ' Removing the absence keeps later overtime records from
                                    ' reusing an absence that is already cancelled.
                                    Assenze.Remove(GiustExtra.Chiave)
                                    MinMeno -= GiustExtra.ValiditaMM

                                Else
                                    'ho eliminato solo una parte
                                    GiustExtra.ValiditaMM -= MinMeno

                                    ' A partially cancelled absence keeps its code (fi) and gets
                                    ' the reduced minutes.
                                    If Not ModificaGiustificativo(DBData, DBDataTran, GiustExtra.Chiave, GiustExtra.fi, GiustExtra.Note, GiustExtra.ValiditaMM, False) Then Throw New Exception("er_ModificaGiustificativo_" & GiustExtra.Chiave)
                                    ' The reduced copy is written back, so the next overtime
                                    ' record sees the updated minutes whether Giustificativo is a
                                    ' reference or a value type.
                                    Assenze(GiustExtra.Chiave) = GiustExtra
                                    MinMeno = 0
                                End If

                                ' Leaving as soon as MinMeno reaches 0 keeps the later absences
                                ' untouched.
                                If MinMeno = 0 Then Exit While

                            End While

                            ' se MinMeno = 0 lo straordinario è stato usato tutto e lo azzero, altrimenti lascio i minuti rimasti
                            If MinMeno = 0 Then
                                'ho tolto già completamente
                                If Not ModificaGiustificativo(DBData, DBDataTran, Giust.Chiave, "", Giust.Note, 0, True) Then Throw New Exception("er_ModificaGiustificativo_" & Giust.Chiave)
                            Else
                                ' metto le poche ore mancanti
                                If Not ModificaGiustificativo(DBData, DBDataTran, Giust.Chiave, Giust.fi, Giust.Note, MinMeno, False) Then Throw New Exception("er_ModificaGiustificativo_" & Giust.Chiave)
                            End If

                        End If

                    Next

                Next

            End If

            ' Reached after an exact zeroing, after a partial compensation, or when the branch
            ' condition was false.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Expects RigheDati to be already positioned on a row, with MoveNext called. The three flags
    ''' are True only when the trimmed text is "true" in any letter case. The other columns are
    ''' assigned with implicit conversion, so a conversion failure returns Nothing after logging.
    ''' </summary>
    Public Function RiempiStrutturaAnagraficaGiustif(RigheDati As IEnumerator) As AnagraficaGiustif
        Try
            Dim AnagGiustif As AnagraficaGiustif = New AnagraficaGiustif
            With AnagGiustif
                .Codice = RigheDati.Current("CODICE")
                .Descrizione = RigheDati.Current("DESCRIZIONE")
                .AutoFest = (RigheDati.Current("AUTOFEST") & "").Trim.ToLower = "true"
                .AutoFerie = (RigheDati.Current("AUTOFERIE") & "").Trim.ToLower = "true"
                .AutoStraord = (RigheDati.Current("AUTOSTRAORD") & "").Trim.ToLower = "true"
                .TipoGiust = RigheDati.Current("TIPOGIUST")
                .Arrotondamento = RigheDati.Current("ARROTONDAMENTO")
                .Alias = RigheDati.Current("ALIAS")
                .TipoValore = RigheDati.Current("TIPOVALORE")
                .StornaDaOreLav = RigheDati.Current("STORNADAORELAV")
                .RichiestaApprovazione = RigheDati.Current("RICHIESTAAPPROVAZIONE")
                .GiorniSenzaTurno = RigheDati.Current("GIORNISENZATURNO")
                .UsoInterno = RigheDati.Current("USOINTERNO")
                .TotalizzaInRecapPresenze = RigheDati.Current("TOTRECAPPRESENZE")
                .DispEventoMS = RigheDati.Current("DISPEVENTOMS")
                .SegnoReportOreLav = RigheDati.Current("SEGNOREPORTORELAV")
            End With

            Return AnagGiustif

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    'recupero tipi giustificativo
    Public Function RecuperaAnagraficaGiustif(Codice As String) As AnagraficaGiustif
        ' Opens and owns its connection. The Finally block closes it if an exception left it open.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Ris As AnagraficaGiustif = RecuperaAnagraficaGiustif(DBData, Nothing, Codice)

            DBData.Close()

            Return Ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally

            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If

        End Try
    End Function
    Public Function RecuperaAnagraficaGiustif(ByRef DBData As OdbcConnection, Codice As String) As AnagraficaGiustif
        Try
            Dim Ris As AnagraficaGiustif = RecuperaAnagraficaGiustif(DBData, Nothing, Codice)

            Return Ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try
    End Function
    ''' <summary>
    ''' Matches codes that belong to the current company or to no company and whose STATO is empty.
    ''' The code is passed through Utility.ValidateString before it is concatenated into the SQL.
    ''' </summary>
    Public Function RecuperaAnagraficaGiustif(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Codice As String) As AnagraficaGiustif
        Try
            Dim StrSql As String = "SELECT * FROM an_hr_giustif WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND CODICE = '" & Utility.ValidateString((Codice & "").Trim, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'"
            Dim TipiGiust As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, StrSql)
            If TipiGiust Is Nothing Then Throw New Exception("er_GetIEnumerator_" & StrSql)

            ' When no row matches, the result is an empty structure rather than Nothing, and
            ' callers detect this by an empty Codice.
            Dim Giustif As New AnagraficaGiustif
            ' If several rows match, each one overwrites the previous one, so the last row read is
            ' returned.
            While TipiGiust.MoveNext
                Giustif = RiempiStrutturaAnagraficaGiustif(TipiGiust)
            End While

            Return Giustif

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Returns -1 on failure. Because the query coalesces to 0, a day without matching records
    ''' gives 0, which is not an error.
    ''' </summary>
    Public Function CalcolaTotaleMinutiStorno(Dipendente As String, Data As Integer) As Integer
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Ris As Integer = CalcolaTotaleMinutiStorno(DBData, Nothing, Dipendente, Data)
            If Ris <= -1 Then Throw New Exception("er_CalcolaTotaleMinutiStorno_" & Dipendente & "_" & Data)

            DBData.Close()
            Return Ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally

            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If

        End Try
    End Function
    Public Function CalcolaTotaleMinutiStorno(ByRef DBData As OdbcConnection, Dipendente As String, Data As Integer) As Integer
        Try

            Return CalcolaTotaleMinutiStorno(DBData, Nothing, Dipendente, Data)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    Public Function CalcolaTotaleMinutiStorno(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Dipendente As String, Data As Integer) As Integer
        Try
            ' Sums the minutes of the employee's records for the day that have STORNADAORELAV = 1,
            ' excluding TIPOGIUST 1. The day is concatenated into the SQL as an integer.
            Dim StrSql As String = "SELECT COALESCE(SUM(VALIDITAMM), 0) FROM vl_giustif WHERE (DITTA IS NULL OR DITTA = '' OR DITTA= ?) AND (STATO IS NULL OR STATO = '')"
            StrSql += " AND DIPENDENTE = ?"
            StrSql += " AND GIORNOLAV = " & Data
            StrSql += " AND TIPOGIUST <> " & 1
            StrSql += " AND STORNADAORELAV = 1"

            Dim DBCommand As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DBCommand = New OdbcCommand(StrSql, DBData)
            Else
                DBCommand = New OdbcCommand(StrSql, DBData, DBDataTran)
            End If
            ' ODBC binds the ? markers by position, so these parameters must stay in this order:
            ' company first, then employee. The names given here are ignored.
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            DBCommand.Parameters.AddWithValue("@DIPENDENTE", Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "")

            ' The scalar result is converted implicitly to Integer for the return value.
            Return DBCommand.ExecuteScalar

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Like the other fill routine, it reads the enumerator's current row. Only DATAAPPROVAZIONE is
    ''' checked for DBNull and mapped to Nothing. A null in any other column that does not convert
    ''' makes the routine log the error and return Nothing.
    ''' </summary>
    Public Function RiempiStrutturaRichiestaPermesso(RigheDati As IEnumerator) As RichiestaPermesso
        Try
            Dim RichPerm As New RichiestaPermesso
            With RichPerm
                .Chiave = RigheDati.Current("CHIAVE")
                .Dipendente = RigheDati.Current("DIPENDENTE")
                .DataRichiesta = RigheDati.Current("DATARICHIESTA")
                .CodGiustif = RigheDati.Current("CODGIUSTIF")
                .DataInizio = RigheDati.Current("DATAINIZIO")
                .DataFine = RigheDati.Current("DATAFINE")
                .Nota = RigheDati.Current("NOTA")
                .Responsabile = RigheDati.Current("RESPONSABILE")
                .StatoApprovazione = RigheDati.Current("STATOAPPROVAZIONE")
                .DataApprovazione = If(RigheDati.Current("DATAAPPROVAZIONE") IsNot DBNull.Value, RigheDati.Current("DATAAPPROVAZIONE"), Nothing)
                .UserApprovazione = RigheDati.Current("USERAPPROVAZIONE")
                .ChiaveTicket = RigheDati.Current("CHIAVETICKET")
                .GiornataIntera = RigheDati.Current("GIORNATAINTERA")
            End With
            Return RichPerm

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    'recupero dati richiesta permesso
    Public Function RecuperaRichiestaPermesso(Chiave As Integer) As RichiestaPermesso
        ' Opens its own connection and delegates to the overload that takes a transaction. The
        ' connection is closed in Finally if an exception left it open.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Ris As RichiestaPermesso = RecuperaRichiestaPermesso(DBData, Nothing, Chiave)

            DBData.Close()

            Return Ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally

            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If

        End Try
    End Function
    ''' <summary>
    ''' Reuses the caller's open connection without a transaction, and returns Nothing after logging
    ''' on failure.
    ''' </summary>
    Public Function RecuperaRichiestaPermesso(ByRef DBData As OdbcConnection, Chiave As Integer) As RichiestaPermesso
        Try
            Dim Ris As RichiestaPermesso = RecuperaRichiestaPermesso(DBData, Nothing, Chiave)

            Return Ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
End Class
