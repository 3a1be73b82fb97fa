' Handles three invoice actions for the OperazioniFatture user control: confirming and carrying
' out deletion of an invoice header note, building the print-options window, and producing the
' invoice PDF. Deleting a note takes two steps. A confirmation window posts app, page and azione
' back with confermato and the note key, and EliminaNotaTestata deletes using the chiave request
' value, then returns to the invoice card with an ok_ or er_ message key. GeneraPdfFattura picks a
' layout from the MODALITASTAMPA company parameter; most modes produce the file directly, while a
' group of modes only choose a StampaFattura company and dictionary that a second stage renders.
' Failures are logged with the current user and reported as an empty result or an error message
' key, not rethrown.
Imports TelnoVan
Imports ControlliGrafici
Imports WebWindow
Imports PopUpRicerca


Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Builds the yes/no window that confirms deleting an invoice's header note; it only adds the
    ''' control and writes scripts, and any failure is logged so the page renders without the
    ''' window.
    ''' </summary>
    Private Sub GeneraWindowEliminaNotaTestata()

        Try

            Dim QW As QuestionWindow = New QuestionWindow(Login, "windoweliminanotatestata")

            QW.Width = 300
            QW.Height = 100
            ' Each label falls back to its own lookup key when the language dictionary lacks it,
            ' so a missing translation shows e.g. "eliminanota" instead of failing.
            If Language.ContainsKey("eliminanota") Then
                QW.Title = Language("eliminanota")
            Else
                QW.Title = "eliminanota"
            End If
            If Language.ContainsKey("domandaeliminanota") Then
                ' Message is appended to with +=, so any text the window already holds stays in
                ' front of the question.
                QW.Message += Language("domandaeliminanota")
            Else
                QW.Message += "domandaeliminanota"
            End If

            ' Each value is URL-encoded so an & or = inside app, page or azione cannot split into
            ' extra query parameters.
            Dim strParameters As String = "app=" & System.Web.HttpUtility.UrlEncode(Request("app"))
            strParameters += "&page=" & System.Web.HttpUtility.UrlEncode(Request("page"))
            strParameters += "&azione=" & System.Web.HttpUtility.UrlEncode(Request("azione"))
            ' GeneraUrl is handed the query before the note key is appended, so it sees only app,
            ' page and azione.
            GeneraUrl(strParameters, True, False, True)

            ' The & "" turns a missing chiavenota into an empty string before it is validated as a
            ' Long; the posted name is chiave, which is what EliminaNotaTestata reads.
            strParameters += "&chiave=" & Utility.ValidateString(Request("chiavenota") & "", TelnoVan.TelnoVan.MatchType.Long)

            ' Both values end up inside single-quoted JavaScript literals: the container is encoded,
            ' the query goes as it is, where its GeneraUrl fragments run.
            Dim jsParameters As String = strParameters
            Dim jsContainer As String = System.Web.HttpUtility.JavaScriptStringEncode(Request("container2"))

            ' Both answers post the same query back to container2 and differ only in confermato,
            ' so the No answer is also a request to the server, not just a close.
            QW.ActionOnYes = "AjaxExecute('" & jsParameters & "&confermato=true','" & jsContainer & "','POST');"
            QW.ActionOnNo = "AjaxExecute('" & jsParameters & "&confermato=false','" & jsContainer & "','POST');"

            Me.Controls.Add(QW)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes the header note whose key arrives as chiave, then returns to the invoice card with
    ''' ok_eliminanotatestata on success or er_eliminanotatestata when deletion reports failure or
    ''' anything throws.
    ''' </summary>
    Private Sub EliminaNotaTestata()

        Try

            Dim ResEliminazione As Boolean = False

            ' Success is judged only by the function's Boolean return; a False return is turned
            ' into an exception so it takes the same logging and error path as a thrown one.
            If Not FunzioniFattureVendita.EliminaNotaTestataFatturaVendita(Request("chiave"), ResEliminazione) Then
                Throw New Exception("er_EliminaNotaTestataFatturaVendita")
            End If

            VaiSchedaFattura("ok_eliminanotatestata")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The success call to VaiSchedaFattura sits inside the Try, so an exception raised by
            ' it also lands here and leads to a second call with the error key.
            VaiSchedaFattura("er_eliminanotatestata")
        End Try

    End Sub

    ''' <summary>
    ''' The ListaParametri argument hides the field of the same name, and the argument is what the
    ''' layouts receive. StampaImballi reaches only GALDANEX and StampaFattura, and UsaCartaIntestata
    ''' only GUMM. Any failure is logged and returns "".
    ''' </summary>
    Public Function GeneraPdfFattura(ChiaveFattura As Integer, StampaImballi As Boolean, ListaParametri As Dictionary(Of String, String), Optional UsaCartaIntestata As Boolean = False) As String

        ' The connection is created outside the Try so the Finally can inspect its state even when
        ' opening it fails.
        Dim Conn As New Odbc.OdbcConnection
        Try

            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()

            ' Each call creates new helpers and replaces the shared fields. The WELDAREL, BW, AIR, CHRI
            ' and PWREPORT branches read through these instances.
            FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Login)
            FunzioniElementi = New PWKernel.FunzioniElementi(Login)

            ' The unit-of-measure check runs unless UTILIZZAUMVENDITA exists, is non-blank and
            ' parses as True. For example "True" skips it, while a missing or blank value runs it.
            ' A value such as "1" makes Boolean.Parse throw, so the whole call is logged and
            ' returns "". Within this method the open connection is handed only to this check.
            If Not (Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA"))) Then
                If Not FunzioniFattureVendita.ControllaDatiFatturaUMVendita(Conn, Nothing, ChiaveFattura) Then Throw New Exception("er_ControllaDatiFattura_" & ChiaveFattura)
            End If

            Dim Risultato As String = ""

            ' Dictionary folder passed to the layout classes and to GetDictionary, built from
            ' Login.RootPath with backslash separators.
            Dim PathDictionary As String = Login.RootPath & "\PWNET\Applications\GestioneFattureVendita\Dictionary"

            ' Without MODALITASTAMPA no layout can be chosen, so the call fails early instead of
            ' falling to the default layout.
            If Not Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") Then Throw New Exception("er_MODALITASTAMPA")

            ' Stays Nothing for modes that produce their file inside the Select; the modes that
            ' set it produce nothing there and leave the rendering to the stage after the Select.
            Dim AziendaStampa As StampaFattura.Azienda = Nothing
            ' Defaults to the page language. Only DORVAVIA, DALLEVAN, CYVINOR and PELSAVIASPAGNA
            ' replace it, and only StampaFattura below reads it.
            Dim DizionarioStampa As Dictionary(Of String, String) = Language

            ' Matching uses the stored string as it is, so a value with surrounding spaces matches
            ' no Case and falls to Case Else and the base layout.
            Select Case CStr(Login.ParametriAziendali("MODALITASTAMPA"))
                Case "SB"
                    ' Among the layout constructors, those for SB, ZALTAREN, DORDAVIO, GERM,
                    ' GARROREL, VALL, ZA01, the BW modes' Evtebex layout and GUMM receive
                    ' ListaParametri.
                    Dim FatturaSB As SB_FatturaVendita = New SB_FatturaVendita(Login, PathDictionary, ListaParametri)
                    Risultato = FatturaSB.GeneraStampa(ChiaveFattura)

                Case "LT"
                    Dim FatturaLT As LT_FatturaVendita = New LT_FatturaVendita(Login, PathDictionary)
                    Risultato = FatturaLT.GeneraStampa(ChiaveFattura)

                Case "MELLEVIA", "OLMOEC"

                    Dim FatturaMellevia As MELLEVIA_FatturaVendita = New MELLEVIA_FatturaVendita(Login, PathDictionary)
                    Risultato = FatturaMellevia.GeneraStampa(ChiaveFattura)
                    ' VB cases never fall through, so Exit Select only ends the case just as
                    ' reaching the next Case would.
                    Exit Select

                Case "BRATALOR"
                    Dim FatturaVelvoro As BrataLor_FatturaVendita = New BrataLor_FatturaVendita(Login, PathDictionary)
                    Risultato = FatturaVelvoro.GeneraStampa(ChiaveFattura)
                    Exit Select

                Case "ZALTAREN"

                    Dim FatturaVelvoro As ZaltaRen_FatturaVendita = New ZaltaRen_FatturaVendita(Login, PathDictionary, ListaParametri)
                    Risultato = FatturaVelvoro.GeneraStampa(ChiaveFattura)
                    Exit Select

                Case "MITETRO"

                    Dim FatturaVelvoro As MiteTro_FatturaVendita = New MiteTro_FatturaVendita(Login, PathDictionary)
                    Risultato = FatturaVelvoro.GeneraStampa(ChiaveFattura)
                    Exit Select

                Case "GALDANEX"
                    Dim fatturaGALDANEX As GALDANEX_FatturaVendita = New GALDANEX_FatturaVendita(Login, PathDictionary)
                    Risultato = fatturaGALDANEX.GeneraStampa(ChiaveFattura, StampaImballi)
                    Exit Select

                Case "MELVERIX"
                    Dim FatturaMelverix As Melverix_FatturaVendita = New Melverix_FatturaVendita(Login, PathDictionary)
                    Risultato = FatturaMelverix.GeneraStampa(ChiaveFattura)

                Case "TAM"
                    Dim FatturaTAM As TAM_FatturaVendita = New TAM_FatturaVendita(Login, PathDictionary)
                    Risultato = FatturaTAM.GeneraStampa(ChiaveFattura)

                Case "WELDAREL"
                    ' Report-based modes load the header first; a Chiave not above zero is taken
                    ' to mean the invoice was not found. The customer record from
                    ' IntestatarioOriginale supplies the report language and nation.
                    Dim objFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(ChiaveFattura)
                    If Not objFattura.Chiave > 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & ChiaveFattura)
                    Dim objElemento As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(objFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Predefinita, False, False, False, False, False)
                    Dim objReport As PWReport.PWReport = New PWReport.PWReport(Login, ListaFunzioni, ListaParametri)
                    ' The file name is "FattVen_" plus the invoice number made file-name safe,
                    ' with no extension added here; the last argument passes the invoice's Causale
                    ' to the report.
                    Risultato = objReport.GeneraPDF(PWReport.PWReport.TipoStampa.FatturaVendita, "FattureVendita.rdlc", objElemento.Lingua, objElemento.Nazione, ChiaveFattura, "FattVen_" & Utility.ValidateString(objFattura.NumeroFattura, TelnoVan.TelnoVan.MatchType.FileName), True, Nothing, "", objFattura.Causale)

                Case "DORDAVIO"
                    Dim FatturaDordavio As Dordavio_FatturaVendita = New Dordavio_FatturaVendita(Login, PathDictionary, ListaParametri)
                    Risultato = FatturaDordavio.GeneraStampa(ChiaveFattura)

                Case "WELNOLIO"
                    Dim FatturaWelnolio As Welnolio_FatturaVendita = New Welnolio_FatturaVendita(Login, PathDictionary)
                    Risultato = FatturaWelnolio.GeneraStampa(ChiaveFattura)

                Case "GERM"
                    Dim FatturaGERM As GERM_FatturaVendita = New GERM_FatturaVendita(Login, PathDictionary, ListaParametri)
                    Risultato = FatturaGERM.GeneraStampa(ChiaveFattura)

                Case "GARROREL"
                    Dim FatturaGARROREL As GARROREL_FatturaVendita = New GARROREL_FatturaVendita(Login, PathDictionary, ListaParametri)
                    Risultato = FatturaGARROREL.GeneraStampa(ChiaveFattura)

                Case "VALL"
                    Dim FatturaVALL As VALL_FatturaVendita = New VALL_FatturaVendita(Login, PathDictionary, ListaParametri)
                    Risultato = FatturaVALL.GeneraStampa(ChiaveFattura)

                Case "ZA01"
                    Dim FatturaTorravex As Torravex_FatturaVendita = New Torravex_FatturaVendita(Login, PathDictionary, ListaParametri)
                    Risultato = FatturaTorravex.GeneraStampa(ChiaveFattura)

                Case "BWAY", "BWEU", "BWIN", "BWSV", "BWDH"
                    ' DOCPWREPORT is a comma-separated list matched entry by entry without
                    ' trimming. "A,FATVEN" selects the report template, but "A, FATVEN" falls
                    ' through to the Evtebex layout.
                    If Login.ParametriAziendali.ContainsKey("DOCPWREPORT") AndAlso Login.ParametriAziendali("DOCPWREPORT").ToString().Split(","c).Contains("FATVEN") Then
                        ' Same report flow as WELDAREL, but the name is "FTV_" plus number and
                        ' date joined by an underscore and sanitized together, with ".pdf"
                        ' appended, and an empty Causale is passed.
                        Dim objFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(ChiaveFattura)
                        If Not objFattura.Chiave > 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & ChiaveFattura)
                        Dim objElemento As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(objFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Predefinita, False, False, False, False, False)
                        Dim objReport As PWReport.PWReport = New PWReport.PWReport(Login, ListaFunzioni, ListaParametri)
                        Risultato = objReport.GeneraPDF(PWReport.PWReport.TipoStampa.FatturaVendita, "FattureVendita.rdlc", objElemento.Lingua, objElemento.Nazione, ChiaveFattura, "FTV_" & Utility.ValidateString(objFattura.NumeroFattura & "_" & objFattura.DataFattura, TelnoVan.TelnoVan.MatchType.FileName) & ".pdf", True, Nothing, "", "")
                    Else
                        Dim FatturaEvtebex As Evtebex_FatturaVendita = New Evtebex_FatturaVendita(Login, PathDictionary, ListaParametri)
                        ' Evtebex gets a fixed False as its second argument, so the caller's
                        ' StampaImballi has no effect for the BW modes.
                        Risultato = FatturaEvtebex.GeneraStampa(ChiaveFattura, False)
                    End If

                Case "BELNEZA"
                    Dim FatturaBELNEZA As belneza_FatturaVendita = New belneza_FatturaVendita(Login, PathDictionary)
                    Risultato = FatturaBELNEZA.GeneraStampa(ChiaveFattura)

                Case "GUMM"
                    Dim FatturaSelrerex As Selrerex_FatturaVendita = New Selrerex_FatturaVendita(Login, PathDictionary, ListaParametri, UsaCartaIntestata)
                    Risultato = FatturaSelrerex.GeneraStampa(ChiaveFattura)

                Case "DORVAVIA"
                    Dim objFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(ChiaveFattura)
                    If Not objFattura.Chiave > 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita")
                    Dim objElemento As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(objFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Predefinita, False, False, False, False, False)
                    ' The customer's nation picks the dictionary: 0 and 82 keep the page language,
                    ' and any other value switches to English. E.g. Nazione 0 keeps Language, 82
                    ' keeps Language, 40 loads "en". DALLEVAN and CYVINOR repeat the same rule.
                    If objElemento.Nazione <> 0 AndAlso Not objElemento.Nazione = 82 Then DizionarioStampa = Utility.GetDictionary("en", PathDictionary, "application")
                    ' No file is produced here; this only records the company for the
                    ' StampaFattura stage after the Select.
                    AziendaStampa = StampaFattura.Azienda.DorvaVia

                Case "EVNELIN"
                    ' EVNELIN and PELSAVIA keep the page-language dictionary and need no header
                    ' lookup.
                    AziendaStampa = StampaFattura.Azienda.EvneLin

                Case "PELSAVIA"
                    AziendaStampa = StampaFattura.Azienda.Pelsavia

                Case "DALLEVAN"
                    Dim objFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(ChiaveFattura)
                    If Not objFattura.Chiave > 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita")
                    Dim objElemento As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(objFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Predefinita, False, False, False, False, False)
                    If objElemento.Nazione <> 0 AndAlso Not objElemento.Nazione = 82 Then DizionarioStampa = Utility.GetDictionary("en", PathDictionary, "application")
                    AziendaStampa = StampaFattura.Azienda.Dallevan

                Case "CYVINOR"
                    Dim objFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(ChiaveFattura)
                    If Not objFattura.Chiave > 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita")
                    Dim objElemento As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(objFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Predefinita, False, False, False, False, False)
                    If objElemento.Nazione <> 0 AndAlso Not objElemento.Nazione = 82 Then DizionarioStampa = Utility.GetDictionary("en", PathDictionary, "application")
                    AziendaStampa = StampaFattura.Azienda.Cyvinor

                Case "PELSAVIASPAGNA"
                    ' PELSAVIASPAGNA always prints with the Spanish dictionary, regardless of the
                    ' customer's nation.
                    DizionarioStampa = Utility.GetDictionary("es", PathDictionary, "application")
                    AziendaStampa = StampaFattura.Azienda.PelsaviaSpagna

                Case "AIR"
                    Dim objFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(ChiaveFattura)
                    If Not objFattura.Chiave > 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & ChiaveFattura)
                    Dim objElemento As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(objFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Predefinita, False, False, False, False, False)
                    Dim objReport As PWReport.PWReport = New PWReport.PWReport(Login, ListaFunzioni, ListaParametri)
                    ' AIR names the file from the numeric key, e.g. key 1234 gives "FattVen_1234",
                    ' so nothing is sanitized, and it passes an empty Causale.
                    Risultato = objReport.GeneraPDF(PWReport.PWReport.TipoStampa.FatturaVendita, "FattureVendita.rdlc", objElemento.Lingua, objElemento.Nazione, ChiaveFattura, "FattVen_" & ChiaveFattura, True, Nothing, "", "")

                Case "CHRI", "CHDE"
                    Dim objFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(ChiaveFattura)
                    If Not objFattura.Chiave > 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & ChiaveFattura)
                    Dim objElemento As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(objFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Predefinita, False, False, False, False, False)
                    Dim objReport As PWReport.PWReport = New PWReport.PWReport(Login, ListaFunzioni, ListaParametri)
                    Risultato = objReport.GeneraPDF(PWReport.PWReport.TipoStampa.FatturaVendita, "FattureVendita.rdlc", objElemento.Lingua, objElemento.Nazione, ChiaveFattura, "FattVen_" & Utility.ValidateString(objFattura.NumeroFattura, TelnoVan.TelnoVan.MatchType.FileName), True, Nothing, "", objFattura.Causale)

                Case "PWREPORT"
                    Dim objFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(ChiaveFattura)
                    If Not objFattura.Chiave > 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & ChiaveFattura)
                    Dim objElemento As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(objFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Predefinita, False, False, False, False, False)
                    Dim objReport As PWReport.PWReport = New PWReport.PWReport(Login, ListaFunzioni, ListaParametri)
                    Risultato = objReport.GeneraPDF(PWReport.PWReport.TipoStampa.FatturaVendita, "FattureVendita.rdlc", objElemento.Lingua, objElemento.Nazione, ChiaveFattura, "FattVen_" & Utility.ValidateString(objFattura.NumeroFattura, TelnoVan.TelnoVan.MatchType.FileName), True, Nothing, "", objFattura.Causale)

                Case Else
                    ' Any mode without its own Case uses the base layout.
                    Dim FatturaBase As Base_FatturaVendita = New Base_FatturaVendita(Login, PathDictionary)
                    Risultato = FatturaBase.GeneraStampa(ChiaveFattura)

            End Select

            ' Second stage for the modes that set AziendaStampa. It renders with DizionarioStampa
            ' and overwrites Risultato, which the Select left empty for these modes.
            If AziendaStampa <> Nothing Then
                Dim Stampa As StampaFattura = New StampaFattura(Login, DizionarioStampa)
                Risultato = Stampa.GeneraStampa(ChiaveFattura, AziendaStampa, StampaImballi)
            End If

            ' Closed explicitly on success; the Finally closes it only if an exception left it
            ' open.
            Conn.Close()

            ' An empty or whitespace result counts as failure; the message carries the trimmed
            ' mode and the key, e.g. mode "SB" and key 1234 give
            ' "er_GeneraStampaFatturaVendita_SB_1234".
            If Risultato.Trim = "" Then Throw New Exception("er_GeneraStampaFatturaVendita_" & (Login.ParametriAziendali("MODALITASTAMPA") & "").trim & "_" & ChiaveFattura)

            GeneraPdfFattura = Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Callers can detect failure only from the empty string; the exception itself is
            ' logged, not rethrown.
            GeneraPdfFattura = ""
        Finally
            If Conn.State <> ConnectionState.Closed Then Conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Builds the print-options window for the invoice in chiavefattura after checking that the
    ''' invoice header and its sale causal both exist. It uses the shared FunzioniFattureVendita
    ''' field, whose instance GeneraPdfFattura replaces on each call.
    ''' </summary>
    Private Sub GeneraWindowOpzioniStampaFattura()

        Dim Conn As New Odbc.OdbcConnection
        Try

            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()

            Dim QW As WebWindow.WebWindow = New WebWindow.WebWindow(Login, "windowopzionistampafattura", True, Request("container2"))
            If Language.ContainsKey("stampafattura") Then
                QW.Title = Language("stampafattura")
            Else
                QW.Title = "stampafattura"
            End If
            QW.Width = 600
            QW.Height = 250

            ' The header is read through this connection. A Chiave not above zero means no
            ' invoice, and the throw comes before the window is added, so on failure nothing is
            ' rendered.
            Dim objFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(Conn, Request("chiavefattura"))
            If Not objFattura.Chiave > 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & Request("chiavefattura"))

            Dim objCausaleVen As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(Conn, objFattura.Causale)
            ' A causal with a blank or missing Codice is treated as not found.
            If (objCausaleVen.Codice & "").Trim = "" Then Throw New Exception("er_objCausaleVen_" & objFattura.Causale)

            ' The loaded causal is passed so the options table can depend on it.
            GeneraWindowOpzioniStampaFattura_Tabella(QW, objCausaleVen)

            ' On close the window turns off the key lists registered under the same two IDs as the
            ' keyboard managers below; these strings must stay in step.
            QW.OnCloseWindow = "DeActivateActionKeyList('windowopzionistampafattura');DeActivateFunctionKeyList('toolwindowopzionistampafattura');"

            Me.Controls.Add(QW)

            Dim KeyAction As KeyboardManager.KeyboardButtonsListAction = New KeyboardManager.KeyboardButtonsListAction
            ' Enter triggers the element whose id is this control's ClientID followed by
            ' "_ButtonConferma".
            KeyAction.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim KM As ControlliGrafici.KeyboardManager = New KeyboardManager(Login, KeyAction, "windowopzionistampafattura")
            Me.Controls.Add(KM)

            ' Second manager with an empty function-key list, registered under the tool-window ID
            ' that the close script deactivates.
            Dim KMF As KeyboardManager = New KeyboardManager(Login, New KeyboardManager.KeyboardButtonsListFunction, "toolwindowopzionistampafattura")
            Me.Controls.Add(KMF)

            Dim Container As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container.ID = "Container4"
            Me.Controls.Add(Container)

            ' The variable is reused for a second DIV; the first is already in Me.Controls, so
            ' both render.
            Container = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container.ID = "Container5"
            Me.Controls.Add(Container)

            Conn.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Conn.State <> ConnectionState.Closed Then Conn.Close()
        End Try

    End Sub


End Class
