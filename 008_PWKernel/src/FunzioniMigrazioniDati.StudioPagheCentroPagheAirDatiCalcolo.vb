' Builds fixed-width payroll export text from HR attendance data and loads calculation rows for a
' given format and diameter. GeneraFileStdioPaghe_CentroPaghe_TRORAPRP_Dipendente walks one
' employee day by day. For each day it writes a record with scheduled times, theoretical and
' computed minutes, and up to six justification slots. It then adds summary records for the whole
' period. The StampaOrario and StampaTotOre helpers render times and minute totals as zero-padded
' digit fields. The RecuperaListaAirDatiCalcolo overloads all run one query that fills
' Air_DatiCalcolo structures through RiempiStrutturaAirDatiCalcolo; each overload logs any error
' and returns Nothing.
Partial Public Class FunzioniMigrazioniDati

#Region "Dati Paghe CENTRO PAGHE TRORAPRP"


    ''' <summary>
    ''' Estrapola i dati della timbratura di un dipendente in formato compatibile col programma Paghe TRORAPRP
    ''' </summary>
    ''' <param name="FunzioniHR">Funzioni_HR per gli accessi ai metodi standard HR.</param>
    ''' <param name="DBDataRead">Database Aperto</param>
    ''' <param name="CodAzienda">Azienda del dipendente.</param>
    ''' <param name="Anno">Anno di estrazione dei dati.</param>
    ''' <param name="Mese">Mese di estrazione dei dati.</param>
    ''' <param name="Dipendente">Dipendente di cui estrapolare i dati.</param>
    ''' <param name="DataInizio">Data di avvio estrazione</param>
    ''' <param name="DataFine">Data di fine periodo di estrazione.</param>
    ''' <param name="HashAliasGiust">Dizionario che dovrà essere riempito/leggerà dati già diventati con i giustificativi aritmetici da codici interni a 4 caratteri</param>
    ''' <param name="HashDescGiust">Dizionario che contiene la descrizione dei giustificativi associati ai codici a 4 caratteri</param> 
    ''' <returns>File di estrazione dati TRORAPRP di produttività</returns>
    Private Function GeneraFileStdioPaghe_CentroPaghe_TRORAPRP_Dipendente(ByRef FunzioniHR As FunzioniHR,
                                                                          ByRef DBDataRead As System.Data.Odbc.OdbcConnection, ByVal CodAzienda As String,
                                                                          ByVal Anno As Integer, ByVal Mese As Integer,
                                                                          ByVal Dipendente As String, ByVal DataInizio As Date, ByVal DataFine As Date,
                                                                          ByRef HashAliasGiust As Dictionary(Of String, String),
                                                                          ByRef HashDescGiust As Dictionary(Of String, String)
                                                                          ) As String
        Try

            Dim DatiHrDipendente As FunzioniHR.DatiHrDipendente = FunzioniHR.PrelevaAnagraficaDatiHR(DBDataRead, Dipendente)
            ' A blank Codice means the employee record was not found, so the export stops and the
            ' catch block returns an empty string.
            If (DatiHrDipendente.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaDatiHR_" & Dipendente)

            Dim TimbrRecap As New FunzioniHR.TimbrRecap
            Dim OrarioGiorno As New FunzioniHR.OrariGiorno

            Dim Termina As Boolean = False
            Dim DataCorrente As New Date(DataInizio.Ticks)

            Dim TotOrarioGiornoApp As New TimeSpan()
            Dim TotOrePeriodoStraordAppTS As New TimeSpan()

            Dim ListaGiust As ArrayList = Nothing
            Dim HashGiustValidMM As New Hashtable
            Dim ValiditaDaCalcolare As Double = 0

            Dim AliasGiust As String = ""
            Dim DescrGiust As String = ""

            Dim Terminatore As String = Chr(&HD) & Chr(&HA)


            Dim Reparto As String = ""
            Dim Pausa As String = ""
            Dim Dettaglio As String = ""

            Dim Versione As Integer = 1
            Dim OrigineInformazione As Integer = 2
            Dim Testata As String = ""
            Dim Dati As String = ""

            ' The header fields are 7, 1, 1, 1, 4 and 16 characters wide, 30 in all. PadLeft never
            ' truncates, so a longer company code, serial number or tax code lengthens every
            ' record and shifts the fields after it.
            Testata = CodAzienda.PadLeft(7, " ") & Reparto.PadLeft(1, " ") & Pausa.PadLeft(1, " ") & Dettaglio.PadLeft(1, " ") & DatiHrDipendente.Matricola.PadLeft(4, "0"c) & DatiHrDipendente.CodiceFiscale.PadLeft(16, " ")
            ' The month is padded to two digits after the year digits, so Mese 3 becomes "03".
            Dim Periodo As String = Anno.ToString & Mese.ToString.PadLeft(2, "0"c)
            ' Daily records carry the digit 1 and period summary records carry 2 in the same
            ' position right after the header. That digit is the only thing that tells the two
            ' record kinds apart.
            Dim CodValoriOrari As String = Testata & Versione & Periodo
            Dim CodValoriOrariGiust As String = Testata & OrigineInformazione & Periodo

            'RECUPERARE LA LISTA DEGLI ORARI GIORNO DELLL'UTENTE
            Dim Giornaliere As Hashtable = FunzioniHR.RecuperaHashOrariGiorno(DBDataRead, DatiHrDipendente.Codice, CInt(DataInizio.ToString("yyyyMMdd")), CInt(DataFine.ToString("yyyyMMdd")), False)
            If Giornaliere Is Nothing Then Throw New Exception("er_RecuperaHashOrariGiorno_" & DatiHrDipendente.Codice & " " & Anno & " " & Mese)
            Dim Riga As String = ""

            Dim TotOrePeriodo As Decimal = 0
            Dim HashTotOrePeriodoStraordApp As New Dictionary(Of String, Decimal)
            Dim Pagat As String = ""
            Dim DataCorrenteInt As Integer = 0

            ' Both bounds are inclusive. A DataInizio later than DataFine writes no daily records,
            ' but the "OL" summary is still written with zero minutes.
            While DataCorrente <= DataFine

                DataCorrenteInt = CInt(Utility.FormatDateTime(DataCorrente, "yyyyMMdd"))

                Dim TotOrePeriodoTS As Decimal = 0
                Dim TotOrePeriodoTSReali As Decimal = 0
                Dim HashTotOreStraordApp As New Dictionary(Of String, Decimal)

                TimbrRecap = FunzioniHR.RecuperaTimbrRecap(DBDataRead, Dipendente, CInt(DataCorrenteInt), False)
                If (TimbrRecap.Dipendente & "").Trim = "" Then Throw New Exception("er_RecuperaTimbrRecap_" & Dipendente & "_" & DataCorrenteInt)

                ' Converts the balance hours, minus the hours already covered by overtime
                ' justifications, into minutes. For example, OreSaldo 8.5 and OreGiustStraord 1
                ' give 450 minutes; a reversal of 30 then leaves 420 minutes, that is 7 hours in
                ' TotOrePeriodoTS.
                Dim TotMinutiOrarioAS As New Decimal((TimbrRecap.OreSaldo - TimbrRecap.OreGiustStraord) * 60)  'Il totale dei minuti richiesti originalmente in assenza giust straord.
                Dim TotMinutiStorno As Integer = FunzioniHR.CalcolaTotaleMinutiStorno(DBDataRead, Dipendente, DataCorrenteInt)

                ' CalcolaTotaleMinutiStorno reports failure with a negative value, so any negative
                ' result aborts the whole export.
                If TotMinutiStorno <= -1 Then Throw New Exception("er_CalcolaTotaleMinutiStorno_" & Dipendente & "_" & DataCorrenteInt)
                TotMinutiOrarioAS = Decimal.Subtract(TotMinutiOrarioAS, TotMinutiStorno)
                TotOrePeriodoTS = Decimal.Divide(TotMinutiOrarioAS, 60)
                TotOrePeriodoTSReali = New Decimal(TimbrRecap.OreTeoriche)
                ' Accumulates the computed hours over all days; the "OL" summary record uses this
                ' sum after the loop.
                TotOrePeriodo += TotOrePeriodoTS

                'RECUPERARE LA LISTA DEI GIUSTIFICATIVI DELL'UTENTE
                ListaGiust = FunzioniHR.RecuperaListaGiustificativiGiorno(DBDataRead, Dipendente, DataCorrenteInt, False, True, FunzioniHR.OrigineGiustif.Nessuno, False, "", True, True, "DATAINIZIO") 'ATTENZIONE OBBLIGATORIO TRUE o NO STORNI SU ORE SCOMPONI NEI DAILY
                If ListaGiust Is Nothing Then Throw New Exception("er_RecuperaListaGiustificativiGiorno_" & Dipendente & "_" & DataCorrenteInt)
                Dim Giustif As FunzioniHR.Giustificativo
                For Each Giustif In ListaGiust
                    AliasGiust = ""
                    ' Justifications with no code, or flagged as Abbuono, are not exported and add
                    ' nothing to either total.
                    If (Giustif.fi & "").Trim <> "" AndAlso Giustif.Abbuono = False Then
                        ' HashAliasGiust is passed by reference and acts as a cache across calls.
                        ' An empty alias is stored too, so a code without an alias is looked up
                        ' only once and is then skipped on every later day.
                        If HashAliasGiust.ContainsKey((Giustif.fi & "").Trim) Then
                            AliasGiust = HashAliasGiust(((Giustif.fi & "").Trim))
                        Else
                            AliasGiust = "" & Utility.GetCodeValue(DBDataRead, "an_hr_giustif", (Giustif.fi & "").Trim, "CODICE", "ALIAS", True, Nothing, "", -1) & ""
                            HashAliasGiust.Add((Giustif.fi & "").Trim, (AliasGiust & "").Trim)
                        End If

                        If (AliasGiust & "").Trim <> "" Then

                            ' Descriptions are keyed by alias but read by code. When several codes
                            ' share one alias, the first code met supplies the description.
                            If HashDescGiust.ContainsKey((AliasGiust & "").Trim) = False Then
                                Dim DescrGiust2 As String = "" & Utility.GetCodeValue(DBDataRead, "an_hr_giustif", (Giustif.fi & "").Trim, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                                HashDescGiust.Add((AliasGiust & "").Trim, (DescrGiust2 & "").Trim)
                            End If

                            ' HashGiustValidMM totals minutes per alias across the whole period
                            ' and feeds the summary records written after the loop.
                            If HashGiustValidMM.ContainsKey((AliasGiust & "").Trim) Then
                                HashGiustValidMM((AliasGiust & "").Trim) += Giustif.ValiditaMM
                            Else
                                HashGiustValidMM.Add((AliasGiust & "").Trim, Giustif.ValiditaMM)
                            End If

                            ' HashTotOreStraordApp is recreated each day, so it holds only this
                            ' day's minutes per alias for the justification slots of the daily
                            ' record.
                            If HashTotOreStraordApp.ContainsKey((AliasGiust & "").Trim) Then
                                HashTotOreStraordApp((AliasGiust & "").Trim) += Giustif.ValiditaMM
                            Else
                                HashTotOreStraordApp.Add((AliasGiust & "").Trim, Giustif.ValiditaMM)
                            End If

                        End If
                    End If
                Next

                'RECUPERARE LA RIGA DEL PERIODO CORRENTE
                OrarioGiorno = New FunzioniHR.OrariGiorno
                ' A day with no timetable keeps an empty OrariGiorno whose Anno is 0. All three
                ' scheduled time fields then print as "0000".
                If Giornaliere.ContainsKey(DataCorrenteInt) Then
                    OrarioGiorno = CType(Giornaliere(DataCorrenteInt), FunzioniHR.OrariGiorno)
                End If

                Dim DataEntrataTOrd As Date = Date.MinValue
                Dim DataUscitaTOrd As Date = Date.MinValue
                Dim DataRientroTOrd As Date = Date.MinValue

                ' These actual-time variables are never assigned, so they stay at Date.MinValue.
                ' For Date, that value equals Nothing, so their three slots are always written as
                ' "0000".
                Dim DataEntrataTReali As Date = Date.MinValue
                Dim DataUscitaTReali As Date = Date.MinValue
                Dim DataRientroTReali As Date = Date.MinValue

                Dim DataEntrataTRecup As Date = Date.MinValue
                Dim DataUscitaTRecup As Date = Date.MinValue
                Dim DataRientroTRecup As Date = Date.MinValue

                If OrarioGiorno.Anno > 0 Then
                    If OrarioGiorno.Entrata <> Nothing Then
                        DataEntrataTOrd = OrarioGiorno.Entrata
                    End If

                    If OrarioGiorno.InizioPausa <> Nothing Then
                        DataUscitaTOrd = OrarioGiorno.InizioPausa
                    End If

                    If OrarioGiorno.FinePausa <> Nothing Then
                        DataRientroTOrd = OrarioGiorno.FinePausa
                    End If

                    ' The end of the working day goes into the exit slot when there is no break.
                    ' Otherwise it goes into the return slot and overwrites FinePausa. For
                    ' example, 08:00 with a 12:00-13:00 break and 17:00 end gives 0800, 1200,
                    ' 1700; with no break the same day gives 0800, 1700, 0000.
                    If OrarioGiorno.Uscita <> Nothing Then
                        If DataUscitaTOrd = Nothing Then
                            DataUscitaTOrd = OrarioGiorno.Uscita
                        Else
                            DataRientroTOrd = OrarioGiorno.Uscita
                        End If
                    End If
                End If
                ' The Date overload of StampaTotOre4 is chosen here and prints the time of day as
                ' HHmm. The two five-digit totals that follow turn hours into minutes, so 7.5
                ' hours becomes 450 minutes and prints as "00730".
                Pagat = CodValoriOrari & DataCorrenteInt &
                    If(DataEntrataTOrd = Nothing, "0000", GeneraFileStdioPaghe_CentroPaghe_TRORAPRP_StampaTotOre4(DataEntrataTOrd)) &
                    If(DataUscitaTOrd = Nothing, "0000", GeneraFileStdioPaghe_CentroPaghe_TRORAPRP_StampaTotOre4(DataUscitaTOrd)) &
                    If(DataRientroTOrd = Nothing, "0000", GeneraFileStdioPaghe_CentroPaghe_TRORAPRP_StampaTotOre4(DataRientroTOrd)) &
                    If(DataUscitaTReali = Nothing, "0000", GeneraFileStdioPaghe_CentroPaghe_TRORAPRP_StampaTotOre4(DataUscitaTReali)) &
                    If(DataEntrataTReali = Nothing, "0000", GeneraFileStdioPaghe_CentroPaghe_TRORAPRP_StampaTotOre4(DataEntrataTReali)) &
                    If(DataRientroTReali = Nothing, "0000", GeneraFileStdioPaghe_CentroPaghe_TRORAPRP_StampaTotOre4(DataRientroTReali)) &
                    GeneraFileStdioPaghe_CentroPaghe_TRORAPRP_StampaTotOre5(CType((TotOrePeriodoTSReali * 60), Decimal)) &
                    GeneraFileStdioPaghe_CentroPaghe_TRORAPRP_StampaTotOre5(CType((TotOrePeriodoTS * 60), Decimal))

                Dim Contatore As Integer = 1
                Dim TotaleVoceStraordStr As String = ""
                ' Each alias adds a 9-character slot: the code padded to 4 characters plus 5
                ' digits of minutes. The value is already in minutes (ValiditaMM), so unlike the
                ' hour totals it is not multiplied by 60.
                For Each Elem As KeyValuePair(Of String, Decimal) In HashTotOreStraordApp
                    Pagat &= (Elem.Key & "").PadRight(4, " ")
                    Pagat &= GeneraFileStdioPaghe_CentroPaghe_TRORAPRP_StampaTotOre5(Elem.Value)
                    TotaleVoceStraordStr &= "S"
                    Contatore += 1 'Conteggio delle voci pagate, poi servirà al programma.
                Next

                ' Fills the remaining slots up to six. With two aliases Contatore ends at 3, so
                ' slots 3 to 6 are written as four blank codes and "00000", and the flag string
                ' becomes "SS    ". With more than six aliases no filler is written and the record
                ' grows longer.
                For Contatore1 As Integer = Contatore To 6
                    Pagat &= "".PadRight(4, " ") & "".PadLeft(5, "0"c)
                    TotaleVoceStraordStr &= " "
                Next


                Pagat &= TotaleVoceStraordStr

                ' Adds a two-letter day type: Saturday, Sunday, or any other day.
                Select Case DataCorrente.DayOfWeek
                    Case DayOfWeek.Saturday
                        Pagat &= "SA"
                    Case DayOfWeek.Sunday
                        Pagat &= "DO"
                    Case Else
                        Pagat &= "GL"
                End Select

                ' Closes the daily record with fixed blank and zero filler fields and a CR LF
                ' pair.
                Pagat &= "".PadLeft(15, " ") & "".PadLeft(1, " ") & "".PadLeft(5, "0"c) & "".PadLeft(5, "0"c) & "".PadLeft(2, " ") & "".PadLeft(16, " ") & "".PadLeft(7, " ") & Terminatore

                ' Every record already ends in CR LF and is followed by the "#|INV|#" marker, so
                ' the returned text is a series of marker-separated records.
                Dati &= Pagat & "#|INV|#"

                DataCorrente = DataCorrente.AddDays(1)

            End While

            Dim CodIntera As String = "OL"
            Dim DescIntera As String = "Ore Lavorative"
            Dim Seq As Integer = 1
            ' The first summary record always has sequence 1 and code "OL", and carries the period
            ' total of computed minutes. The description is padded to 30 characters and followed
            ' by fixed filler fields.
            Pagat = CodValoriOrariGiust & Seq.ToString.PadLeft(8, "0"c) & CodIntera.PadLeft(4, " ") & GeneraFileStdioPaghe_CentroPaghe_TRORAPRP_StampaTotOre5(CType((TotOrePeriodo * 60), Decimal)) &
            DescIntera.PadRight(30, " ") & "".PadLeft(8, " ") & "".PadLeft(1, " ") & "".PadLeft(4, "0"c) & "".PadLeft(1, " ") & "".PadLeft(7, "0"c) & "".PadLeft(15, "0"c) & "".PadLeft(15, "0"c) & "".PadLeft(65, " ") & Terminatore

            Dati &= Pagat & "#|INV|#"

            Dim Elem2 As System.Collections.DictionaryEntry
            ' Each alias found in the period gets one summary record numbered from 2 upward. Their
            ' order follows Hashtable enumeration, which does not depend on insertion order.
            For Each Elem2 In HashGiustValidMM
                Dim DescGiusyCorrente As String = ""
                If HashDescGiust.ContainsKey(CType(Elem2.Key, String)) Then
                    DescGiusyCorrente = CType(HashDescGiust(CType(Elem2.Key, String)), String).Trim
                    ' The description field is 30 characters wide, so longer text is cut here
                    ' before padding.
                    If DescGiusyCorrente.Length > 30 Then DescGiusyCorrente = DescGiusyCorrente.Substring(0, 30)
                End If
                Seq += 1


                Pagat = CodValoriOrariGiust & Seq.ToString.PadLeft(8, "0"c) & Elem2.Key.PadLeft(4, " ") & GeneraFileStdioPaghe_CentroPaghe_TRORAPRP_StampaTotOre5(CDec(Elem2.Value)) &
                    DescGiusyCorrente.PadRight(30, " ") & "".PadLeft(8, " ") & "".PadLeft(1, " ") & "".PadLeft(4, "0"c) & "".PadLeft(1, " ") & "".PadLeft(7, "0"c) & "".PadLeft(15, "0"c) & "".PadLeft(15, "0"c) & "".PadLeft(65, " ") & Terminatore

                Dati &= Pagat & "#|INV|#"

            Next

            Return Dati

        Catch ex As Exception
            ' Any failure is logged, and the method returns an empty string in place of partial
            ' data.
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Conversione dei TimeSPan da alfabetici a caratteri numerici.
    ''' </summary>
    ''' <param name="Orario">Orario da normalizzare rispetto ai formati paghe del programma Destinatario dell'esportazione HR.</param>
    ''' <returns>Orario Normalizzato</returns>
    Private Function GeneraFileStdioPaghe_CentroPaghe_TRORAPRP_StampaOrario(ByVal Orario As TimeSpan) As String
        ' Only the hours and minutes components are used and days are ignored, so a span of 1 day
        ' 2 hours prints as "0200".
        Dim OrarioStringa As String = ""
        OrarioStringa =
            Orario.Hours.ToString.PadLeft(2, "0"c) & Orario.Minutes.ToString.PadLeft(2, "0"c)

        Return OrarioStringa
    End Function

    ''' <summary>
    ''' Converte il totale minuti (Decimal) in caratteri per la scomposizione in Ore e Minuti su file dati paghe.
    ''' </summary>
    ''' <param name="TotaleMin">Totale minuti (decimale) riportato ad un formato compatibile col destinatario.</param>
    ''' <returns>Stringa di 5 cifre: 3 per le ORE seguite da 2 per i MINUTI.</returns>
    Private Function GeneraFileStdioPaghe_CentroPaghe_TRORAPRP_StampaTotOre5(ByVal TotaleMin As Decimal) As String
        Dim TotaleMinRit As String = ""
        ' Splits a minute total into hours and remaining minutes. For example, 510 gives Ore 8 and
        ' Minuti 30, which prints as "00830".
        Dim Ore As Integer = Convert.ToInt32(Math.Floor(TotaleMin / 60))
        Dim Minuti As Integer = Convert.ToInt32(TotaleMin Mod 60)
        TotaleMinRit =
            Ore.ToString.PadLeft(3, "0"c) & Minuti.ToString.PadLeft(2, "0"c)

        Return TotaleMinRit
    End Function

    ''' <summary>
    ''' Works like StampaTotOre5 but gives hours only two digits. Totals of 6000 minutes or more
    ''' therefore produce a longer string.
    ''' </summary>
    Private Function GeneraFileStdioPaghe_CentroPaghe_TRORAPRP_StampaTotOre4(ByVal TotaleMin As Decimal) As String
        Dim TotaleMinRit As String = ""
        Dim Ore As Integer = Convert.ToInt32(Math.Floor(TotaleMin / 60))
        Dim Minuti As Integer = Convert.ToInt32(TotaleMin Mod 60)
        TotaleMinRit =
            Ore.ToString.PadLeft(2, "0"c) & Minuti.ToString.PadLeft(2, "0"c)

        Return TotaleMinRit
    End Function

    Private Function GeneraFileStdioPaghe_CentroPaghe_TRORAPRP_StampaTotOre4(ByVal Orario As Date) As String
        Dim TotaleMinRit As String = ""
        ' "HH" is the 24-hour clock, so 17:05 prints as "1705"; the date part is dropped.
        TotaleMinRit = Orario.ToString("HHmm")

        Return TotaleMinRit
    End Function

#End Region

#Region "Dati Calcolo Air"
    ''' <summary>
    ''' Prepara dalla riga la struttura AirDatiCalcolo.
    ''' </summary>
    ''' <param name="RigheDati">Enumerazione delle righe restituite dalla DB Read. - SOLO QUELLE INTERESSATE.</param>
    ''' <returns>Struttura AirDatiCalcolo valorizzata interamente con i campi prelevati dal DB Read.</returns>
    Private Function RiempiStrutturaAirDatiCalcolo(ByVal RigheDati As IEnumerator) As FunzioniMigrazioniDati.Air_DatiCalcolo

        ' The enumerator must already be on a row through MoveNext. A missing column or a DBNull
        ' value makes a cast fail, so the method logs and returns Nothing, and the caller's loop
        ' adds that Nothing to the list.
        Try

            Dim AirDatiCalcolo As New FunzioniMigrazioniDati.Air_DatiCalcolo
            With AirDatiCalcolo

                .Formato = CType(RigheDati.Current("FORMATO"), String)
                .Diametro = CType(RigheDati.Current("DIAMETRO"), String)

                .CoeffIng = CType(RigheDati.Current("COEFFING"), Decimal)
                .Um = CType(RigheDati.Current("UM"), String)
                .UmAlt = CType(RigheDati.Current("UMALT"), String)
                .UmLun = CType(RigheDati.Current("UMLUN"), String)
                .Formula = CType(RigheDati.Current("FORMULA"), String)
                .Ordine = CType(RigheDati.Current("ORDINE"), Integer)

            End With

            Return AirDatiCalcolo

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Opens its own connection from Login.DBAziendaString, runs the query without a transaction
    ''' and closes the connection again.
    ''' </summary>
    Public Function RecuperaListaAirDatiCalcolo(ByVal Formato As String, ByVal Diametro As String) As ArrayList

        Dim DBData As New Data.Odbc.OdbcConnection()

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim AirDatiCalcolo As ArrayList = Me.RecuperaListaAirDatiCalcolo(DBData,
                                                                         Nothing,
                                                                         Formato,
                                                                         Diametro)
            ' The inner overload returns Nothing only on failure. An empty result is an empty
            ' list, so this check raises only on real errors.
            If AirDatiCalcolo Is Nothing Then Throw New Exception("er_RecuperaListaAirDatiCalcolo_" & Formato & "_" & Diametro)
            DBData.Close()
            Return AirDatiCalcolo

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Runs on both paths, so the connection is released even when the query or the Nothing
            ' check throws.
            If DBData.State <> System.Data.ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' For callers that already hold an open connection; it passes Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaListaAirDatiCalcolo(ByRef DBData As Data.Odbc.OdbcConnection,
                                                ByVal Formato As String, ByVal Diametro As String) As ArrayList
        Try
            Return Me.RecuperaListaAirDatiCalcolo(DBData,
                                                  Nothing,
                                                  Formato,
                                                  Diametro)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaListaAirDatiCalcolo(ByRef DBData As Data.Odbc.OdbcConnection,
                                                ByRef DBDataTran As Data.Odbc.OdbcTransaction,
                                                ByVal Formato As String, ByVal Diametro As String) As ArrayList

        Try
            ' Selects rows that belong to the current company or to no company, and whose STATO is
            ' null or empty. Each value goes through Utility.ValidateString before being
            ' concatenated into the SQL text.
            Dim SQL As String = "SELECT * FROM airp_daticalcolo WHERE (DITTA IS NULL OR DITTA = '" & Utility.ValidateString((Login.Azienda & "").Trim, TelnoVan.TelnoVan.MatchType.EGUALE) & "') AND (STATO IS NULL OR STATO = '') "
            SQL &= " AND FORMATO = '" & Utility.ValidateString((Formato & "").Trim, TelnoVan.TelnoVan.MatchType.EGUALE) & "'"
            SQL &= " AND DIAMETRO = '" & Utility.ValidateString((Diametro & "").Trim, TelnoVan.TelnoVan.MatchType.EGUALE) & "'"
            ' The ORDINE column sets the list order, and RiempiStrutturaAirDatiCalcolo also copies
            ' it into the Ordine field of each structure.
            SQL &= " ORDER BY ORDINE"

            Dim IEnumerator As IEnumerator = Utility.GetIEnumerator(DBData, DBDataTran, SQL, Nothing)
            If IEnumerator Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQL)
            Dim AirDatiCalcolo As New ArrayList
            ' Adds one structure per row in query order. No rows leaves the list empty rather than
            ' Nothing.
            While IEnumerator.MoveNext
                AirDatiCalcolo.Add(Me.RiempiStrutturaAirDatiCalcolo(IEnumerator))
            End While

            Return AirDatiCalcolo

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region

End Class
