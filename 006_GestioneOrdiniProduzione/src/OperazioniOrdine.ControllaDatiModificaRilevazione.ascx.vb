' Checks the form posted to edit an existing hours recording on a production order and returns a
' code: an "at_" code for the first field that fails, an "er_" code when a lookup or parse fails,
' or an empty string when every check passes. It opens one ODBC connection and reloads the stored
' recording, its production phase, the work centre, the pauses and the defect entries. It then
' compares the request values against them in a fixed order and stops at the first failure. The
' quantity it settles on, quantitadefinita, feeds the later versed-quantity, controlled-quantity,
' zero-quantity and defect checks, so those checks must stay after it is set.
Imports System.Data.Odbc
Imports TelnoVan.Extensions
Imports System.Net.Mail

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Variabili"
#End Region

#Region "Controlli"

    ''' <summary>
    ''' Controlla i dati inseriti per la modifica di una rilevazione; ritorna il codice dell'avviso o dell'errore, stringa vuota se i dati sono corretti.
    ''' </summary>
    Private Function ControllaDatiModificaRilevazione() As String
        ' The connection is created outside the Try so that the Finally block can close it on
        ' every exit, including each early Return of an "at_" code from inside the Try.
        Dim cn As New OdbcConnection

        Try
            'Apro la connessione
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()

            ' The recording key is read from the request; a returned Chiave of zero or less counts
            ' as not found and is thrown.
            Dim rilevazione As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre = FunzioniOrdiniProduzione.RecuperaRilevazioneOre(cn, Request.Item("chiaverilevazione"))
            If rilevazione.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRilevazioneOre")
            End If

            ' Start and end each arrive as three fields: a date, an hour and minutes. Start and
            ' end share the same return codes, so the caller cannot tell which end failed.
            If Not Utility.IsDate(Request.Item("datarilevazioneini") & "") Then Return "at_datarilevazione"
            If (Request.Item("orarilevazioneini") & "").Trim = "" Then Return "at_orarilevazione"
            If (Request.Item("minutirilevazioneini") & "").Trim = "" Then Return "at_minutirilevazione"

            If Not Utility.IsDate(Request.Item("datarilevazionefine") & "") Then Return "at_datarilevazione"
            If (Request.Item("orarilevazionefine") & "").Trim = "" Then Return "at_orarilevazione"
            If (Request.Item("minutirilevazionefine") & "").Trim = "" Then Return "at_minutirilevazione"

            Dim numerodipendenti As Decimal = 0
            ' The employee count is parsed here, before the work centre is known, so non-numeric
            ' text fails even when the employee check further down does not apply to the centre.
            If Not Decimal.TryParse((Request.Item("numerodipendenti") & "").Trim, numerodipendenti) Then Return "at_numerodipendenti"

            ' Hour and minutes are left-padded to two digits and appended to the date to match
            ' "yyyyMMdd HH:mm:ss"; for example, hour "7" and minutes "5" become "07:05:00". Text
            ' that passes the blank checks but does not fit the pattern makes ParseExact throw,
            ' which ends in the generic error code.
            Dim dataoraini As Date = Date.ParseExact(Request.Item("datarilevazioneini") & " " & Request.Item("orarilevazioneini").ToString.PadLeft(2, "0"c) & ":" & Request.Item("minutirilevazioneini").ToString.PadLeft(2, "0"c) & ":00", "yyyyMMdd HH:mm:ss", New Globalization.DateTimeFormatInfo())
            Dim dataorafine As Date = Date.ParseExact(Request.Item("datarilevazionefine") & " " & Request.Item("orarilevazionefine").ToString.PadLeft(2, "0"c) & ":" & Request.Item("minutirilevazionefine").ToString.PadLeft(2, "0"c) & ":00", "yyyyMMdd HH:mm:ss", New Globalization.DateTimeFormatInfo())

            ' Equal start and end pass; only a start strictly after the end is rejected.
            If dataoraini > dataorafine Then Return "at_datarilevazione"

            Dim OperazioneDaRilevare As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzione(cn, rilevazione.ChiaveFase)
            If OperazioneDaRilevare.Chiave <= 0 Then Throw New Exception("er_RecuperaFasediProduzione_" & rilevazione.ChiaveFase)

            Dim quantitadefinita As Decimal = 0
            Dim quantitastampantehtp As Boolean = False
            ' Boolean.Parse throws on parameter text that is not True or False, which sends
            ' control to the Catch. The phase master record is loaded only when the phase carries
            ' a code.
            If ListaParametri.ContainsKey("UTILIZZANUMEROSTAMPATEHTP") AndAlso Boolean.Parse(ListaParametri("UTILIZZANUMEROSTAMPATEHTP")) Then
                Dim faseogetto As New PWKernel.FunzioniAnagrafiche.AnagraficaFasediProduzione
                If (OperazioneDaRilevare.CodiceFase & "").Trim <> "" Then
                    faseogetto = FunzioniAnagrafiche.RecuperaAnagraficaFasediProduzione(cn, OperazioneDaRilevare.CodiceFase)
                    If (faseogetto.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaAnagraficaFasediProduzione_" & OperazioneDaRilevare.CodiceFase)
                End If
                Dim combinazione As PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescoleSuOrdine = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescoleSuOrdine_DaChiaveOrdine(cn, rilevazione.ChiaveOrdine)
                ' The quantity is derived from the printed counter only when the order has a
                ' press, mould and compound combination and the phase master is a moulding phase.
                ' Otherwise the typed quantity path below is used.
                If combinazione.Chiave > 0 AndAlso faseogetto.isStampaggio Then
                    quantitastampantehtp = True
                    If (Request.Item("numerostampata") & "").Trim = "" Then Return "at_numerostampata"
                    'Calcolo lo scarto se è già inserito a sistema allora lo uso come metodo di calcolo.
                    If (rilevazione.Nota & "").Trim <> "" AndAlso Integer.Parse(Request.Item("numerostampata") & "") = rilevazione.Nota Then
                        quantitadefinita = rilevazione.Quantita
                    Else
                        ' The mould detail supplies NumeroPosizioni, the multiplier that turns a
                        ' count of prints into pieces.
                        Dim stampo As PWKernel.FunzioniProdotti.DettStampo = FunzioniProdotti.RecuperaDettagliStampo(cn, combinazione.ChiaveDettaglioStampo)
                        If stampo.Chiave <= 0 Then Throw New Exception("er_RecuperaDettagliStampoGALDANEX")
                        Dim ultimanumerostampate As Integer = 0
                        ' Looks for the previous reading among the recordings of the same
                        ' programme, but only when there is more than one. It keeps the one with
                        ' the highest key below the current key that has an end set; Year > 1
                        ' excludes an unset Date. That recording's Nota is the counter at which
                        ' this session started. With no such recording, the start counter stays 0.
                        Dim listadirilevazioni As ArrayList = FunzioniOrdiniProduzione.RecuperaRilevazioniDaChiaveProgramma(cn, rilevazione.ChiaveProgramma)
                        If listadirilevazioni.Count > 1 Then
                            Dim UltimaRilevazione As New PWKernel.FunzioniOrdiniProduzione.RilevazioneOre
                            For Each riga As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre In listadirilevazioni
                                If rilevazione.Chiave > riga.Chiave AndAlso riga.DataOraFine.Year > 1 Then
                                    If riga.Chiave > UltimaRilevazione.Chiave Then UltimaRilevazione = riga
                                End If
                            Next
                            If UltimaRilevazione.Chiave > 0 Then
                                ' An earlier finished recording without a stored counter is
                                ' treated as an error rather than as zero.
                                If (UltimaRilevazione.Nota & "").Trim = "" Then Throw New Exception("er_ListaRilevazioniFase")
                                ultimanumerostampate = Integer.Parse(UltimaRilevazione.Nota)
                            End If
                        End If
                        ' The posted counter must be strictly greater than the previous one. For
                        ' example, a previous counter of 1200, a posted counter of 1250 and a
                        ' mould with 4 positions give (1250 - 1200) * 4 = 200 pieces.
                        If ultimanumerostampate >= Integer.Parse(Request.Item("numerostampata") & "") Then Return "at_numerostampata"

                        Dim scarto As Integer = Integer.Parse(Request.Item("numerostampata") & "") - ultimanumerostampate
                        quantitadefinita = scarto * stampo.NumeroPosizioni
                    End If
                End If
            End If

            Dim quantitaspecifica As Decimal = 0
            ' On the manual path the typed quantity replaces any derived value. Commas become dots
            ' before parsing with FormatoDecimali, so "12,5" and "12.5" both read as the same
            ' number.
            If Not quantitastampantehtp Then
                If (Request.Item("quantita") & "").Trim = "" Then Return "at_quantita"
                quantitadefinita = Decimal.Parse(Request.Item("quantita").Replace(",", "."), FormatoDecimali)

                ' A secondary quantity is required only when both parameters name a specification
                ' and this phase holds a value for both of them.
                If ListaParametri.GetString("SPECIFICAUMRILEVAZIONE", Nothing).IsNotEmpty AndAlso ListaParametri.GetString("SPECIFICACOEFFUMRILEVAZIONE", Nothing).IsNotEmpty Then
                    Dim listaspecificheproduzione As List(Of PWKernel.FunzioniOrdiniProduzione.SpecificaProduzione) = FunzioniOrdiniProduzione.RecuperaSpecificheProduzioneFase(cn, OperazioneDaRilevare.Chiave)
                    If listaspecificheproduzione Is Nothing Then Throw New Exception("er_RecuperaSpecificheProduzione_" & OperazioneDaRilevare.Chiave)
                    Dim specificaDaControllare As PWKernel.FunzioniOrdiniProduzione.SpecificaProduzione = listaspecificheproduzione.FirstOrDefault(Function(x) x.CodiceSpecifica = ListaParametri.GetString("SPECIFICAUMRILEVAZIONE", Nothing))
                    Dim specificaCoeffDaControllare As PWKernel.FunzioniOrdiniProduzione.SpecificaProduzione = listaspecificheproduzione.FirstOrDefault(Function(x) x.CodiceSpecifica = ListaParametri.GetString("SPECIFICACOEFFUMRILEVAZIONE", Nothing))
                    If specificaDaControllare.Valore.IsNotEmpty() AndAlso specificaCoeffDaControllare.Valore.IsNotEmpty() Then
                        If Request.Item("quantitaspecifica").IsEmpty() Then Return "at_quantitaspecifica"
                        quantitaspecifica = Decimal.Parse(Request.Item("quantitaspecifica").Replace(",", "."), FormatoDecimali)
                    End If
                End If
            End If

            ' The quantity may not fall below what has already been versed from this recording.
            If rilevazione.QuantitaVersata > quantitadefinita Then Return "at_quantita"

            ' Three flags on the work centre drive the next checks: Controllo, SpecificaDipendenti
            ' and VersaAZero.
            Dim CentroDiLavoro As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione = FunzioniAnagrafiche.RecuperaImpiantoProduzione(rilevazione.CentroDiLavoro)
            If (CentroDiLavoro.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCentroDiLavoro")

            'Solo se il controllo è attivo per il centro di lavoro eseguo il controllo
            If CentroDiLavoro.Controllo Then
                ' The controlled quantity is required and capped only for centres that have
                ' Controllo set.
                If (Request.Item("quantitacontrollata") & "").Trim = "" Then Return "at_quantitacontrollata"
                ' The controlled quantity may not exceed the session quantity determined above.
                If Decimal.Parse(Request.Item("quantitacontrollata").Replace(",", "."), FormatoDecimali) > quantitadefinita Then Return "at_quantitacontrollata"
            End If

            'controllo se è presente il check sulla tabella ImpiantoProduzione
            If CentroDiLavoro.SpecificaDipendenti Then
                ' The centre code is found in the parameter text with IndexOf, so any occurrence
                ' of the code inside that text enables the check. The posted employees are a
                ' comma-separated list whose length must equal the count rounded up; for example,
                ' 2.5 requires 3 entries.
                If ListaParametri.ContainsKey("CONTROLLANUMERODIPENDENTI") AndAlso (ListaParametri("CONTROLLANUMERODIPENDENTI") & "").Trim.IndexOf(CentroDiLavoro.Codice) <> -1 Then
                    If (Request.Item("dipendenti") & "").Trim = "" Then Return "at_dipendenti"
                    If Math.Ceiling(numerodipendenti) <> (Request.Item("dipendenti") & "").Split(","c).Count Then Return "at_dipendenti"
                End If
            End If

            ' A zero quantity is allowed only on centres that have VersaAZero set.
            If Not CentroDiLavoro.VersaAZero AndAlso quantitadefinita = 0 Then Return "at_versamento_0_non_consentito"

            'controllo sulle pause
            Dim pauserilevazioni As ArrayList = FunzioniOrdiniProduzione.RecuperaPauseRilevazioniDaChiaveRilevazione(cn, rilevazione.Chiave)
            ' Each stored pause is read from fields suffixed with its key. Both of its ends must
            ' lie inside the recording's interval, boundaries included, and it needs a reason.
            For Each pausa As PWKernel.FunzioniOrdiniProduzione.PausaRilevazioneOre In pauserilevazioni
                If Not Utility.IsDate(Request.Item("datapausaini" & pausa.Chiave) & "") Then Return "at_datapausa"
                If (Request.Item("orapausaini" & pausa.Chiave) & "").Trim = "" Then Return "at_orapausa"
                If (Request.Item("minutipausaini" & pausa.Chiave) & "").Trim = "" Then Return "at_minutipausa"

                If Not Utility.IsDate(Request.Item("datapausafine" & pausa.Chiave) & "") Then Return "at_datapausa"
                If (Request.Item("orapausafine" & pausa.Chiave) & "").Trim = "" Then Return "at_orapausa"
                If (Request.Item("minutipausafine" & pausa.Chiave) & "").Trim = "" Then Return "at_minutipausa"

                If (Request.Item("motivazpausa" & pausa.Chiave) & "").Trim = "" Then Return "at_motivazpausa"

                Dim pausadatainioraini As Date = Date.ParseExact(Request.Item("datapausaini" & pausa.Chiave) & " " & Request.Item("orapausaini" & pausa.Chiave).ToString.PadLeft(2, "0"c) & ":" & Request.Item("minutipausaini" & pausa.Chiave).ToString.PadLeft(2, "0"c) & ":00", "yyyyMMdd HH:mm:ss", New Globalization.DateTimeFormatInfo())
                Dim pausadataoraifine As Date = Date.ParseExact(Request.Item("datapausafine" & pausa.Chiave) & " " & Request.Item("orapausafine" & pausa.Chiave).ToString.PadLeft(2, "0"c) & ":" & Request.Item("minutipausafine" & pausa.Chiave).ToString.PadLeft(2, "0"c) & ":00", "yyyyMMdd HH:mm:ss", New Globalization.DateTimeFormatInfo())

                If pausadatainioraini > pausadataoraifine Then Return "at_datapausa"

                If pausadatainioraini < dataoraini OrElse pausadatainioraini > dataorafine Then Return "at_datapausa"
                If pausadataoraifine > dataorafine OrElse pausadataoraifine < dataoraini Then Return "at_datapausa"
            Next

            '--------------------------------------------------------------------------------------------------------------------

            Dim nuovepause As Integer = 0
            ' The number of new pause rows is the posted count, raised by one when confermato is
            ' aggiungipausa and lowered by one when it is eliminapausanuo. With zero or fewer
            ' rows, the loop does not run. Rows are numbered from 1.
            If (Request.Item("numeronuovepause") & "").Trim <> "" Then nuovepause = Integer.Parse(Request.Item("numeronuovepause") & "")
            If (Request.Item("confermato") & "").Trim = "aggiungipausa" Then
                nuovepause += 1
            ElseIf (Request.Item("confermato") & "").Trim = "eliminapausanuo" Then
                nuovepause -= 1
            End If

            'controllo i dati delle nuove pause
            For i = 1 To nuovepause
                ' New pauses are only checked for non-empty fields; they are not parsed or
                ' compared with the recording's interval.
                If Not Utility.IsDate(Request.Item("datapausaininuo" & i) & "") Then Return "at_datanuovapausa"
                If (Request.Item("orapausaininuo" & i) & "").Trim = "" Then Return "at_oranuovapausa"
                If (Request.Item("minutipausaininuo" & i) & "").Trim = "" Then Return "at_minutinuovapausa"

                If Not Utility.IsDate(Request.Item("datapausafinenuo" & i) & "") Then Return "at_datanuovapausa"
                If (Request.Item("orapausafinenuo" & i) & "").Trim = "" Then Return "at_oranuovapausa"
                If (Request.Item("minutipausafinenuo" & i) & "").Trim = "" Then Return "at_minutinuovapausa"

                If (Request.Item("motivazpausanuo" & i) & "").Trim = "" Then Return "at_motivaznuovapausa"
            Next
            '--------------------------------------------------------------------------------------------------------------------

            Dim totaleNonRecuperateNuoveAggiunte As Decimal = 0

            'controllo sulle difettosità
            Dim difettosita As ArrayList = FunzioniOrdiniProduzione.RecuperaDifettositaRilevazione(cn, rilevazione.Chiave)
            ' Each stored defect's new amount must be at least its recovered plus unrecovered
            ' quantity. All amounts, stored and new, are added to totaleNonRecuperateNuoveAggiunte
            ' for the aggregate checks.
            For Each difetto As PWKernel.FunzioniOrdiniProduzione.Difettosita In difettosita

                Dim QuantitaDifettositaSelezionata As Decimal = 0
                If (Request.Item("numdif" & difetto.Chiave) & "").Trim = "" Then Return "at_numdif"

                QuantitaDifettositaSelezionata = Decimal.Parse(Request.Item("numdif" & difetto.Chiave).Replace(",", "."), FormatoDecimali)
                'La quantità difettosa indicata non può essere inferiore a quella già recuperata e non recuperata
                If difetto.NumeroNonRecuperate + difetto.QtaRecuperata > QuantitaDifettositaSelezionata Then Return "at_quantitascartivers"

                totaleNonRecuperateNuoveAggiunte += QuantitaDifettositaSelezionata
            Next

            Dim numerodifettiinserite As Integer = 0
            ' The new defect rows use the same count adjustment as new pauses, driven by
            ' aggiungidifettosita and eliminadifettositanuo.
            If (Request.Item("numeronuovedif") & "").Trim <> "" Then numerodifettiinserite = Integer.Parse(Request.Item("numeronuovedif") & "")
            If (Request.Item("confermato") & "").Trim = "aggiungidifettosita" Then
                numerodifettiinserite += 1
            ElseIf (Request.Item("confermato") & "").Trim = "eliminadifettositanuo" Then
                numerodifettiinserite -= 1
            End If

            'controllo sulle nuove difettosità
            For i = 1 To numerodifettiinserite
                If (Request.Item("difettositanuo" & i) & "").Trim = "" Then Return "at_nuovadifettosita"
                If (Request.Item("numdifnuo" & i) & "").Trim = "" Then Return "at_nuovanumdif"

                ' For example, with QuantitaVersata 100, QtaRecuperata 5, TotaleNonRecuperati 10
                ' and a new quantity of 120, the two checks that follow accept a defect total from
                ' 15 up to 15 + (120 - 100) = 35.
                totaleNonRecuperateNuoveAggiunte += Decimal.Parse(Request.Item("numdifnuo" & i).Replace(",", "."), FormatoDecimali)
            Next

            'Il totale delle difettosità non può essere inferiore alle quantità già recuperate e non recuperate
            If rilevazione.QtaRecuperata + rilevazione.TotaleNonRecuperati > totaleNonRecuperateNuoveAggiunte Then Return "at_quantitascartivers"

            'Controllo che le nuove difettosita siano nei limiti della nuova quantita inserita
            '(nuovaQuantitaInserita - quantitaGiaInserita) >= (nuovoTotDifettositaInserite - quantitaDifettositeGiaInserite)
            If (quantitadefinita - rilevazione.QuantitaVersata) < (totaleNonRecuperateNuoveAggiunte - (rilevazione.QtaRecuperata + rilevazione.TotaleNonRecuperati)) Then Return "at_quantitascartivers"

            ' The connection is closed here on success; the Finally block closes it on every other
            ' exit.
            cn.Close()
            Return ""

        Catch ex As Exception
            ' Every exception, including those thrown above with specific "er_" messages, is
            ' logged with the current user and reduced to this one code, so the specific message
            ' reaches only the log.
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiModificaRilevazione"
        Finally
            ' The state test avoids closing the connection a second time after the success path
            ' has already closed it.
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try
    End Function

#End Region
End Class
