' Validates and saves a week of worked hours entered in a grid, and builds the popup window used
' for entering a block of work. ControllaDatiLavorazioneSettimana checks the posted form and
' returns an error code, or an empty string when the data is valid. InserisciLavorazioniSettimana
' then reads the same fields. For each row it deletes the stored records for that week and
' reinserts one record per day with hours, all inside transactions that are committed together or
' rolled back. Everything is read from Request, and the "modalita" field decides which fields are
' set once in the header and which are set on each row.
Imports System.Data.Odbc
Imports TelnoVan.Extensions

Partial Public Class OperazioniOreCommessa
    Inherits System.Web.UI.UserControl

#Region "Control"

#Region "Lavorazioni settimana"

    ''' <summary>
    ''' Returns "" when the posted week is valid, an "at_" code naming the first missing or
    ''' out-of-range field, or "er_ControllaDatiModificaTestata" when any exception occurs.
    ''' Exceptions include a missing row count and hours that cannot be parsed. The checks stop at
    ''' the first failure, so the order of the checks decides which message the user sees.
    ''' </summary>
    Private Function ControllaDatiLavorazioneSettimana() As String

        ' The connection is needed only to look up each row's work centre; it is closed in Finally
        ' on every return path.
        Dim ConfigAzienda As New OdbcConnection(Login.DBAziendaString)

        Try
            ConfigAzienda.Open()

            'controllo i campi annosettimana, modalità e commessa
            If Not Utility.IsYear(If(Request("anno"), "")) Then
                ' Year and week are checked in every mode, because InserisciLavorazioniSettimana
                ' computes the week start from both.
                Return "at_vuotoanno"
            End If
            If Not If(Request("settimana"), "").Trim = "" Then
            Else
                Return "at_vuotosettimana"
            End If
            ' With "xcommessa" the order is fixed in the header and each row carries its own work
            ' centre and employee. With "xdipendente" the employee and work centre are fixed in
            ' the header and each row carries its own order. Any other value skips the header
            ' checks.
            If If(Request("modalita"), "") = "xcommessa" Then
                If Not If(Request("commessa"), "").Trim = "" Then
                Else
                    Return "at_vuotocommessa"
                End If
            ElseIf If(Request("modalita"), "") = "xdipendente" Then
                If Not If(Request("dipendente"), "").Trim = "" Then
                Else
                    Return "at_vuotodipendente"
                End If
                If Not If(Request("centrodilavoro"), "").Trim = "" Then
                Else
                    Return "at_vuotocentrodilavoro"
                End If
            End If

            If Not If(Request("numeroriga"), "").Trim = "" Then
            Else
                ' A missing row count is not a user error: the throw lands in Catch and yields the
                ' generic error code, not an "at_" one.
                Throw New Exception("er_numeroriga")
            End If

            ' Rows are numbered from 1 to n and field names end in "_" plus the row number. With n
            ' = 0 the loop does nothing and the data passes.
            Dim n As Integer = Integer.Parse(Request("numeroriga"))
            For i As Integer = 1 To n
                ' Becomes True if any day on this row has hours. Only such rows have their order,
                ' work centre and employee checked.
                Dim ControllatoUnCampo As Boolean = False
                'inserisco controllo per ciascuna ora lavorazione almeno uno diverso da vuoto
                If Not If(Request("orelunedi_" & i.ToString), "").Trim = "" Then
                    ' Each day accepts values from 0 up to, but not including, 24, so 23.5 passes
                    ' and 24 returns the day's code. Non-numeric text makes Double.Parse throw,
                    ' which ends in the generic error code.
                    If Double.Parse(Request("orelunedi_" & i.ToString)) >= 24 OrElse Double.Parse(Request("orelunedi_" & i.ToString)) < 0 Then
                        Return "at_orelunedi"
                    Else
                        ControllatoUnCampo = True
                    End If
                End If
                If Not If(Request("oremartedi_" & i.ToString), "").Trim = "" Then
                    If Double.Parse(Request("oremartedi_" & i.ToString)) >= 24 OrElse Double.Parse(Request("oremartedi_" & i.ToString)) < 0 Then
                        Return "at_oremartedi"
                    Else
                        ControllatoUnCampo = True
                    End If
                End If
                If Not If(Request("oremercoledi_" & i.ToString), "").Trim = "" Then
                    If Double.Parse(Request("oremercoledi_" & i.ToString)) >= 24 OrElse Double.Parse(Request("oremercoledi_" & i.ToString)) < 0 Then
                        Return "at_oremercoledi"
                    Else
                        ControllatoUnCampo = True
                    End If
                End If
                If Not If(Request("oregiovedi_" & i.ToString), "").Trim = "" Then
                    If Double.Parse(Request("oregiovedi_" & i.ToString)) >= 24 OrElse Double.Parse(Request("oregiovedi_" & i.ToString)) < 0 Then
                        Return "at_oregiovedi"
                    Else
                        ControllatoUnCampo = True
                    End If
                End If
                If Not If(Request("orevenerdi_" & i.ToString), "").Trim = "" Then
                    If Double.Parse(Request("orevenerdi_" & i.ToString)) >= 24 OrElse Double.Parse(Request("orevenerdi_" & i.ToString)) < 0 Then
                        Return "at_orevenerdi"
                    Else
                        ControllatoUnCampo = True
                    End If
                End If
                If Not If(Request("oresabato_" & i.ToString), "").Trim = "" Then
                    If Double.Parse(Request("oresabato_" & i.ToString)) >= 24 OrElse Double.Parse(Request("oresabato_" & i.ToString)) < 0 Then
                        Return "at_oresabato"
                    Else
                        ControllatoUnCampo = True
                    End If
                End If
                If Not If(Request("oredomenica_" & i.ToString), "").Trim = "" Then
                    If Double.Parse(Request("oredomenica_" & i.ToString)) >= 24 OrElse Double.Parse(Request("oredomenica_" & i.ToString)) < 0 Then
                        Return "at_oredomenica"
                    Else
                        ControllatoUnCampo = True
                    End If
                End If
                ' A row with every day blank is skipped, so empty trailing grid rows need no order
                ' or work centre.
                If ControllatoUnCampo Then
                    If If(Request("modalita"), "") = "xcommessa" Then
                        If Not If(Request("centrodilavoro_" & i.ToString), "").Trim = "" Then
                        Else
                            Return "at_vuotocentrodilavoro"
                        End If

                        ' The work centre code must exist: an empty Codice throws, so an unknown
                        ' code gives the generic error instead of an "at_" code.
                        Dim impianto As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione = FunzioniAnagrafiche.RecuperaImpiantoProduzione(ConfigAzienda, If(Request("centrodilavoro_" & i.ToString), "").Trim)
                        If impianto.Codice.IsEmpty Then Throw New Exception("er_RecuperaImpiantoProduzione_" & If(Request("centrodilavoro_" & i.ToString), "").Trim)
                        ' Only work centres flagged with SpecificaDipendenti require an employee
                        ' on the row.
                        If impianto.SpecificaDipendenti Then
                            If Not If(Request("dipendente_" & i.ToString), "").Trim = "" Then
                            Else
                                Return "at_vuotodipendente"
                            End If
                        End If
                    ElseIf If(Request("modalita"), "") = "xdipendente" Then
                        If Not If(Request("commessa_" & i.ToString), "").Trim = "" Then
                        Else
                            Return "at_vuotocommessa"
                        End If
                    End If
                End If
            Next

            ConfigAzienda.Close()

            ' An empty string is the success signal.
            Return ""

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiModificaTestata"
        Finally
            ' Closes the connection when a Return inside Try skipped the Close call above.
            If ConfigAzienda.State <> ConnectionState.Closed Then ConfigAzienda.Close()
        End Try

    End Function

    ''' <summary>
    ''' Saves the grid. For every row with an order it replaces that week's stored hour records.
    ''' Afterwards it calls VaiGestioneLavorazioni with "ok_" or "er_inseriscilavorazionisettimana".
    ''' It expects the data to have passed ControllaDatiLavorazioneSettimana, because parse errors
    ''' here only roll back and report the generic error.
    ''' </summary>
    Private Sub InserisciLavorazioniSettimana()

        ' Three connections are used. ConfigAzienda and TempConfigArchivio each hold a
        ' transaction, and TempConfigAzienda is opened without one. All three are passed to the
        ' delete and insert helpers.
        Dim ConfigAzienda As New OdbcConnection
        Dim ConfigTrans As OdbcTransaction = Nothing
        Dim TempConfigAzienda As New OdbcConnection
        Dim TempConfigArchivio As New OdbcConnection
        Dim TempConfigTrans As OdbcTransaction = Nothing

        Try
            ConfigAzienda.ConnectionString = Login.DBAziendaString
            ConfigAzienda.Open()
            ConfigTrans = ConfigAzienda.BeginTransaction

            TempConfigAzienda.ConnectionString = Login.DBAziendaString
            TempConfigAzienda.Open()

            TempConfigArchivio.ConnectionString = Login.DBArchivioString
            TempConfigArchivio.Open()
            TempConfigTrans = TempConfigArchivio.BeginTransaction

            ' Header values are set once here. In "xcommessa" mode the order and station stay
            ' fixed for all rows, and in "xdipendente" mode the employee and work centre do.
            Dim centrodilavoro As String = "", dipendente As String = "", commessa As String = "", stazione As Integer = 0
            If If(Request("modalita"), "").Trim = "xcommessa" Then
                commessa = If(Request("commessa"), "").Trim
                ' A blank header station stays 0.
                If Not If(Request("stazione"), "").Trim = "" Then stazione = CInt(Request("stazione"))
            ElseIf If(Request("modalita"), "").Trim = "xdipendente" Then
                dipendente = If(Request("dipendente"), "").Trim
                centrodilavoro = If(Request("centrodilavoro"), "").Trim
            End If

            If Not If(Request("numeroriga"), "").Trim = "" Then
            Else
                Throw New Exception("er_numeroriga")
            End If

            ' The row count is parsed again, because this method does not rely on the validator's
            ' results.
            Dim riga As Integer = Integer.Parse(Request("numeroriga"))
            For idx As Integer = 1 To riga
                ' The week start is recomputed for every row from the same year and week, so each
                ' row gets the same values.
                Dim inizioSettimana As Date = Utility.GetFirstDayOfWeek(CInt(Request("anno")), CInt(Request("settimana")))
                ' The end of the search range is seven days after the start. Both ends are turned
                ' into yyyyMMdd integers so they compare in day order.
                Dim fineSettimana As Date = inizioSettimana.AddDays(7)

                ' These per-row values overwrite the ones from the previous row. In "xdipendente"
                ' mode the station is reset below so that a blank station is not carried over from
                ' the row before.
                If If(Request("modalita"), "").Trim = "xcommessa" Then
                    dipendente = If(Request("dipendente_" & idx.ToString), "").Trim
                    centrodilavoro = If(Request("centrodilavoro_" & idx.ToString), "").Trim
                ElseIf If(Request("modalita"), "").Trim = "xdipendente" Then
                    commessa = If(Request("commessa_" & idx.ToString), "").Trim
                    ' A blank station field means no station, stored as 0.
                    stazione = 0
                    If Not If(Request("stazione_" & idx.ToString), "").Trim = "" Then stazione = CInt(Request("stazione_" & idx.ToString))
                End If
                Dim note As String = ""

                ' A row without an order is skipped entirely: nothing is deleted and nothing is
                ' inserted for it.
                If Not If(commessa, "").Trim = "" Then
                    ' Existing records for the same work centre, employee, order and station in
                    ' this week are fetched inside ConfigTrans, so the rows deleted next are the
                    ' ones this transaction sees.
                    Dim lista As ArrayList = FunzioniOrdiniProduzione.RecuperaRilevazioniDaCentroDiLavDipendenteCommessaDate(ConfigAzienda, ConfigTrans, centrodilavoro, dipendente, commessa, stazione, CInt(inizioSettimana.ToString("yyyyMMdd")), CInt(fineSettimana.ToString("yyyyMMdd")))
                    'cancello le rilevazioni precedenti
                    For Each rilevazione As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre In lista
                        ' Each old record is deleted before any new one is inserted. A row with
                        ' all days blank therefore keeps none of its old records for the week. A
                        ' failed delete throws, which rolls back both transactions.
                        If Not FunzioniOrdiniProduzione.EliminaRilevazioneOreCYVINOR(TempConfigAzienda, ConfigAzienda, ConfigTrans, TempConfigArchivio, TempConfigTrans, rilevazione.Chiave, True) Then Throw New Exception("er_EliminaRilevazioneOre")
                    Next
                    'lunedi
                    Dim dataInizioSettimana As Date = Utility.GetFirstDayOfWeek(CInt(Request("anno")), CInt(Request("settimana")))
                    ' When the computed week start is a Sunday, the day after it is used as
                    ' Monday.
                    If dataInizioSettimana.DayOfWeek = DayOfWeek.Sunday Then dataInizioSettimana = dataInizioSettimana.AddDays(1)
                    ' Each day is written only if the running date really falls on that weekday.
                    ' If the start did not land on Monday, the days that do not match are skipped
                    ' rather than written to the wrong date.
                    If Not If(Request("orelunedi_" & idx.ToString), "").Trim = "" AndAlso dataInizioSettimana.DayOfWeek = DayOfWeek.Monday Then
                        ' Zero hours pass validation but create no record, so a 0 only clears the
                        ' old value.
                        If Double.Parse(Request("orelunedi_" & idx.ToString)) > 0 Then
                            ' Formatted with "N" (two decimals, the login culture's comma), which
                            ' MatchType.Decimal turns into hours.minutes: "7,50" gives 7 and 30.
                            Dim ore As String = Utility.ValidateString(Decimal.Parse(Request("orelunedi_" & idx.ToString)).ToString("N"), TelnoVan.TelnoVan.MatchType.Decimal)
                            ' The day's yyyyMMdd integer is passed twice, with 0 and 0 between
                            ' them. The hours and minutes come from the two parts of the formatted
                            ' value split on ".". A returned id of 0 or less counts as a failure.
                            Dim idRilevazione As Integer = FunzioniOrdiniProduzione.InserisciRilevazioneOreCYVINOR(TempConfigAzienda, ConfigAzienda, ConfigTrans, CInt(dataInizioSettimana.ToString("yyyyMMdd")), 0, 0, CInt(dataInizioSettimana.ToString("yyyyMMdd")), CInt(ore.Split("."c)(0)), CInt(ore.Split("."c)(1)), dipendente, commessa, stazione, centrodilavoro, note, True, True, True)
                            If idRilevazione <= 0 Then Throw New Exception("er_InserisciRilevazioneOre")
                        End If
                    End If
                    'martedi
                    dataInizioSettimana = dataInizioSettimana.AddDays(1)
                    If Not If(Request("oremartedi_" & idx.ToString), "").Trim = "" AndAlso dataInizioSettimana.DayOfWeek = DayOfWeek.Tuesday Then
                        If Double.Parse(Request("oremartedi_" & idx.ToString)) > 0 Then
                            Dim ore As String = Utility.ValidateString(Decimal.Parse(Request("oremartedi_" & idx.ToString)).ToString("N"), TelnoVan.TelnoVan.MatchType.Decimal)
                            Dim idRilevazione As Integer = FunzioniOrdiniProduzione.InserisciRilevazioneOreCYVINOR(TempConfigAzienda, ConfigAzienda, ConfigTrans, CInt(dataInizioSettimana.ToString("yyyyMMdd")), 0, 0, CInt(dataInizioSettimana.ToString("yyyyMMdd")), CInt(ore.Split("."c)(0)), CInt(ore.Split("."c)(1)), dipendente, commessa, stazione, centrodilavoro, note, True, True, True)
                            If idRilevazione <= 0 Then Throw New Exception("er_InserisciRilevazioneOre")
                        End If
                    End If
                    'mercoledi
                    dataInizioSettimana = dataInizioSettimana.AddDays(1)
                    If Not If(Request("oremercoledi_" & idx.ToString), "").Trim = "" AndAlso dataInizioSettimana.DayOfWeek = DayOfWeek.Wednesday Then
                        If Double.Parse(Request("oremercoledi_" & idx.ToString)) > 0 Then
                            Dim ore As String = Utility.ValidateString(Decimal.Parse(Request("oremercoledi_" & idx.ToString)).ToString("N"), TelnoVan.TelnoVan.MatchType.Decimal)
                            Dim idRilevazione As Integer = FunzioniOrdiniProduzione.InserisciRilevazioneOreCYVINOR(TempConfigAzienda, ConfigAzienda, ConfigTrans, CInt(dataInizioSettimana.ToString("yyyyMMdd")), 0, 0, CInt(dataInizioSettimana.ToString("yyyyMMdd")), CInt(ore.Split("."c)(0)), CInt(ore.Split("."c)(1)), dipendente, commessa, stazione, centrodilavoro, note, True, True, True)
                            If idRilevazione <= 0 Then Throw New Exception("er_InserisciRilevazioneOre")
                        End If
                    End If
                    'giovedi
                    dataInizioSettimana = dataInizioSettimana.AddDays(1)
                    If Not If(Request("oregiovedi_" & idx.ToString), "").Trim = "" AndAlso dataInizioSettimana.DayOfWeek = DayOfWeek.Thursday Then
                        If Double.Parse(Request("oregiovedi_" & idx.ToString)) > 0 Then
                            Dim ore As String = Utility.ValidateString(Decimal.Parse(Request("oregiovedi_" & idx.ToString)).ToString("N"), TelnoVan.TelnoVan.MatchType.Decimal)
                            Dim idRilevazione As Integer = FunzioniOrdiniProduzione.InserisciRilevazioneOreCYVINOR(TempConfigAzienda, ConfigAzienda, ConfigTrans, CInt(dataInizioSettimana.ToString("yyyyMMdd")), 0, 0, CInt(dataInizioSettimana.ToString("yyyyMMdd")), CInt(ore.Split("."c)(0)), CInt(ore.Split("."c)(1)), dipendente, commessa, stazione, centrodilavoro, note, True, True, True)
                            If idRilevazione <= 0 Then Throw New Exception("er_InserisciRilevazioneOre")
                        End If
                    End If
                    'venerdi
                    dataInizioSettimana = dataInizioSettimana.AddDays(1)
                    If Not If(Request("orevenerdi_" & idx.ToString), "").Trim = "" AndAlso dataInizioSettimana.DayOfWeek = DayOfWeek.Friday Then
                        If Double.Parse(Request("orevenerdi_" & idx.ToString)) > 0 Then
                            Dim ore As String = Utility.ValidateString(Decimal.Parse(Request("orevenerdi_" & idx.ToString)).ToString("N"), TelnoVan.TelnoVan.MatchType.Decimal)
                            Dim idRilevazione As Integer = FunzioniOrdiniProduzione.InserisciRilevazioneOreCYVINOR(TempConfigAzienda, ConfigAzienda, ConfigTrans, CInt(dataInizioSettimana.ToString("yyyyMMdd")), 0, 0, CInt(dataInizioSettimana.ToString("yyyyMMdd")), CInt(ore.Split("."c)(0)), CInt(ore.Split("."c)(1)), dipendente, commessa, stazione, centrodilavoro, note, True, True, True)
                            If idRilevazione <= 0 Then Throw New Exception("er_InserisciRilevazioneOre")
                        End If
                    End If
                    'sabato
                    dataInizioSettimana = dataInizioSettimana.AddDays(1)
                    If Not If(Request("oresabato_" & idx.ToString), "").Trim = "" AndAlso dataInizioSettimana.DayOfWeek = DayOfWeek.Saturday Then
                        If Double.Parse(Request("oresabato_" & idx.ToString)) > 0 Then
                            Dim ore As String = Utility.ValidateString(Decimal.Parse(Request("oresabato_" & idx.ToString)).ToString("N"), TelnoVan.TelnoVan.MatchType.Decimal)
                            Dim idRilevazione As Integer = FunzioniOrdiniProduzione.InserisciRilevazioneOreCYVINOR(TempConfigAzienda, ConfigAzienda, ConfigTrans, CInt(dataInizioSettimana.ToString("yyyyMMdd")), 0, 0, CInt(dataInizioSettimana.ToString("yyyyMMdd")), CInt(ore.Split("."c)(0)), CInt(ore.Split("."c)(1)), dipendente, commessa, stazione, centrodilavoro, note, True, True, True)
                            If idRilevazione <= 0 Then Throw New Exception("er_InserisciRilevazioneOre")
                        End If
                    End If
                    'domenica
                    dataInizioSettimana = dataInizioSettimana.AddDays(1)
                    If Not If(Request("oredomenica_" & idx.ToString), "").Trim = "" AndAlso dataInizioSettimana.DayOfWeek = DayOfWeek.Sunday Then
                        If Double.Parse(Request("oredomenica_" & idx.ToString)) > 0 Then
                            Dim ore As String = Utility.ValidateString(Decimal.Parse(Request("oredomenica_" & idx.ToString)).ToString("N"), TelnoVan.TelnoVan.MatchType.Decimal)
                            Dim idRilevazione As Integer = FunzioniOrdiniProduzione.InserisciRilevazioneOreCYVINOR(TempConfigAzienda, ConfigAzienda, ConfigTrans, CInt(dataInizioSettimana.ToString("yyyyMMdd")), 0, 0, CInt(dataInizioSettimana.ToString("yyyyMMdd")), CInt(ore.Split("."c)(0)), CInt(ore.Split("."c)(1)), dipendente, commessa, stazione, centrodilavoro, note, True, True, True)
                            If idRilevazione <= 0 Then Throw New Exception("er_InserisciRilevazioneOre")
                        End If
                    End If
                End If
            Next

            ' ConfigTrans is committed first and then cleared, so a later failure does not try to
            ' roll back a transaction that is already committed.
            ConfigTrans.Commit()
            ConfigTrans = Nothing
            ' The archive transaction is committed second. If it fails, only this transaction is
            ' rolled back, because ConfigTrans is already Nothing.
            TempConfigTrans.Commit()
            ConfigAzienda.Close()
            TempConfigArchivio.Close()
            ' Reports success only after both commits and both closes have run.
            VaiGestioneLavorazioni("ok_inseriscilavorazionisettimana")
        Catch ex As Exception
            ' Each transaction that was started and not yet cleared is rolled back, and then the
            ' error is logged and reported. A transaction that never began is still Nothing and is
            ' skipped.
            If ConfigTrans IsNot Nothing Then ConfigTrans.Rollback()
            If TempConfigTrans IsNot Nothing Then TempConfigTrans.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            VaiGestioneLavorazioni("er_inseriscilavorazionisettimana")
        Finally
            ' The connections are closed in every case, including TempConfigAzienda, which the
            ' success path leaves open.
            If ConfigAzienda.State <> ConnectionState.Closed Then ConfigAzienda.Close()
            If TempConfigArchivio.State <> ConnectionState.Closed Then TempConfigArchivio.Close()
            If TempConfigAzienda.State <> ConnectionState.Closed Then TempConfigAzienda.Close()
        End Try

    End Sub

