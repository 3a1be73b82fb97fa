' Page_Load fills the control's shared state for the request: login from session, utility helper,
' dictionary, function and parameter lists, the PWKernel helper objects and the decimal format. It
' must run before any handler, because the handlers read these fields. It then dispatches on
' "azione", and for document-row labels also on "azione2". Many actions first show a window and do
' the work only when "confermato" is true. StampaEtichettaSingola marks one label printed inside a
' transaction, generates its PDF, commits, then adds a script that opens the viewer.
Partial Public Class OperazioniEtichette
    Inherits System.Web.UI.UserControl

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' These two lines run before the Try because the catch block needs Login and Utility to
        ' log. An exception here is not logged by this method and goes up to the page.
        Login = Session("PWLOGIN") : Utility = New TelnoVan.TelnoVan(Login)
        Try
            Language = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneEtichette\Dictionary"), "application")
            ListaFunzioni = Utility.GetFunctions(Request("app"), "", True, False)
            ListaParametri = Utility.GetParameters(Request("app"), "", True)
            FunzioniEtichette = New PWKernel.FunzioniEtichette(Login) : FunzioniStampe = New PWKernel.FunzioniStampe(Login)
            FunzioniDDTFornitore = New PWKernel.FunzioniDDTFornitore(Login) : FunzioniDDTVendita = New PWKernel.FunzioniDDTVendita(Login)
            FunzioniControlloQualita = New PWKernel.FunzioniControlloQualita(Login) : FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
            FunzioniAllestimentiVendita = New PWKernel.FunzioniAllestimentiVendita(Login) : FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Login)
            FunzioniMagazzino = New PWKernel.FunzioniMagazzino(Login) : FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
            FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login) : FunzioniElementi = New PWKernel.FunzioniElementi(Login)
            FunzioniPegasoWeb = New PWKernel.FunzioniPegasoWeb(Login)
            ' Dot decimal separator and no group separator. The parsing methods replace commas
            ' with dots first, so "12,5" parses as 12.5.
            FormatoDecimali = New System.Globalization.NumberFormatInfo With {.NumberDecimalSeparator = ".", .NumberGroupSeparator = ""}
            NumeroDecimaliQuantita = 2
            ' The default of 2 applies unless NUMERODECIMALIQUANTITA is present and not blank. A
            ' non-numeric value throws into the catch, so no action runs.
            If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso (ListaParametri("NUMERODECIMALIQUANTITA") & "").Trim <> "" Then NumeroDecimaliQuantita = Integer.Parse(ListaParametri("NUMERODECIMALIQUANTITA"))

            ' Trimmed and lowercased, so the case labels below match regardless of the casing
            ' sent. Confermato is true only for "true" in any casing.
            Dim Azione As String = (Request("azione") & "").Trim.ToLower
            Dim Confermato As Boolean = (Request("confermato") & "").Trim.ToLower = "true"
            Dim Ret As String
            Select Case Azione
                Case "inseriscietichetta"
                    ' The request value is compared with the enum's integer value as text. This
                    ' label type always goes to the multiple-label path and never goes through
                    ' ControllaDatiEtichetta.
                    If (Request("tipoetichetta") & "").Trim = CStr(CInt(PWKernel.FunzioniEtichette.TipoEtichetta.GALDANEX_INDIRIZZO)) Then
                        If Confermato Then GeneraEtichetteMultiple() Else GeneraWindowEtichetteMultiple()
                    ElseIf Confermato Then
                        ' An empty string from the check means valid. Otherwise the form is shown
                        ' again together with an info window carrying the returned message.
                        Ret = ControllaDatiEtichetta()
                        If (Ret & "").Trim = "" Then
                            InserisciEtichetta()
                        Else
                            GeneraWindowNuovaEtichetta()
                            GeneraWindowInformazioni(Ret)
                        End If
                    Else
                        GeneraWindowNuovaEtichetta()
                    End If
                Case "eliminaetichetta"
                    If Confermato Then EliminaEtichetta() Else GeneraWindowEliminaEtichetta()
                Case "stampaetichetta" : StampaEtichettaSingola()
                Case "stampaetichetta_esterna"
                    ' "confermato2" marks the step where lot data was submitted, and that data is
                    ' checked before printing. With only "confermato", traceable products first
                    ' get the lot window, and the rest print directly.
                    If (Request("confermato2") & "").Trim.ToLower = "true" Then
                        Ret = ControllaDatiEtichettaLottoProdotto()
                        If (Ret & "").Trim = "" Then
                            StampaEtichetta_Esterna()
                        Else
                            GeneraWindowLottoEtichetta()
                            GeneraWindowInformazioni(Ret)
                        End If
                    ElseIf Confermato Then
                        If (Request("tracciabile") & "").Trim.ToLower = "true" Then GeneraWindowLottoEtichetta() Else StampaEtichetta_Esterna()
                    Else
                        GeneraWindowStampaEtichette_Esterne()
                    End If
                Case "generaetichetteperrigadocumento"
                    Select Case (Request("azione2") & "").Trim.ToLower
                        Case "anteprima" : CreaRigheInSospeso()
                        Case "confermaanteprima" : ConfermaSospesiPerTipoEtichetta()
                        Case "nuovariga" : NuovaRiga()
                        Case "nuovarigainsospeso" : NuovaRigaInSospeso()
                        Case "modificariga" : ModificaRiga()
                        Case "modificarigainsospeso" : ModificaRigaInSospeso()
                        Case "eliminariga" : EliminaRiga()
                        Case "eliminarigainsospeso" : EliminaRigaInSospeso()
                        Case "eliminatutterighe" : EliminaTutteRighe()
                        Case "eliminatutterigheinsospeso" : EliminaTutteRigheInSospeso()
                        Case "aggiungietichette" : AggiungiEtichette()
                        Case "aggiungitab" : AggiungiTab()
                        Case "stampatutto" : StampaTutto()
                        Case "stampaselezionati" : StampaSelezionate()
                    End Select
                    ' The row window is rebuilt after every azione2 branch, and also when azione2
                    ' is empty or unknown, so it shows the state after the change.
                    GeneraWindowEtichettePerRigaDocumento()
                Case "eliminasospesi" : EliminaSospesi()
                Case "aggiungiconfig", "modificaconfig"
                    If Confermato Then
                        Ret = ControllaDatiConfigurazione()
                        If (Ret & "").Trim = "" Then
                            If Azione = "aggiungiconfig" Then InserisciConfigurazione() Else ModificaConfigurazione()
                            RicaricaPrincipale()
                        Else
                            GeneraWindowConfig()
                            GeneraWindowInformazioni(Ret)
                        End If
                    Else
                        GeneraWindowConfig()
                    End If
                Case "annullaconfig" : AnnullaConfig() : RicaricaPrincipale()
                Case "ripristinaconfig" : RipristinaConfig() : RicaricaPrincipale()
                Case "eliminaconfig" : EliminaConfig() : RicaricaPrincipale(True)
                Case "configurastampante" : GeneraWindowConfigStampanti()
                Case "aggiungistampante", "modificaconfigstamp"
                    If Confermato Then
                        Ret = ControllaDatiConfigurazioneStamp()
                        If (Ret & "").Trim = "" Then
                            If Azione = "aggiungistampante" Then InserisciConfigurazioneStamp() Else ModificaConfigurazioneStamp()
                            RicaricaPrincipaleStamp()
                        Else
                            GeneraWindowConfigurazioneStampante()
                            GeneraWindowInformazioni(Ret)
                        End If
                    Else
                        GeneraWindowConfigurazioneStampante()
                    End If
                Case "annullaconfigstamp" : AnnullaConfigStamp() : RicaricaPrincipaleStamp()
                Case "ripristinaconfigstamp" : RipristinaConfigStamp() : RicaricaPrincipaleStamp()
                Case "eliminaconfigstamp" : EliminaConfigStamp() : RicaricaPrincipaleStamp()
                Case "generawindowsospese" : GeneraWindowRigheTemp()
                Case "eliminatemp"
                    If Confermato Then
                        EliminaTemporanee()
                    ElseIf (Request("confermato") & "").Trim = "" Then
                        GeneraWindowEliminaTemporanea()
                    End If
                Case "importaxls"
                    If Confermato Then UploadFile() Else GeneraWindowImportRowsXLS()
                Case "reportxls" : GeneraReportXLS()
                Case "generatemplateimport" : GeneraStampaTemplateImport()
                Case "aggiornaavanzamento"
                    Dim ChiaveJob As Integer = 0
                    ' TryParse leaves ChiaveJob at 0 on missing or non-numeric input instead of
                    ' throwing.
                    Integer.TryParse((Request("chiavejob") & "").Trim, ChiaveJob)
                    GeneraWindowAvanzamento(ChiaveJob)
            End Select
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ' One label from the list (chiave): marks it printed and opens its PDF.
    Private Sub StampaEtichettaSingola()
        Dim DB As New OdbcConnection
        Dim Tr As OdbcTransaction = Nothing
        Try
            DB.ConnectionString = Login.DBAziendaString : DB.Open() : Tr = DB.BeginTransaction
            ' CInt throws when "chiave" is missing or not numeric. Marking happens inside Tr, so a
            ' later failure undoes it.
            If Not FunzioniEtichette.StampaEtichetta(DB, Tr, CInt(Request("chiave"))) Then Throw New Exception("er_StampaEtichetta")
            ' The same raw key string that was just marked is passed to the generator as a
            ' one-item key list.
            Dim NomeFile As String = New StampaEtichetta(Login, Language).GeneraEtichette(Request("chiave") & "", Server.MapPath("Fonts"))
            If (NomeFile & "").Trim = "" Then Throw New Exception("er_GeneraEtichette")
            ' Tr is cleared after the commit so that the catch does not try to roll back a
            ' committed transaction if building the script fails.
            Tr.Commit() : Tr = Nothing
            Dim PopUp As New HtmlControls.HtmlGenericControl("SCRIPT")
            ' The file name is URL-encoded before it goes into the viewer's query string.
            PopUp.InnerHtml = "window.open('fileviewer.aspx?file=" & HttpUtility.UrlEncode(NomeFile) & "&mime=pdf');"
            Me.Controls.Add(PopUp)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Tr IsNot Nothing Then Tr.Rollback()
            ' On failure this method also shows an info window, so the user sees the error and not
            ' just a log entry.
            GeneraWindowInformazioni("er_StampaEtichetta")
        Finally
            ' The connection is closed on success, on failure and after an early throw alike.
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Sub

End Class
