' Lets the user split a production order into several quantities across calendar plants and days,
' inside a web user control. The key comes from request fields such as "chiavecarico", written as
' order number, "-", sequence. GeneraWindowSuddividiOrdine builds the split popup from the order
' and its existing splits, using the _Tabella helpers below it. InserisciSuddivisione,
' EliminaSingolaSuddivisione and EliminaSuddivisione each change the data inside one ODBC
' transaction, commit, and then reload the popup or the calendar. They reload it either by adding
' a client SCRIPT that calls AjaxExecute or by calling RicaricaCalendario. When the popup closes,
' its close script sends the hidden calendar fields back with the action
' confermasimulazioneprogprodsuddivisione.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports PWKernel
Imports PWReport
Imports ControlliGrafici.KeyboardManager
Imports System.Data.SqlClient
Imports ControlliGrafici.SearchCDCLibrary
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class Melrotro_ProgProd
    Inherits System.Web.UI.UserControl

#Region "Dichiarazioni"

    ''' <summary>
    ''' Helper for production orders: it reads, rewrites, splits and deletes order rows, and it also
    ''' names the OrdineProduzioneMELROTRO record type used throughout.
    ''' </summary>
    Private FunzioniOrdiniProduzione As FunzioniOrdiniProduzione
    ''' <summary>
    ''' Calendar helper, used here only to load the holidays of the reference year before the close
    ''' script is built.
    ''' </summary>
    Private FunzioniCalendario As FunzioniCalendario

#End Region