#End Region

#Region "Window"
    ''' <summary>
    ''' Builds the popup for entering a work block. The window's contents come from
    ''' GeneraWindowLavorazioni_Blocco_Tabella, and keyboard handling is tied to the window through
    ''' its ID "windowlavorazione". Errors are only logged, so a failure leaves the page without the
    ''' window and without an error message.
    ''' </summary>
    Private Sub GeneraWindowLavorazioni_Blocco()

        Try
            'window per la consuntivazione della lavorazione
            Dim window As WebWindow.WebWindow = New WebWindow.WebWindow(Login, "windowlavorazione", True, Request("container2"))
            window.Title = Language.Translate("inserisciblocco", "")
            window.Width = 800
            window.Height = 450
            GeneraWindowLavorazioni_Blocco_Tabella(window)
            ' Closing the window turns off both key lists. The Enter and function-key handlers
            ' registered below then no longer act on the page once the window has gone.
            window.OnCloseWindow &= "DeActivateActionKeyList('windowlavorazione');DeActivateFunctionKeyList('toolwindowlavorazione');"
            Controls.Add(window)

            ' Enter is mapped to the confirm button. Its client ID is this control's ClientID plus
            ' "_ButtonConferma".
            Dim KeyB As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            KeyB.EnterKey = ClientID + "_ButtonConferma"
            Dim KeyAction As New ControlliGrafici.KeyboardManager(Login, KeyB, "windowlavorazione")
            Controls.Add(KeyAction)

            ' The function-key list has no buttons set and is tied to the toolbar ID
            ' "toolwindowlavorazione".
            Dim KeyF As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowlavorazione")
            Controls.Add(KeyF)


            ' Empty DIV containers are added with fixed IDs, "Container4" and "Container5", so
            ' other code can find them by those IDs.
            Dim Container4 As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Controls.Add(Container4)

            Dim Container5 As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container5.ID = "Container5"
            Controls.Add(Container5)

        Catch ex As Exception
            ' Exceptions are logged with the current user and otherwise ignored.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub
#End Region

#End Region

End Class
