' Handles actions on a production order sheet: saving an edited time recording with its pauses and
' defects, realigning order descriptions, deleting a pause or defect, creating a recording and
' opening its edit window, removing a recording, and building the phase window. Methods that write
' open an ODBC connection on Login.DBAziendaString, begin a transaction and call
' FunzioniOrdiniProduzione with that connection and transaction. Each call's result is checked,
' and a failure throws an exception whose message is an "er_" or "at_" code. The Catch blocks log
' the exception, roll back where a transaction exists and, in most methods, send an error code to
' VaiSchedaOrdine. Form values come from Request, with field names suffixed by a record key or by
' a 1-based row index.
Imports PWKernel
Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' ModificaRilevazione looks up the phase registry through this field and the mould details
    ''' through the next one.
    ''' </summary>
    Dim FunzioniAnagrafiche As FunzioniAnagrafiche
    Dim FunzioniProdotti As FunzioniProdotti

#Region "Rilevazioni"

    ''' <summary>
    ''' Saves the whole edit of one recording in a single transaction on CnAzi, in this order:
    ''' existing pauses, new pauses, existing defects, new defects, the produced quantity, and last
    ''' the recording row. Any failing step throws, which rolls back all earlier writes. CnX1 is a
    ''' second connection with no transaction, passed next to CnAzi to some calls.
    ''' </summary>
    Private Sub ModificaRilevazione()
        Dim CnAzi As New Odbc.OdbcConnection
        Dim CnTrans As Odbc.OdbcTransaction = Nothing
        Dim CnX1 As New Odbc.OdbcConnection



        Try

            CnAzi.ConnectionString = Login.DBAziendaString
            CnAzi.Open()

            CnTrans = CnAzi.BeginTransaction

            CnX1.ConnectionString = Login.DBAziendaString
            CnX1.Open()

            Dim rilevazione As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre = FunzioniOrdiniProduzione.RecuperaRilevazioneOre(CnAzi, CnTrans, CInt(Request("chiaverilevazione")))

            ' A non-positive key means the recording was not found, so the method stops before
            ' writing anything.
            If rilevazione.Chiave <= 0 Then Throw New Exception("er_RecuperaRilevazioneOre")

            Dim ListaPause As ArrayList = FunzioniOrdiniProduzione.RecuperaPauseRilevazioniDaChiaveRilevazione(CnAzi, CnTrans, CInt(Request("chiaverilevazione")))

            For Each pausa As FunzioniOrdiniProduzione.PausaRilevazioneOre In ListaPause
                ' The date field is yyyyMMdd, and hour and minute are padded to two digits. For
                ' example, hour "7" and minute "5" become "07:05:00". A missing or malformed field
                ' throws, and the whole edit is rolled back.
                Dim datainipausa As DateTime = DateTime.ParseExact(Request("datapausaini" & pausa.Chiave) & " " & Request("orapausaini" & pausa.Chiave).ToString.PadLeft(2, "0"c) & ":" & Request("minutipausaini" & pausa.Chiave).ToString.PadLeft(2, "0"c) & ":00", "yyyyMMdd HH:mm:ss", New System.Globalization.DateTimeFormatInfo)
                Dim datafinepausa As DateTime = DateTime.ParseExact(Request("datapausafine" & pausa.Chiave) & " " & Request("orapausafine" & pausa.Chiave).ToString.PadLeft(2, "0"c) & ":" & Request("minutipausafine" & pausa.Chiave).ToString.PadLeft(2, "0"c) & ":00", "yyyyMMdd HH:mm:ss", New System.Globalization.DateTimeFormatInfo)

                ' Each stored pause is rewritten from the fields suffixed by its own key, so the
                ' posted form must carry those fields for every pause still stored.
                If Not FunzioniOrdiniProduzione.ModificaPausaRilevazioneOre(CnX1, CnAzi, CnTrans, pausa.Chiave, datainipausa, datafinepausa, Request("motivazpausa" & pausa.Chiave), False, False, False, False) Then Throw New Exception("er_ModificaPausaRilevazioneOre")
            Next

            ' The form posts how many new pause rows it shows. A blank value counts as 0.
            Dim numeropause As Integer = 0
            If (Request("numeronuovepause") & "").Trim <> "" Then
                numeropause = Integer.Parse(Request("numeronuovepause") & "")
            End If
            ' When the submit came from the add or remove button, the count moves by one so the
            ' loop covers the row just added or drops the last one. For example, "2" with
            ' aggiungipausa gives 3, and rows 1 to 3 are read. A blank count with eliminapausanuo
            ' gives -1, and the loop runs zero times.
            If (Request("confermato") & "").Trim = "aggiungipausa" Then
                numeropause += 1
            ElseIf (Request("confermato") & "").Trim = "eliminapausanuo" Then
                numeropause -= 1
            End If

            'nuove
            For i As Integer = 1 To numeropause

                ' New rows use the "nuo" field names with suffixes 1 to numeropause. They are
                ' linked to the order, phase and key of the recording, and an insert that returns
                ' a non-positive key aborts the edit.
                Dim datainipausainnuo As DateTime = DateTime.ParseExact(Request("datapausaininuo" & i) & " " & Request("orapausaininuo" & i).ToString.PadLeft(2, "0"c) & ":" & Request("minutipausaininuo" & i).ToString.PadLeft(2, "0"c) & ":00", "yyyyMMdd HH:mm:ss", New System.Globalization.DateTimeFormatInfo)
                Dim datafinepausa As DateTime = DateTime.ParseExact(Request("datapausafinenuo" & i) & " " & Request("orapausafinenuo" & i).ToString.PadLeft(2, "0"c) & ":" & Request("minutipausafinenuo" & i).ToString.PadLeft(2, "0"c) & ":00", "yyyyMMdd HH:mm:ss", New System.Globalization.DateTimeFormatInfo)

                If FunzioniOrdiniProduzione.InserisciPausaRilevazioneOre(CnX1, CnAzi, CnTrans, rilevazione.ChiaveOrdine, rilevazione.ChiaveFase, rilevazione.Chiave, datainipausainnuo, datafinepausa, (Request("motivazpausanuo" & i) & ""), False, False, False, False) <= 0 Then Throw New Exception("er_InserisciPausaRilevazioneOre")
            Next

            Dim ListaDifettosita As ArrayList = FunzioniOrdiniProduzione.RecuperaDifettositaRilevazione(CnAzi, CnTrans, rilevazione.Chiave)


            For Each difettosita As FunzioniOrdiniProduzione.Difettosita In ListaDifettosita
                ' A blank count field stores 0 for that defect instead of skipping it. The
                ' non-recovered number and the recovered quantity are passed back unchanged from
                ' the stored record.
                Dim numeroDifEsistente As Integer = 0
                If (Request("numdif" & difettosita.Chiave) & "").Trim <> "" Then
                    numeroDifEsistente = Integer.Parse(Request("numdif" & difettosita.Chiave) & "")
                End If
                If Not FunzioniOrdiniProduzione.ModificaDifettosita(CnAzi, CnTrans, difettosita.Chiave, numeroDifEsistente, difettosita.NumeroNonRecuperate, difettosita.QtaRecuperata, False) Then Throw New Exception("er_ " & "ModificaDifettosita_" & difettosita.Chiave)
            Next

            ' New defect rows use the same blank-as-zero count and the same one-step change for
            ' the add and remove buttons as new pauses.
            Dim numerodif As Integer = 0
            If (Request("numeronuovedif") & "").Trim <> "" Then
                numerodif = Integer.Parse(Request("numeronuovedif") & "")
            End If
            ' Adding a defect row raises the count of new defect rows.
            If (Request("confermato") & "").Trim = "aggiungidifettosita" Then
                numerodif += 1
            ElseIf (Request("confermato") & "").Trim = "eliminadifettositanuo" Then
                numerodif -= 1
            End If

            'nuove
            For i As Integer = 1 To numerodif

                ' The count goes through CInt, so a blank or non-numeric numdifnuo field throws
                ' and rolls back the edit.
                If FunzioniOrdiniProduzione.InserisciDifettosita(CnAzi, CnTrans, rilevazione.ChiaveOrdine, rilevazione.ChiaveFase, rilevazione.ChiaveProgramma, rilevazione.Chiave, (Request("difettositanuo" & i) & ""), CInt(Request("numdifnuo" & i) & ""), False) <= 0 Then Throw New Exception("er_InserisciDifettosita")
            Next
            ' Both the order row and the phase must exist. The phase's CodiceFase is needed for
            ' the press-counter check below.
            Dim rigaordine As FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(CnAzi, CnTrans, rilevazione.ChiaveOrdine, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
            If rigaordine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")

            Dim faseProd As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzione(CnAzi, CnTrans, rilevazione.ChiaveFase)
            If faseProd.Chiave <= 0 Then Throw New Exception("er_RecuperaFasediProduzione_" & rilevazione.ChiaveFase)

            Dim qtaprod As Decimal = 0
            Dim qtaprodifstampato As Boolean = False
            ' Only when the UTILIZZANUMEROSTAMPATEHTP parameter is set can the quantity come from
            ' the press counter instead of the typed quantity.
            If TelnoVan.Extensions.DictionaryExtensions.GetFlag(ListaParametri, "UTILIZZANUMEROSTAMPATEHTP", False) = True Then
                Dim anagrafe As FunzioniAnagrafiche.AnagraficaFasediProduzione = New FunzioniAnagrafiche.AnagraficaFasediProduzione
                ' With a blank phase code, anagrafe stays the newly built instance. With a
                ' non-blank code that is missing from the registry, the method throws.
                If (faseProd.CodiceFase & "").Trim() <> "" Then
                    anagrafe = FunzioniAnagrafiche.RecuperaAnagraficaFasediProduzione(CnX1, faseProd.CodiceFase)
                    If (anagrafe.Codice & "").Trim <> "" Then
                    Else
                        Throw New Exception("er_RecuperaAnagraficaFasediProduzione_" & faseProd.CodiceFase)
                    End If
                End If

                Dim presso As FunzioniOrdiniProduzione.CombinazionePresseStampiMescoleSuOrdine =
                FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescoleSuOrdine_DaChiaveOrdine(CnAzi, CnTrans, rilevazione.ChiaveOrdine)

                ' The counter path needs both a press/mould combination on the order and a
                ' registry entry marked as moulding. numerostampata is then required, and a blank
                ' value raises the "at_" code.
                If presso.Chiave > 0 AndAlso anagrafe.isStampaggio Then
                    qtaprodifstampato = True
                    If (Request("numerostampata") & "").Trim = "" Then
                        Throw New Exception("at_numerostampata")
                    Else
                        Dim DettaglioST As PWKernel.FunzioniProdotti.DettStampo = FunzioniProdotti.RecuperaDettagliStampo(CnAzi, CnTrans, CInt(presso.ChiaveDettaglioStampo))
                        If DettaglioST.Chiave <= 0 Then Throw New Exception("er_RecuperaDettagliStampoGALDANEX")

                        Dim numeroprec As Integer = 0
                        ' The previous reading is looked for only when the programme has more than
                        ' one recording. Candidates have a lower key than this recording, the same
                        ' work centre and an end time set (Year > 1 rules out the default
                        ' DateTime). Among those, the one with a non-blank Nota whose key passes
                        ' the rilevprec comparison supplies the previous reading, parsed from its
                        ' Nota.
                        Dim rilevazioni As ArrayList = FunzioniOrdiniProduzione.RecuperaRilevazioniDaChiaveProgramma(CnAzi, CnTrans, rilevazione.ChiaveProgramma)

                        If rilevazioni.Count > 1 Then

                            Dim rilevprec As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre = Nothing
                            For Each ril As FunzioniOrdiniProduzione.RilevazioneOre In rilevazioni
                                If rilevazione.Chiave > ril.Chiave AndAlso ril.CentroDiLavoro = rilevazione.CentroDiLavoro AndAlso ril.DataOraFine.Year > 1 Then

                                    If ril.Chiave > rilevprec.Chiave AndAlso (ril.Nota & "").Trim <> "" Then
                                        rilevprec = ril

                                        numeroprec = Integer.Parse(rilevprec.Nota)
                                    End If
                                End If
                            Next
                        End If

                        ' The new counter must be greater than the previous reading. An equal or
                        ' lower value throws the same "at_numerostampata" code as a blank one.
                        If numeroprec >= Integer.Parse(Request("numerostampata") & "") Then

                            Throw New Exception("at_numerostampata")
                        End If

                        Dim numeroststampato As Integer = (Integer.Parse(Request("numerostampata") & "") - numeroprec)


                        ' The quantity is the cycles since the previous reading times the mould's
                        ' NumeroPosizioni. For example, counter 1500 minus previous 1200 gives
                        ' 300, and 300 × 4 positions gives 1200.
                        qtaprod = numeroststampato * DettaglioST.NumeroPosizioni

                    End If

                End If

            End If

            Dim coefficienteprodotto As Decimal = 0
            ' The typed quantity is used only when the counter did not set it. Commas become dots
            ' before parsing with FormatoDecimali, so "12,5" is parsed as "12.5".
            If qtaprodifstampato = False Then
                If (Request("quantita") & "").Trim <> "" Then
                    qtaprod = Decimal.Parse(Request("quantita").Replace(",", "."), FormatoDecimali)

                End If

                ' The coefficient is read only when both SPECIFICAUMRILEVAZIONE and
                ' SPECIFICACOEFFUMRILEVAZIONE are configured and the phase has values for both
                ' specification codes. In every other case it is passed as 0.
                If TelnoVan.Extensions.StringExtensions.IsNotEmpty(TelnoVan.Extensions.DictionaryExtensions.GetString(ListaParametri, "SPECIFICAUMRILEVAZIONE", Nothing)) AndAlso TelnoVan.Extensions.StringExtensions.IsNotEmpty(TelnoVan.Extensions.DictionaryExtensions.GetString(ListaParametri, "SPECIFICACOEFFUMRILEVAZIONE", Nothing)) Then

                    Dim specifiche As List(Of PWKernel.FunzioniOrdiniProduzione.SpecificaProduzione) = FunzioniOrdiniProduzione.RecuperaSpecificheProduzioneFase(CnAzi, CnTrans, faseProd.Chiave)

                    If specifiche Is Nothing Then Throw New Exception("er_RecuperaSpecificheProduzione_" & faseProd.Chiave)

                    Dim specificaumPrimoprodotto As PWKernel.FunzioniOrdiniProduzione.SpecificaProduzione = specifiche.FirstOrDefault(Function(x) x.CodiceSpecifica = TelnoVan.Extensions.DictionaryExtensions.GetString(ListaParametri, "SPECIFICAUMRILEVAZIONE", Nothing))
                    Dim specificacoeffumprimoprodotto As PWKernel.FunzioniOrdiniProduzione.SpecificaProduzione = specifiche.FirstOrDefault(Function(x) x.CodiceSpecifica = TelnoVan.Extensions.DictionaryExtensions.GetString(ListaParametri, "SPECIFICACOEFFUMRILEVAZIONE", Nothing))

                    If TelnoVan.Extensions.StringExtensions.IsNotEmpty(specificaumPrimoprodotto.Valore) AndAlso TelnoVan.Extensions.StringExtensions.IsNotEmpty(specificacoeffumprimoprodotto.Valore) Then
                        If TelnoVan.Extensions.StringExtensions.IsNotEmpty(Request("quantitaspecifica")) Then
                            coefficienteprodotto = Decimal.Parse(Request("quantitaspecifica").Replace(",", "."), FormatoDecimali)
                        End If
                    End If
                End If
            End If


            ' Weight, workers, machines and checked quantity are optional. A blank field leaves 0.
            Dim pesoprod As Decimal = 0
            If (Request("peso") & "").Trim <> "" Then
                pesoprod = Decimal.Parse(Request("peso").Replace(",", "."), FormatoDecimali)
            End If

            Dim operaioprod As Decimal = 0
            If (Request("numerodipendenti") & "").Trim <> "" Then
                operaioprod = Decimal.Parse(Request("numerodipendenti").Replace(",", "."), FormatoDecimali)

            End If
            Dim macchineprod As Integer = 0
            If (Request("numeromacchine") & "").Trim <> "" Then
                macchineprod = Integer.Parse(Request("numeromacchine") & "")

            End If


            Dim quantitaConTEST As Decimal = 0
            If (Request("quantitacontrollata") & "").Trim <> "" Then
                quantitaConTEST = Decimal.Parse(Request("quantitacontrollata").Replace(",", "."), FormatoDecimali)
            End If

            ' The recording row is updated last, after its pauses and defects. Start and end go in
            ' as integer date, hour and minute parts through CInt, so a blank or non-numeric field
            ' throws. numerostampata is passed as raw text, even when the typed quantity was used.
            If Not FunzioniOrdiniProduzione.ModificaRilevazioneOreConDifettositaEPause(CnX1, CnAzi, CnTrans, CInt(Request("chiaverilevazione")), CInt(Request("datarilevazioneini")), CInt(Request("orarilevazioneini")), CInt(Request("minutirilevazioneini")), CInt(Request("datarilevazionefine")), CInt(Request("orarilevazionefine")), CInt(Request("minutirilevazionefine")), operaioprod, (Request("dipendenti") & ""), qtaprod, coefficienteprodotto, quantitaConTEST, (Request("numerostampata") & ""), macchineprod, True, True, True, pesoprod) Then Throw New Exception("er_ModificaRilevazioneOreConDifettositaEPause")

            ' The success code is sent to the order sheet before the commit on the next line. A
            ' throw from the commit still reaches the Catch, which sends the error code.
            VaiSchedaOrdine("ok_modificarilevazione")

            CnTrans.Commit()
            CnAzi.Close()
            CnX1.Close()


        Catch ex As Exception
            ' CnTrans is still Nothing if opening the connection failed, so rollback happens only
            ' once a transaction exists.
            If CnTrans IsNot Nothing Then CnTrans.Rollback()
            Utility.LogRecord(ex, Login.Utente)

            VaiSchedaOrdine("er_modificarilevazione")
        Finally
            ' State 0 is ConnectionState.Closed. Both connections are closed on every path,
            ' including after an early throw.
            If Not CnAzi.State = 0 Then CnAzi.Close()
            If Not CnX1.State = 0 Then CnX1.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Runs the description realignment for the chiaveordine order in one transaction. Success or
    ''' failure is reported to VaiSchedaOrdine with its own codes.
    ''' </summary>
    Private Sub RiallineaDescrizioni()
        Dim CnAzi As New Odbc.OdbcConnection
        Dim CnTrans As Odbc.OdbcTransaction = Nothing

        Try

            CnAzi.ConnectionString = Login.DBAziendaString
            CnAzi.Open()

            CnTrans = CnAzi.BeginTransaction

            If Not FunzioniOrdiniProduzione.RiallineaDescrizioniOrdineProduzione(CnAzi, CnTrans, CInt(Request("chiaveordine"))) Then Throw New Exception("er_RiallineaDescrizioniOrdineProduzione_" & Request("chiaveordine"))

            VaiSchedaOrdine("ok_riallineadescrizioni")

            CnTrans.Commit()
            CnAzi.Close()


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If CnTrans IsNot Nothing Then CnTrans.Rollback()

            VaiSchedaOrdine("er_riallineadescrizioni")
        Finally
            If Not CnAzi.State = 0 Then CnAzi.Close()
        End Try
    End Sub


#End Region
    ''' <summary>
    ''' The delete runs without a connection from this control. On success the edit window is
    ''' rebuilt, so the user stays in the recording edit. On failure the order sheet is shown with
    ''' the edit error code.
    ''' </summary>
    Private Sub EliminaPausaRilevazione()
        Try

            If Not FunzioniOrdiniProduzione.EliminaPausaRilevazioneOre(CInt(Request("chiavepausa"))) Then Throw New Exception("er_EliminaPausaRilevazioneOre")


            GeneraWindowModificaRilevazione()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            VaiSchedaOrdine("er_modificarilevazione")
        End Try

    End Sub

    ''' <summary>
    ''' Same pattern as the pause deletion: the defect is removed by chiavedifettosita, and the edit
    ''' window is redrawn on success.
    ''' </summary>
    Private Sub EliminaDifettositaRilevazione()
        Try

            If Not FunzioniOrdiniProduzione.EliminaDifettosita(CInt(Request("chiavedifettosita")), True) Then Throw New Exception("er_EliminaDifettosita")

            GeneraWindowModificaRilevazione()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            VaiSchedaOrdine("er_modificarilevazione")
        End Try

    End Sub
    ''' <summary>
    ''' Creates a recording for the chiaveprogramma programme, then writes a script that loads its
    ''' edit window by AJAX. On failure it rolls back and logs, but it does not navigate or write
    ''' the script.
    ''' </summary>
    Private Sub InserisciRilevazione()
        Dim CnAzi As New Odbc.OdbcConnection
        Dim CnTrans As Odbc.OdbcTransaction = Nothing


        Try

            CnAzi.ConnectionString = Login.DBAziendaString
            CnAzi.Open()

            CnTrans = CnAzi.BeginTransaction

            Dim programma As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione = FunzioniOrdiniProduzione.RecuperaProgrammaProduzione(CnAzi, CnTrans, CInt(Request("chiaveprogramma")))
            If programma.Chiave <= 0 Then Throw New Exception("er_RecuperaProgrammaProduzione_" & Request("chiaveprogramma"))

            Dim faseProd As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzione(CnAzi, CnTrans, programma.ChiaveFase)
            If faseProd.Chiave <= 0 Then Throw New Exception("er_RecuperaFasediProduzione_" & CInt(programma.ChiaveFase))

            ' The start is the current time and no end is given. Plant, workers, line, department
            ' and machines are copied from the programme, the commessa comes from the phase, and
            ' the three quantities start at 0.
            Dim chiaveril As Integer = FunzioniOrdiniProduzione.InserisciRilevazioneOre(CnAzi, CnTrans, programma.ChiaveOrdine, programma.ChiaveFase, programma.Chiave, programma.CodiceProdotto, DateTime.Now, Nothing, "", (programma.Impianto), (Request("numerostampata") & ""), (programma.NumeroOperai), 0, 0, 0, (programma.LineaProduzione), (programma.Reparto), (programma.NumeroMacchine), (faseProd.CodiceCommessa), False, False, False)
            If chiaveril <= 0 Then Throw New Exception("er_InserisciRilevazioneOre")


            ' The commit comes before the script is built, so the AJAX request that follows finds
            ' the new recording.
            CnTrans.Commit()
            CnAzi.Close()


            Dim ScriptGenerate As System.Web.UI.HtmlControls.HtmlGenericControl = New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")

            ' The edit request carries the new recording key, the order key and
            ' azioneorigine=inseriscirilevazione. Together these open the edit window on the
            ' record just created.
            Dim Parametri As String = "app=" & Request("app")
            Parametri &= "&page=" & Request("page")
            Parametri &= "&azione=modificarilevazione"
            Parametri &= "&azioneorigine=inseriscirilevazione"
            Parametri &= "&chiaverilevazione=" & chiaveril
            Parametri &= "&chiaveordine=" & programma.ChiaveOrdine
            Me.GeneraUrl(Parametri, True, True, False)
            ' The query goes as it is into the quoted literal, where its GeneraUrl fragments run;
            ' the container is encoded.
            ScriptGenerate.InnerHtml = "AjaxExecute('" & Parametri & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');"
            Me.Controls.Add(ScriptGenerate)


        Catch ex As Exception
            If CnTrans IsNot Nothing Then CnTrans.Rollback()
            Utility.LogRecord(ex, Login.Utente)

        Finally
            If Not CnAzi.State = 0 Then CnAzi.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the recording given by chiaverilevazione and returns to the order sheet with an
    ''' empty message code. A failure is only logged.
    ''' </summary>
    Private Sub ChiusuraInserisciRilevazione()
        Try

            If Not FunzioniOrdiniProduzione.EliminaRilevazioneOre(CInt(Request("chiaverilevazione")), False, False, False) Then Throw New Exception("er_EliminaRilevazioneOre")

            VaiSchedaOrdine("")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

        End Try
    End Sub

#Region "FaseProduzione"
    ''' <summary>
    ''' Builds the phase window in the container2 element. The title comes from Language, with the
    ''' key itself as fallback, and is set only for the modify and add actions.
    ''' GeneraWindowFaseProduzione_Tabella fills the window's content.
    ''' </summary>
    Private Sub GeneraWindowFaseProduzione()
        Try
            Dim Keyboard As ControlliGrafici.KeyboardManager
            Dim Finestra As New WebWindow.WebWindow(Login, "windowfaseproduzione", True, Request("container2"))

            If (Request("azione") & "").Trim = "modificafaseproduzione" Then
                If Language.ContainsKey("modificafase") Then
                    Finestra.Title = Language.Item("modificafase")
                Else
                    Finestra.Title = "modificafase"
                End If

            ElseIf (Request("azione") & "").Trim = "aggiungifaseproduzione" Then
                If Language.ContainsKey("aggiungifase") Then
                    Finestra.Title = Language.Item("aggiungifase")
                Else
                    Finestra.Title = "aggiungifase"
                End If
            End If

            Finestra.Width = 800
            Finestra.Height = 260

            GeneraWindowFaseProduzione_Tabella(Finestra)

            ' Closing the window turns off its action and function key lists, which are registered
            ' under the same window name below.
            Finestra.OnCloseWindow &= "DeActivateActionKeyList('windowfaseproduzione');DeActivateFunctionKeyList('windowfaseproduzione');"


            Me.Controls.Add(Finestra)

            Dim KeyAction As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter inside the window triggers this control's confirm button, found by its client
            ' ID.
            KeyAction.EnterKey = Me.ClientID & "_ButtonConferma"
            Keyboard = New ControlliGrafici.KeyboardManager(Login, KeyAction, "windowfaseproduzione")
            Me.Controls.Add(Keyboard)

            ' The tool area gets a keyboard manager with no function keys.
            Keyboard = New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction), "toolwindowfaseproduzione")
            Me.Controls.Add(Keyboard)

            ' Two empty DIVs, Container4 and Container5, are added after the window and its
            ' keyboard managers.
            Dim Dv As System.Web.UI.HtmlControls.HtmlGenericControl = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Dv.ID = "Container4"
            Me.Controls.Add(Dv)

            Dv = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Dv.ID = "Container5"
            Me.Controls.Add(Dv)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region
End Class