#Region "Suddividi Ordine"

    ''' <summary>
    ''' Deletes one split, named by "chiavecaricosuddiviso" as order-sequence, then reopens the
    ''' split window on the highest remaining sequence. Example: key "120-3" deletes sequence 3 of
    ''' order 120, and if MAX(PDSQF) then returns 2 the window is reloaded with chiavecarico=120-2.
    ''' </summary>
    Private Sub EliminaSingolaSuddivisione()
        Dim DbData As New OdbcConnection
        Dim DBDataTransaction As OdbcTransaction = Nothing
        Try
            ' Every database step uses the company database of the logged-in user.
            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()
            ' The delete and the MAX query share one transaction, so a failure in the query also
            ' rolls back the delete.
            DBDataTransaction = DbData.BeginTransaction

            'ricavo il valore dalla form per comporre la chiave composita
            Dim chiavecomposta As String = ""
            ' Appending "" turns a missing request value (Nothing) into an empty string, so Trim
            ' cannot fail on it.
            If (Request.Item("chiavecaricosuddiviso") & "").Trim <> "" Then
                chiavecomposta = (Request.Item("chiavecaricosuddiviso") & "").Trim
            Else
                ' This message only reaches the log, because the Catch always reports the fixed
                ' code er_EliminaSuddivisione.
                Throw New Exception("er_PrelevaCarico_" & (Request.Item("chiavecaricosuddiviso") & "").Trim)
            End If

            ' elimino la riga di suddivisione
            If Not FunzioniOrdiniProduzione.EliminaSingolaSuddivisioneOrdProdMELROTRO(DbData, DBDataTransaction, chiavecomposta.Split("-")(0), chiavecomposta.Split("-")(1)) Then Throw New Exception("er_EliminaSingolaSuddivisioneOrdProdMELROTRO_" & chiavecomposta)


            'chiedo la sequenza massima  x l'ordine d produzione
            Dim SqlStr As String = "SELECT MAX(PDSQF) FROM pdpro00f " & _
                                   "WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND  (STATO='' OR STATO IS NULL) " & _
                                   "AND PDPRG=?"
            ' A key without "-" makes Split("-")(1) above throw, which ends in the Catch and rolls
            ' back. ODBC parameters are positional, so the AddWithValue calls must follow the
            ' order of the "?" marks, whatever names they carry.
            Dim DbComm As New OdbcCommand(SqlStr, DbData, DBDataTransaction)
            ' The DITTA filter also matches rows whose company is null or empty, so rows not tied
            ' to any company count as well.
            DbComm.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' CInt throws if the order part of the key is not numeric.
            DbComm.Parameters.AddWithValue("@PDPRG", CInt(chiavecomposta.Split("-")(0)))
            ' With no matching row, MAX returns DBNull, which becomes "" here, so the reload key
            ' ends in a bare "-".
            Dim MaxSeq As String = DbComm.ExecuteScalar & ""

            ' Commit and close happen before the reload script is built, so the script reflects
            ' saved data; the Finally check then skips a second close.
            DBDataTransaction.Commit()
            DbData.Close()

            'creo lo script di ricarico del carico disponibile
            Dim s1 As New HtmlControls.HtmlGenericControl("SCRIPT")

            ' Application, page and list values are copied from the current request so the
            ' reloaded window stays in the same context.
            Dim opzioni As String = "app=" + Request("app")
            opzioni += "&page=" + Request("page")
            opzioni += "&azione=suddividiordine"

            opzioni += "&chiavecarico=" & chiavecomposta.Split("-")(0) & "-" & MaxSeq.Trim

            'per tornare subito nella lista
            opzioni += "&idli=" + (Request.Item("idli") & "").Trim


            GeneraUrl(opzioni, True, True, True)

            ' The target container name is JavaScript-encoded because it sits inside single quotes
            ' in the generated call.
            s1.InnerHtml += "AjaxExecute('" & opzioni & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');"
            ' The script only runs on the client once it is rendered as part of this control's
            ' output.
            Me.Controls.Add(s1)

        Catch ex As Exception
            ' The transaction is Nothing when opening the connection failed, so a rollback is only
            ' attempted once one has begun.
            If Not (DBDataTransaction Is Nothing) Then DBDataTransaction.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            ' On failure the calendar is reloaded with an error code instead of the split window.
            RicaricaCalendario("er_EliminaSuddivisione")
        Finally
            ' Covers the error paths, where the explicit Close was never reached.
            If DbData.State <> ConnectionState.Closed Then DbData.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Places the order's working row on the calendar cell the user clicked and records a new split
    ''' of "qtanew" pieces, both in one transaction. It then reopens the split window on the order's
    ''' 9999 row.
    ''' </summary>
    Private Sub InserisciSuddivisione()
        Dim DbData As New OdbcConnection
        Dim DBDataTransaction As OdbcTransaction = Nothing
        Try
            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()
            DBDataTransaction = DbData.BeginTransaction

            Dim primasuddivisione As Boolean = False
            Dim maxseq As Integer = 0
            ' Only the exact lowercase text "true" marks a first split. The first split reads the
            ' order row at sequence 0; later ones read the row at sequence 9999.
            If (Request.Item("primasuddivisione") & "").Trim <> "" AndAlso (Request.Item("primasuddivisione") & "").Trim = "true" Then

                primasuddivisione = True
                maxseq = 0
            Else
                'li prendo = 9999 perche poi vengono ordinati per seq... se in fase di simulazione vogliamo prendere l'ultima suddivione 
                ' e in quella successiva non abbiamo + q.ta x essere splittate secondo la data di consegna nn mi prende il record splittato
                maxseq = 9999

            End If


            ' These defaults (no plant, position 0, sequence 0) stay in force when "idul" is
            ' empty, the same as for the Sospesi column.
            Dim nrUnitFromPosition As Integer = 0
            Dim idul As String = ""
            Dim seqInserimento As Integer = 0

            Dim codflflk As String = "" 'chiave impianto del calendario associato alla cella cliccata
            ' "idul" is split on "_": part 2 is the plant key and part 3 is "Data" followed by an
            ' 8-digit yyyyMMdd day. Example: "A_B_P7_DataYYYYMMDD" gives plant P7 and the day as a
            ' number. Fewer than four parts throws, and the transaction is rolled back.
            If (Request.Item("idul") & "").Trim <> "" AndAlso Not (Request.Item("idul") & "").Trim.Contains("Sospesi") Then
                idul = (Request.Item("idul") & "").Trim


                codflflk = (idul & "").Trim.Split("_")(2)
                idul = (idul & "").Trim.Split("_")(3)
                idul = idul.Replace("Data", "")
                ' An 8-digit yyyyMMdd value is far below the Int32 limit, so Integer.Parse cannot
                ' overflow on it.
                nrUnitFromPosition = Integer.Parse(idul)

                ' The new split goes after the last row already on that plant and day. Example:
                ' MAX(PDSEQ)=4 gives seqInserimento 5, and an empty cell leaves it at 0.
                Dim SqlStr As String = "SELECT MAX(PDSEQ) from pdpro00f where PDLNP=? AND PDDTP=?"
                Dim DbComm As New OdbcCommand(SqlStr, DbData, DBDataTransaction)
                DbComm.Parameters.AddWithValue("@PDLNP", codflflk)
                DbComm.Parameters.AddWithValue("@PDDTP", nrUnitFromPosition)
                Dim Max As String = DbComm.ExecuteScalar & ""
                If Max.Trim <> "" Then seqInserimento = Integer.Parse(Max) + 1
            ElseIf (Request.Item("idul") & "").Trim <> "" AndAlso (Request.Item("idul") & "").Trim.Contains("Sospesi") Then


                ' A drop on the Sospesi column leaves the split unscheduled: no plant, position 0,
                ' sequence 0.
                nrUnitFromPosition = 0
                codflflk = ""
                seqInserimento = 0

            End If


            'ricavo il valore dalla form per comporre la chiave composita
            Dim ChiaveComposta As String = ""
            ' Only the order number before "-" is used from this key; the row sequence comes from
            ' maxseq instead.
            If (Request.Item("chiavecarico") & "").Trim <> "" Then
                ChiaveComposta = (Request.Item("chiavecarico") & "").Trim
            Else
                Throw New Exception("er_PrelevaCarico_" & (Request.Item("chiavecarico") & "").Trim)
            End If

            ' This overload runs inside the transaction and looks the row up by order number and
            ' maxseq (0 or 9999).
            Dim objOrdPro As FunzioniOrdiniProduzione.OrdineProduzioneMELROTRO = FunzioniOrdiniProduzione.RecuperaOrdineProduzioneMELROTRO(DbData, DBDataTransaction, ChiaveComposta.Split("-")(0), maxseq, "")

            ' A Chiave of zero or less means no row was found. The row is then written back with
            ' its own values, except that codflflk and nrUnitFromPosition are passed in the plant
            ' and position slots, together with today's date as yyyyMMdd, a 0 and an empty last
            ' argument.
            If Not objOrdPro.Chiave > 0 Then Throw New Exception("er_RecuperaOrdineProduzioneMELROTRO_" & ChiaveComposta.Split("-")(0) & "-" & maxseq)

            'modifico seq
            If Not FunzioniOrdiniProduzione.ModificaOrdineProduzioneMELROTRO(DbData, _
                                                                             DBDataTransaction, _
                                                                             objOrdPro.Chiave, _
                                                                             objOrdPro.Reparto, _
                                                                             objOrdPro.Prodotto, _
                                                                             objOrdPro.DescProd, _
                                                                             objOrdPro.NumeroOrdine, _
                                                                             objOrdPro.NumeroRiga, _
                                                                             objOrdPro.DataOrdineClie, _
                                                                             objOrdPro.DataConsegnaRich, _
                                                                             objOrdPro.CodiceOrdine, _
                                                                             objOrdPro.Lotto, _
                                                                             objOrdPro.CodiceCommessa, _
                                                                             objOrdPro.CodCliente, _
                                                                             objOrdPro.RagioneSocialeClie, _
                                                                             objOrdPro.DataOrdineProd, _
                                                                             codflflk, _
                                                                             objOrdPro.SeqDiProduzione, _
                                                                             nrUnitFromPosition, _
                                                                             objOrdPro.ConfermaDef, _
                                                                             objOrdPro.QtaOrdine, _
                                                                             objOrdPro.QtaConsegnata, _
                                                                             objOrdPro.Disponibilità, _
                                                                             objOrdPro.Scorta, _
                                                                             objOrdPro.DscImballo, _
                                                                             objOrdPro.NrImballi, _
                                                                             objOrdPro.CapacImballi, _
                                                                             objOrdPro.Nota1, _
                                                                             objOrdPro.Nota2, _
                                                                             objOrdPro.Nota3, _
                                                                             objOrdPro.Nota4, _
                                                                             objOrdPro.Nota5, _
                                                                             objOrdPro.ValiditaDB, _
                                                                             objOrdPro.ProdRaffinato, _
                                                                             objOrdPro.SchieraAllergeni, _
                                                                             objOrdPro.SchieraIncompatibilita, _
                                                                             objOrdPro.SchieraImpConsentiti, _
                                                                             objOrdPro.SchieraImpEsclusi, _
                                                                             objOrdPro.RigaValida, _
                                                                             objOrdPro.FlagErrore, _
                                                                             objOrdPro.DescErrore, _
                                                                              System.DateTime.Now.ToString("yyyyMMdd"), _
                                                                             0, _
                                                                             objOrdPro.FlagModificato, _
                                                                             objOrdPro.TollTipColonnaSospesi, _
                                                                             objOrdPro.TooltipCalendario, _
                                                                             objOrdPro.QtaXLotto, _
                                                                             objOrdPro.PresenzaInterm, _
                                                                             objOrdPro.SequenzaGenerazione, _
                                                                             "") Then Throw New Exception("er_ModificaORdineProd_Melrotro_" & objOrdPro.Chiave)

            ' "qtanew" and "maxseq" come from the client; this "maxseq" is the client's value, not
            ' the local 0/9999 variable. An empty or non-numeric value makes CType throw, which
            ' rolls back the row update too.
            If Not FunzioniOrdiniProduzione.InserisciSuddivisioneOrdineMelrotro(DbData, _
                                 DBDataTransaction, _
                                 ChiaveComposta.Split("-")(0), _
                                 CType((Request.Item("qtanew") & "").Trim, Integer), _
                                 primasuddivisione, _
                                 CType((Request.Item("maxseq") & "").Trim, Integer), _
                                 seqInserimento) Then Throw New Exception("er_InserisciSuddivisioneOrdineMelrotro")



            ' Committing here saves the moved row and the new split together, or neither.
            DBDataTransaction.Commit()
            DbData.Close()



            'creo lo script di ricarico della window
            Dim s1 As New HtmlControls.HtmlGenericControl("SCRIPT")

            Dim opzioni As String = "app=" + Request("app")
            opzioni += "&page=" + Request("page")
            opzioni += "&azione=suddividiordine"

            ' The window is always reopened on the order's 9999 row, whichever row was read above.
            opzioni += "&chiavecarico=" & ChiaveComposta.Split("-")(0) & "-9999"

            'per tornare nella lista
            opzioni += "&idli=" + (Request.Item("idli") & "").Trim
            ' The clicked cell and the origin are passed on, so the next request still knows where
            ' the user dropped the split.
            opzioni += "&idul=" + (Request.Item("idul") & "").Trim
            opzioni += "&provenienza=" + (Request.Item("provenienza") & "").Trim

            GeneraUrl(opzioni, True, True, True)

            ' The reload is posted into container2, the container named in the current request.
            s1.InnerHtml += "AjaxExecute('" & opzioni & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');"

            Me.Controls.Add(s1)

        Catch ex As Exception
            If Not (DBDataTransaction Is Nothing) Then DBDataTransaction.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            ' Insertion failures report the same error code as the deletion methods.
            RicaricaCalendario("er_EliminaSuddivisione")
        Finally
            If DbData.State <> ConnectionState.Closed Then DbData.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Removes every split of the order named by the number before "-" in "chiavecarico", then
    ''' reloads the calendar. An empty code means success, and er_EliminaSuddivisione means failure.
    ''' </summary>
    Private Sub EliminaSuddivisione()
        Dim DbData As New OdbcConnection
        Dim DBDataTransaction As OdbcTransaction = Nothing
        Try
            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()
            DBDataTransaction = DbData.BeginTransaction

            'ricavo il valore dalla form per comporre la chiave composita
            Dim chiavecomposta As String = ""
            If (Request.Item("chiavecarico") & "").Trim <> "" Then
                chiavecomposta = (Request.Item("chiavecarico") & "").Trim
            Else
                Throw New Exception("er_PrelevaCArico_" & (Request.Item("chiavecarico") & "").Trim)
            End If

            ' elimino tutte le suddivisioni
            If Not FunzioniOrdiniProduzione.EliminaSuddivisioniOrdProdMELROTRO(DbData, DBDataTransaction, chiavecomposta.Split("-")(0)) Then Throw New Exception("EliminaSuddivisioniOrdProdMELROTRO_" & chiavecomposta.Split("-")(0))

            ' Commit before reloading, so the calendar shows the order without its splits.
            DBDataTransaction.Commit()
            DbData.Close()

            ' An empty error code tells the calendar reload that nothing failed.
            Me.RicaricaCalendario("")

        Catch ex As Exception
            If Not (DBDataTransaction Is Nothing) Then DBDataTransaction.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            RicaricaCalendario("er_EliminaSuddivisione")
        Finally
            If DbData.State <> ConnectionState.Closed Then DbData.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the split popup for the order in "chiavecarico". It reads without a transaction,
    ''' totals the existing splits, and decides from that total whether the window can be closed and
    ''' what closing it does.
    ''' </summary>
    Private Sub GeneraWindowSuddividiOrdine()
        Dim DbData As New OdbcConnection
        Try
            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()

            'ricavo il valore dalla form per comporre la chiave composita
            Dim chiavecomposta As String = ""
            If (Request.Item("chiavecarico") & "").Trim <> "" Then
                chiavecomposta = (Request.Item("chiavecarico") & "").Trim
            Else
                Throw New Exception("er_PrelevaCarico_" & (Request.Item("chiavecarico") & "").Trim)
            End If

            'recupero ordine produzione
            Dim OrdineProd As FunzioniOrdiniProduzione.OrdineProduzioneMELROTRO = FunzioniOrdiniProduzione.RecuperaOrdineProduzioneMELROTRO(DbData, chiavecomposta.Split("-")(0), chiavecomposta.Split("-")(1), "")
            ' This overload uses both parts of the key, order number and sequence, and a Chiave of
            ' zero or less aborts the window.
            If OrdineProd.Chiave <= 0 Then Throw New Exception("er_RecuperaOrdineProduzioneMELROTRO_" & chiavecomposta)

            'per ogni suddivisione già presente per l'Ordine, sommo le qta
            Dim SumSuddivisioni As Integer = 0
            ' Rows at sequence 0 and 9999 are left out of the total. MaxSuddivisione keeps the
            ' sequence of the last counted row in list order. Example: rows 0/100, 1/30, 2/20,
            ' 9999/50 (sequence/quantity) give a total of 50 and a maximum of 2.
            Dim MaxSuddivisione As Integer = 0
            Dim ListaSuddivisioni As ArrayList = FunzioniOrdiniProduzione.RecuperaListaSuddivisioni(DbData, Nothing, OrdineProd.Chiave)
            For Each suddivisione As FunzioniOrdiniProduzione.OrdineProduzioneMELROTRO In ListaSuddivisioni
                If suddivisione.SequenzaGenerazione <> 9999 AndAlso suddivisione.SequenzaGenerazione <> 0 Then
                    SumSuddivisioni += suddivisione.QtaOrdine
                    MaxSuddivisione = suddivisione.SequenzaGenerazione
                End If
            Next
            ' The id "windowsuddividi" must match the id given to the KeyboardManager and used in
            ' the close scripts below.
            Dim Window As New WebWindow.WebWindow(Login, "windowsuddividi", True, Request("container2"))

            ' Labels fall back to the dictionary key when the current language has no translation.
            If Language.ContainsKey("suddivisioneordine") Then Window.Title = Language.Item("suddivisioneordine") Else Window.Title = "suddivisioneordine"
            Window.Width = 900
            Window.Height = 450

            ' The table is built first. The checks below then pick one of three cases. If the
            ' splits equal the order quantity (for example 60+40 of 100), closing confirms the
            ' simulation. If there are no splits, closing only reloads the table. If the quantity
            ' is partly split (60 of 100), Chiudibile is set to False, so the window cannot be
            ' closed until more is split or everything is removed.
            Me.GeneraWindowSuddividiOrdine_Tabella(Window, DbData, OrdineProd, ListaSuddivisioni, SumSuddivisioni, MaxSuddivisione)

            'vado poi ad eliminare le suddivisioni rimaste SE qta suddivisa != qta inizile e solo se c'è almeno 1 suddivisione
            If OrdineProd.QtaOrdine = SumSuddivisioni OrElse SumSuddivisioni = 0 Then
                If SumSuddivisioni <> 0 Then 'sto confermando senza cancellare perche la qta è uguale alla richiesta

                    Dim listImpianti As ArrayList = Nothing
                    ' The plants of the order's department decide which calendar cells the close
                    ' script sends back.
                    listImpianti = FunzioniAnagrafiche.RecuperaListaImpiantiDaReparto(DbData, OrdineProd.Reparto)


                    ' The reference date is built from the request's anno/mese/giorno, and each
                    ' missing part falls back to today's value.
                    Dim AnnoDate As Integer = DateTime.Now.Year
                    If (Request("anno") & "").Trim <> "" Then
                        AnnoDate = Integer.Parse(Request.Item("anno") & "")
                    End If
                    Dim meseDate As Integer = DateTime.Now.Month
                    If (Request("mese") & "").Trim <> "" Then
                        meseDate = Integer.Parse(Request.Item("mese") & "")
                    End If

                    Dim giornoDate As Integer = DateTime.Now.Day
                    If (Request("giorno") & "").Trim <> "" Then
                        giornoDate = Integer.Parse(Request.Item("giorno") & "")
                    End If


                    ' The parts are padded to yyyyMMdd. A mix that makes no real day, such as
                    ' giorno 31 with mese 2, makes ParseExact throw, and then the window is never
                    ' added.
                    Dim datarif As DateTime = DateTime.ParseExact(AnnoDate & meseDate.ToString.PadLeft(2, "0"c) & giornoDate.ToString.PadLeft(2, "0"c), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
                    ' A Nothing result from the holiday lookup aborts the window.
                    Dim ListFestivita As ArrayList = FunzioniCalendario.RecuperaFestivitaCalendario(DbData, AnnoDate)
                    If ListFestivita Is Nothing Then Throw New Exception("er_RecuperaFestivitaCalendario")
                    ' The seven days sent back start from the first day of the week containing the
                    ' reference date.
                    Dim primogiorno As DateTime = Utility.FirstDayOfWeek(datarif)
                    ' The close script is only set when the department has at least one plant;
                    ' otherwise closing runs no script.
                    If listImpianti IsNot DBNull.Value AndAlso listImpianti IsNot Nothing AndAlso listImpianti.Count > 0 Then
                        Dim opzioni As String = "app=" + System.Web.HttpUtility.JavaScriptStringEncode(Request("app") & "")
                        opzioni += "&page=" + System.Web.HttpUtility.JavaScriptStringEncode(Request("page") & "")
                        opzioni += "&azione=confermasimulazioneprogprodsuddivisione"
                        opzioni += "&primogiorno=" & primogiorno.ToString("yyyyMMdd")
                        opzioni += "&datada=" & primogiorno.ToString("yyyyMMdd")
                        ' "dataa" is the last day of primogiorno's month. Example: a week starting
                        ' in a 30-day month gives yyyyMM30, even if the week runs into the next
                        ' month.
                        opzioni += "&dataa=" & primogiorno.Year & primogiorno.Month.ToString.PadLeft(2, "0"c) & Date.DaysInMonth(primogiorno.Year, primogiorno.Month).ToString.PadLeft(2, "0"c)
                        ' The text "'+ encodeURIComponent(...) + '" breaks out of the quoted
                        ' string in the AjaxExecute call. The hidden field's value is therefore
                        ' read and encoded on the client at close time, not now.
                        opzioni += "&sospesi='+ encodeURIComponent($('" & Me.ClientID & "_HD_" & System.Web.HttpUtility.JavaScriptStringEncode((Request("repartoprod") & "").Trim) & "_Sospesi').value) + '"



                        If SumSuddivisioni = 0 Then
                            opzioni += "&chiavecaricoori=" & OrdineProd.Chiave & "-0"
                        Else
                            opzioni += "&chiavecaricoori=" & OrdineProd.Chiave & "-9999"
                        End If

                        ' One parameter is added per plant and per day, from primogiorno to six
                        ' days later. Example: 3 plants give 21 parameters, each named
                        ' plant_DataYYYYMMDD. The "_Data" marker keeps the day apart from the
                        ' plant code, as InserisciSuddivisione also expects.
                        For Each Impianto As FunzioniAnagrafiche.ImpiantoProduzione In listImpianti
                            For giorno As Integer = 0 To 6
                                Dim datarifgiorno As DateTime
                                datarifgiorno = primogiorno.AddDays(giorno)
                                '_Data è perz l'identificativo x recuperare data dopo. Se nn lo metto prende la data del codice impianto
                                Dim idulGiorno As String = Impianto.Codice & "_Data" & datarifgiorno.ToString("yyyyMMdd")
                                opzioni += "&" & idulGiorno & "='+ encodeURIComponent($('" & Me.ClientID & "_HD_" & idulGiorno & "').value) + '"
                            Next

                        Next

                        GeneraUrl(opzioni, True, True, True)
                        ' Closing switches off the keys of the window and its toolbar, then posts
                        ' the confirmation into container1 rather than container2.
                        Window.OnCloseWindow = "DeActivateActionKeyList('windowsuddividi');DeActivateFunctionKeyList('toolwindowsuddividi');AjaxExecute('" & opzioni & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container1") & "") & "','POST');"
                    End If

                Else
                    'apro una pagina vuota perche si è deciso di nn eliminare perche non c'è bisogno di...
                    Dim options As String = "app=" + Request("app")
                    ' With no splits, closing only reloads the table in container1.
                    options += "&page=" + Request("page")
                    options += "&azione=caricatabella"

                    GeneraUrl(options, True, True, False)
                    ' Here the whole query string is JavaScript-encoded before it is placed inside
                    ' the quotes.
                    Window.OnCloseWindow = "DeActivateActionKeyList('windowsuddividi');DeActivateFunctionKeyList('toolwindowsuddividi');AjaxExecute('" & System.Web.HttpUtility.JavaScriptStringEncode(options) & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container1") & "") & "','POST');"
                End If
            Else
                'la funzione è sbloccata perche posso ancora spezzare nuovi ordini
                Window.Chiudibile = False
            End If

            Me.Controls.Add(Window)

            ' Keyboard handling is bound to the same window id used in the close scripts.
            Dim KService As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction, "windowsuddividi")
            Me.Controls.Add(KService)

            ' Two empty DIVs with fixed IDs Container4 and Container5 are rendered after the
            ' window.
            Dim Container4 As New HtmlControls.HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)

            Dim Container5 As New HtmlControls.HtmlGenericControl("DIV")
            Container5.ID = "Container5"
            Me.Controls.Add(Container5)

            DbData.Close()
        Catch ex As Exception
            ' Errors are only logged. Any failure before the window is added leaves the response
            ' without the popup.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DbData.State <> ConnectionState.Closed Then DbData.Close()
        End Try


    End Sub

    ''' <summary>
    ''' Fills the window with a summary strip, then a scrolling table with a header and one body row
    ''' per split. A footer is added only while the split total differs from the order quantity.
    ''' </summary>
    Private Sub GeneraWindowSuddividiOrdine_Tabella(ByRef Window As WebWindow.WebWindow, ByRef DBData As OdbcConnection, ByVal ObjOrdProdMelrotro As FunzioniOrdiniProduzione.OrdineProduzioneMELROTRO, ByVal ListaSuddivisioni As ArrayList, ByVal QtaSuddivisioni As Integer, ByVal MaxSeq As Integer)
        Try
            Me.GeneraWindowSuddividiOrdine_Tabella_Intestazione(Window, ObjOrdProdMelrotro, QtaSuddivisioni)

            'Creo Objs
            Dim containerTable As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "containersuddivisioni", 320, True, 900, True, True)
            Window.Controls.Add(containerTable)

            containerTable.Header = Me.GeneraWindowSuddividiOrdine_Tabella_HeaderRow()
            ' The body is built from the order and the full split list, including the rows at
            ' sequence 0 and 9999.
            containerTable.Body = Me.GeneraWindowSuddividiOrdine_Tabella_Dati(ObjOrdProdMelrotro, ListaSuddivisioni)

            ' Example: order quantity 100 and total 60 show the footer, where MaxSeq is passed on;
            ' a total of 100 shows none.
            If QtaSuddivisioni <> ObjOrdProdMelrotro.QtaOrdine Then
                containerTable.Footer = Me.GeneraWindowSuddividiOrdine_Tabella_Footer(CInt(ObjOrdProdMelrotro.QtaOrdine), QtaSuddivisioni, MaxSeq)
            End If
        Catch ex As Exception
            ' Errors are logged and the window keeps whatever parts were already added.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a two-row summary: an icon cell spanning both rows, then the order code with its
    ''' quantity, then the total already split.
    ''' </summary>
    Private Sub GeneraWindowSuddividiOrdine_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, ByVal ObjOrdProdMelrotro As FunzioniOrdiniProduzione.OrdineProduzioneMELROTRO, ByVal TotQta As Integer)
        Try
            Dim GrigliaTotale As New Table
            GrigliaTotale.CssClass = "WhiteTable"
            GrigliaTotale.Width = Unit.Percentage(100)
            GrigliaTotale.CellPadding = 3
            GrigliaTotale.CellSpacing = 0


            'faccio due righe una con info dell'ordine, l'altra x la qta ripartita


            Dim TRInfoOrdProd As New TableRow
            Dim TDImg As New TableCell
            ' With RowSpan 2, the second row needs only its text cell.
            TDImg.RowSpan = 2
            TDImg.Width = Unit.Pixel(80)
            Dim DivImg As New HtmlControls.HtmlGenericControl("DIV")
            ' The icon comes from a CSS class named by Login.Icona.
            DivImg.Attributes.Add("Class", "IconDiv " & Login.Icona)
            TDImg.Controls.Add(DivImg)
            TRInfoOrdProd.Cells.Add(TDImg)
            Dim TdID As New TableCell
            TdID.CssClass = "BlueCell"
            If Language.ContainsKey("suddivisioneordine") Then TdID.Text = Language.Item("suddivisioneordine") Else TdID.Text = "suddivisioneordine"
            TdID.Text += " " & ObjOrdProdMelrotro.CodiceOrdine & " "
            If Language.ContainsKey("quantita") Then TdID.Text += Language.Item("quantita") Else TdID.Text += "quantita"
            ' Math.Round with 0 digits rounds halves to the even number by default, so 2.5 shows
            ' as 2.
            TdID.Text += " " & Math.Round(ObjOrdProdMelrotro.QtaOrdine, 0) & " "


            TRInfoOrdProd.Cells.Add(TdID)

            GrigliaTotale.Rows.Add(TRInfoOrdProd)

            'qta ripartita
            TRInfoOrdProd = New TableRow

            TdID = New TableCell
            TdID.CssClass = "BlueCell"
            If Language.ContainsKey("qtasuddivisa") Then TdID.Text = Language.Item("qtasuddivisa") Else TdID.Text = "qtasuddivisa"
            ' The total is converted to Decimal before rounding, so it is shown the same way as
            ' the order quantity.
            TdID.Text += " " & Math.Round(CDec(TotQta), 0) & " "

            TRInfoOrdProd.Cells.Add(TdID)

            GrigliaTotale.Rows.Add(TRInfoOrdProd)

            Window.Controls.Add(GrigliaTotale)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a one-row header table: Seq at 30% width and quantity at 70%, labels translated or
    ''' falling back to their key. On error it returns Nothing, which is then used as the scroll
    ''' table's header.
    ''' </summary>
    Private Function GeneraWindowSuddividiOrdine_Tabella_HeaderRow() As Table
        Try
            Dim HeaderGrid As New Table
            HeaderGrid.CssClass = "HeaderTable"
            HeaderGrid.Width = Unit.Percentage(100)
            HeaderGrid.CellSpacing = 0
            HeaderGrid.CellPadding = 0

            Dim HeaderRow As New TableRow
            HeaderRow.CssClass = "HeaderRow"

            Dim TdID As New TableHeaderCell
            TdID.Width = Unit.Percentage(30)
            If Language.ContainsKey("Seq") Then TdID.Text = Language.Item("Seq") Else TdID.Text = "Seq"
            HeaderRow.Cells.Add(TdID)

            TdID = New TableHeaderCell
            TdID.Width = Unit.Percentage(70)
            If Language.ContainsKey("quantita") Then TdID.Text = Language.Item("quantita") Else TdID.Text = "quantita"
            HeaderRow.Cells.Add(TdID)


            HeaderGrid.Rows.Add(HeaderRow)
            Return HeaderGrid
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
