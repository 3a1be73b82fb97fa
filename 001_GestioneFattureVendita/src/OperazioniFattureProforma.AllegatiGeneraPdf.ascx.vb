' These methods manage a proforma invoice's attachments and its printout. They edit and delete
' attachment records, open an attachment in fileviewer.aspx, and produce the invoice print with a
' generator chosen by the company parameter MODALITASTAMPA. Every method reads its keys from
' Request and uses the shared Login. Every method handles failure the same way: it logs the
' exception with Utility.LogRecord and then returns an error code or an empty string, or passes an
' er_ code to VaiSchedaFatturaProforma. VisualizzaAllegato returns nothing; it adds a SCRIPT
' control to this control's Controls so the window opens when the page renders.
Imports System.Web.UI
Imports TelnoVan.TelnoVan
Partial Public Class OperazioniFattureProforma
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Returns an empty string on success and "er_modificaallegato" on any failure, so callers only
    ''' need to test the result against "".
    ''' </summary>
    Private Function ModificaAllegato() As String
        Try
            ' Appending "" turns a missing request value (Nothing) into an empty string before
            ' Trim. Only the four key fields are required; descrizione, numero and datadocumento
            ' may be empty.
            If (Request("chiavefattura") & "").Trim() = "" OrElse (Request("chiaveallegato") & "").Trim() = "" OrElse (Request("chiavedocumento") & "").Trim() = "" OrElse (Request("tipodocumento") & "").Trim() = "" Then
                Return "er_modificaallegato"
            End If

            ' CInt throws on non-numeric keys, for example chiavefattura="abc", and the Catch
            ' turns that into the same error code. A False result is also raised as an exception,
            ' so every failure is logged in one place.
            If Not FunzioniFattureProforma.ModificaAllegatoProforma(CInt(Request("chiavefattura")), CInt(Request("chiaveallegato")), CInt(Request("chiavedocumento")), Request("descrizione") & "", Request("numero") & "", Request("datadocumento") & "", Request("tipodocumento")) Then
                Throw New Exception("er_modificaallegato")
            End If

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_modificaallegato"
        End Try
    End Function
    ''' <summary>
    ''' Reads its key from "chiave", not "chiaveallegato", and passes it to EliminaAllegatoProforma
    ''' as the raw string without CInt. Both outcomes go to VaiSchedaFatturaProforma with an ok_ or
    ''' er_ code and an empty second argument.
    ''' </summary>
    Private Sub EliminaAllegato()
        Try
            If (Request("chiave") & "").Trim() = "" Then
                Throw New Exception("er_eliminaallegato")
            End If

            If Not FunzioniFattureProforma.EliminaAllegatoProforma(Request("chiave")) Then
                Throw New Exception("er_eliminaallegato")
            End If

            ' This call is inside the Try, so an exception it raises is also logged and is
            ' followed by a second call with er_eliminaallegato.
            VaiSchedaFatturaProforma("ok_eliminaallegato", "")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFatturaProforma("er_eliminaallegato", "")
        End Try
    End Sub
    ''' <summary>
    ''' Loads the attachment by chiaveallegato, then the document properties for its
    ''' CodiceDocumento. It then builds a viewer target that depends on where the document is
    ''' stored. Errors are only logged, so on failure no script is emitted and the user sees no
    ''' window.
    ''' </summary>
    Private Sub VisualizzaAllegato()
        Try
            Dim cDocumentale As New PWKernel.FunzioniDocumentale(Login)
            Dim allegato As PWKernel.FunzioniFattureProforma.AllegatoFatturaProforma = FunzioniFattureProforma.RecuperaAllegatoProforma(CInt(Request("chiaveallegato")))
            ' A Chiave of zero or less is how the lookup signals that no attachment was found. The
            ' same convention applies to documento.Codice below.
            If allegato.Chiave <= 0 Then
                Throw New Exception("er_RecuperaAllegato")
            End If
            Dim documento As PWKernel.FunzioniDocumentale.DocumentProperty = cDocumentale.ProprietaDocumento(allegato.CodiceDocumento)
            If documento.Codice <= 0 Then
                Throw New Exception("er_ProprietaDocumento")
            End If

            ' Four storage kinds are handled. Any other TipoPercorso value falls through all
            ' branches and produces no script and no error.
            If documento.TipoPercorso = PWKernel.FunzioniDocumentale.TipoPercorso.Database Then
                Dim percorso As String = documento.File
                ' When the stored file name is empty, a name is built from the code and the Mime
                ' value used as the extension. For example, Codice 42 and Mime "pdf" give
                ' "Allegato 42.pdf".
                If (percorso & "").Trim() = "" Then
                    percorso = "Allegato " & documento.Codice & "." & documento.Mime
                End If
                ' The name is placed in the generic folder returned by Utility.CreatePath. Any
                ' file already there is deleted first, so RecuperaFileFromDatabase writes a fresh
                ' copy.
                percorso = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generic, "GENERIC", "", "", 0, "") & percorso
                If System.IO.File.Exists(percorso) Then System.IO.File.Delete(percorso)
                If Not cDocumentale.RecuperaFileFromDatabase(documento.Codice, percorso) Then
                    Throw New Exception("er_RecuperaFileFromDatabase")
                End If
                Dim script As System.Web.UI.HtmlControls.HtmlGenericControl = New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                ' Only the path is encrypted with Utility.CryptData; the mime value is appended to
                ' the query string as it is.
                script.InnerHtml = "window.open('fileviewer.aspx?file=" + Utility.CryptData(percorso) + "&mime=" + documento.Mime + "');"
                Controls.Add(script)
            ElseIf documento.TipoPercorso = PWKernel.FunzioniDocumentale.TipoPercorso.Link Then
                ' For a link, the stored File value itself, trimmed, becomes the viewer target. An
                ' empty link silently shows nothing.
                If documento.File <> "" Then
                    Dim script As System.Web.UI.HtmlControls.HtmlGenericControl = New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                    script.InnerHtml = "window.open('fileviewer.aspx?file=" + Utility.CryptData(documento.File.ToString().Trim()) + "&mime=" + documento.Mime + "');"
                    Controls.Add(script)
                End If
            ElseIf documento.TipoPercorso = PWKernel.FunzioniDocumentale.TipoPercorso.PWArchivio Then
                ' The archive helper returns a local path, and an empty result is treated as
                ' failure. The error code carries the document code so the log identifies the
                ' document.
                Dim percorso As String = cDocumentale.RecuperaFileFromPWArchivio(documento)
                If (percorso & "").Trim() = "" Then
                    Throw New Exception("er_RecuperaFileFromPWArchivio_" & documento.Codice)
                End If
                Dim script As System.Web.UI.HtmlControls.HtmlGenericControl = New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                script.InnerHtml = "window.open('fileviewer.aspx?file=" + Utility.CryptData(percorso) + "&mime=" + documento.Mime + "');"
                Controls.Add(script)
            ElseIf documento.TipoPercorso = PWKernel.FunzioniDocumentale.TipoPercorso.FileSystem Then
                If documento.File <> "" Then
                    ' FileSystem paths are stored relative to Login.RootPath and joined with a
                    ' backslash. For example, root "D:\Docs" and File "fatt\a.pdf" give
                    ' "D:\Docs\fatt\a.pdf".
                    Dim percorso As String = Login.RootPath & "\" & documento.File
                    Dim script As System.Web.UI.HtmlControls.HtmlGenericControl = New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                    script.InnerHtml = "window.open('fileviewer.aspx?file=" + Utility.CryptData(percorso) + "&mime=" + documento.Mime + "');"
                    Controls.Add(script)
                End If
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the non-empty string produced by the selected generator, or "" on any failure. The
    ''' ElseIf chain compares the trimmed MODALITASTAMPA value and the first match wins. Most
    ''' generators receive Login and the Dictionary folder mapped with Server.MapPath; some also get
    ''' ListaParametri.
    ''' </summary>
    Private Function GeneraPdfFattura() As String
        Try
            Dim stampa As String = ""
            ' The comparison is case-sensitive after Trim. A value of " TAM " selects TAM, but
            ' "tam" matches no named branch and falls to the base generator.
            If Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso (Login.ParametriAziendali("MODALITASTAMPA") & "").trim() = "CYVINOR" Then
                Dim CYVINOR As New CYVINOR_FatturaProforma(Login, Server.MapPath("Applications\GestioneFattureVendita\Dictionary"))
                stampa = CYVINOR.GeneraStampa(CInt(Request("chiavefattura")))
                If stampa.Trim() = "" Then
                    Throw New Exception("er_CYVINOR_FatturaProforma")
                End If
            ElseIf Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso (Login.ParametriAziendali("MODALITASTAMPA") & "").trim() = "GALDANEX" Then
                Dim GALDANEX As New GALDANEX_FatturaProforma(Login, Server.MapPath("Applications\GestioneFattureVendita\Dictionary"))
                stampa = GALDANEX.GeneraStampa(CInt(Request("chiavefattura")))
                If stampa.Trim() = "" Then
                    Throw New Exception("er_GALDANEX_FatturaProforma")
                End If
            ElseIf Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso (Login.ParametriAziendali("MODALITASTAMPA") & "").trim() = "ZALTAREN" Then
                Dim sommarigheprodotto As Boolean = False
                ' The flag is optional and defaults to False. Boolean.Parse accepts "True" or
                ' "false" in any case; text such as "1" throws, and the Catch then makes the
                ' method return "".
                If (Request("sommarigheprodotto") & "").Trim() <> "" Then sommarigheprodotto = Boolean.Parse(Request("sommarigheprodotto") & "")

                ' The ZALTAREN mode is printed by the ZaltaRen class, held in a variable named
                ' VELVORO. It is the only call here that passes the sommarigheprodotto flag.
                Dim VELVORO As New ZaltaRen_FatturaProforma(Login, Server.MapPath("Applications\GestioneFattureVendita\Dictionary"), ListaParametri)
                stampa = VELVORO.GeneraStampa(CInt(Request("chiavefattura")), sommarigheprodotto)
                If stampa.Trim() = "" Then
                    Throw New Exception("er_ZaltaRen_FatturaProforma")
                End If
            ElseIf Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso (Login.ParametriAziendali("MODALITASTAMPA") & "").trim() = "ABACOSISTEMI" Then
                ' The ABACOSISTEMI mode is printed by the Jalvevio generator.
                Dim JALVEVIO As New Jalvevio_FatturaProforma(Login, Server.MapPath("Applications\GestioneFattureVendita\Dictionary"), ListaParametri)
                stampa = JALVEVIO.GeneraStampa(CInt(Request("chiavefattura")))
                If stampa.Trim() = "" Then
                    Throw New Exception("er_Jalvevio_FatturaProforma")
                End If
            ElseIf Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso ((Login.ParametriAziendali("MODALITASTAMPA") & "").trim() = "MELLEVIA" OrElse (Login.ParametriAziendali("MODALITASTAMPA") & "").trim() = "OLMOEC") Then
                ' Both MELLEVIA and OLMOEC are matched by this branch and share the MELLEVIA
                ' generator and its error code.
                Dim MELLEVIA As New MELLEVIA_FatturaProforma(Login, Server.MapPath("Applications\GestioneFattureVendita\Dictionary"), ListaParametri)
                stampa = MELLEVIA.GeneraStampa(CInt(Request("chiavefattura")))
                If stampa.Trim() = "" Then
                    Throw New Exception("er_MELLEVIA_FatturaProforma")
                End If
            ElseIf Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso (Login.ParametriAziendali("MODALITASTAMPA") & "").trim() = "OLMOEC" Then
                Dim MELLEVIA As New MELLEVIA_FatturaProforma(Login, Server.MapPath("Applications\GestioneFattureVendita\Dictionary"), ListaParametri)
                stampa = MELLEVIA.GeneraStampa(CInt(Request("chiavefattura")))
                If stampa.Trim() = "" Then
                    Throw New Exception("er_OLMOEC_FatturaProforma")
                End If
            ElseIf Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso (Login.ParametriAziendali("MODALITASTAMPA") & "").trim() = "LT" Then
                Dim LT As New LT_FatturaProforma(Login, Server.MapPath("Applications\GestioneFattureVendita\Dictionary"), ListaParametri)
                stampa = LT.GeneraStampa(CInt(Request("chiavefattura")))
                If stampa.Trim() = "" Then
                    Throw New Exception("er_LT_FatturaProforma")
                End If
            ElseIf Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso (Login.ParametriAziendali("MODALITASTAMPA") & "").trim() = "TAM" Then
                ' The TAM generator is built without ListaParametri.
                Dim TAm As New TAM_FatturaProforma(Login, Server.MapPath("Applications\GestioneFattureVendita\Dictionary"))
                stampa = TAm.GeneraStampa(CInt(Request("chiavefattura")))
                If stampa.Trim() = "" Then
                    Throw New Exception("er_TAm_FatturaProforma")
                End If
            ElseIf Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso ((Login.ParametriAziendali("MODALITASTAMPA") & "").trim() = "VELVORO" OrElse (Login.ParametriAziendali("MODALITASTAMPA") & "").trim() = "ELCOCINA") Then
                Dim VELVORO As New Velvoro_FatturaProForma(Login, Server.MapPath("Applications\GestioneFattureVendita\Dictionary"), ListaParametri)
                ' The raw mode is passed on so that one class serves both VELVORO and ELCOCINA.
                stampa = VELVORO.GeneraStampa(CInt(Request("chiavefattura")), CStr(Login.ParametriAziendali("MODALITASTAMPA")))
                If stampa.Trim() = "" Then
                    Throw New Exception("er_Velvoro_FatturaProForma")
                End If
            ElseIf Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso (Login.ParametriAziendali("MODALITASTAMPA") & "").trim() = "ZA01" Then
                ' ZA01 maps to the Torravex generator, which receives the three decimal-count
                ' settings for quantities, values and discounts instead of ListaParametri.
                Dim ZAM As New Torravex_FatturaProforma(Login, Server.MapPath("Applications\GestioneFattureVendita\Dictionary"), NumeroDecimaliQuantita, NumeroDecimaliValori, NumeroDecimaliSconti)
                stampa = ZAM.GeneraStampa(CInt(Request("chiavefattura")))
                If stampa.Trim() = "" Then
                    Throw New Exception("er_TorraVex_FatturaVendita")
                End If
            ElseIf Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso (Login.ParametriAziendali("MODALITASTAMPA") & "").trim() = "BWAY" Then
                ' BWAY maps to the Evtebex generator.
                Dim Evtebex As New Evtebex_FatturaProforma(Login, Server.MapPath("Applications\GestioneFattureVendita\Dictionary"), ListaParametri)
                stampa = Evtebex.GeneraStampa(CInt(Request("chiavefattura")))
                If stampa.Trim() = "" Then
                    Throw New Exception("er_Evtebex_FatturaProforma")
                End If
            ElseIf Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso ((Login.ParametriAziendali("MODALITASTAMPA") & "").trim() = "CHRI" OrElse (Login.ParametriAziendali("MODALITASTAMPA") & "").trim() = "CHDE") Then
                ' CHRI and CHDE use no custom class. The invoice header is loaded first because
                ' its recipient and number feed the report.
                Dim testata As PWKernel.FunzioniFattureProforma.TestataFatturaProforma = FunzioniFattureProforma.RecuperaTestataFatturaProforma(CInt(Request("chiavefattura")))

                If testata.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataFatturaProforma_" & Request("chiavefattura"))
                End If

                ' The original recipient's master data is read only to obtain the language and
                ' country that choose the report's localisation.
                Dim Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(testata.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Predefinito, False, False, False, False, False)
                Dim reportManager As PWReport.PWReport = New PWReport.PWReport(Login, ListaFunzioni, ListaParametri)

                ' PWReport renders FattureProforma.rdlc. The key is passed as the raw request
                ' string. The output name is "FattProf_" plus the invoice number after
                ' ValidateString with FileSystemCompatible, and the header's Causale is passed
                ' last.
                stampa = reportManager.GeneraPDF(PWReport.PWReport.TipoStampa.FatturaProforma,
                                        "FattureProforma.rdlc",
                                        Intestatario.Lingua,
                                        Intestatario.Nazione,
                                        Request("chiavefattura"),
                                        "FattProf_" & Utility.ValidateString(testata.NumeroFattura, TelnoVan.TelnoVan.MatchType.FileSystemCompatible),
                                        True,
                                        Nothing,
                                        "",
                                        testata.Causale)
                If stampa.Trim() = "" Then
                    Throw New Exception("er_GeneraStampa")
                End If
            ElseIf Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso (Login.ParametriAziendali("MODALITASTAMPA") & "").trim() = "PWREPORT" Then
                ' PWREPORT repeats the CHRI/CHDE steps exactly; only the error code raised on an
                ' empty result differs.
                Dim testata As PWKernel.FunzioniFattureProforma.TestataFatturaProforma = FunzioniFattureProforma.RecuperaTestataFatturaProforma(CInt(Request("chiavefattura")))

                If testata.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataFatturaProforma_" & Request("chiavefattura"))
                End If

                Dim Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(testata.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Predefinito, False, False, False, False, False)
                Dim reportManager As PWReport.PWReport = New PWReport.PWReport(Login, ListaFunzioni, ListaParametri)
                stampa = reportManager.GeneraPDF(PWReport.PWReport.TipoStampa.FatturaProforma,
                                        "FattureProforma.rdlc",
                                        Intestatario.Lingua,
                                        Intestatario.Nazione,
                                        Request("chiavefattura"),
                                        "FattProf_" & Utility.ValidateString(testata.NumeroFattura, TelnoVan.TelnoVan.MatchType.FileSystemCompatible),
                                        True,
                                        Nothing,
                                        "",
                                        testata.Causale)
                If stampa.Trim() = "" Then
                    Throw New Exception("er_base_PWREPORT_FatturaProforma")
                End If
            ElseIf Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") Then
                ' Any other MODALITASTAMPA value that is present falls back to
                ' Base_FatturaProforma.
                Dim FattureProforma As New Base_FatturaProforma(Login, Server.MapPath("Applications\GestioneFattureVendita\Dictionary"), ListaParametri)
                stampa = FattureProforma.GeneraStampa(CInt(Request("chiavefattura")))
                If stampa.Trim() = "" Then
                    Throw New Exception("er_base_FatturaProforma")
                End If
            Else
                ' When the company has no MODALITASTAMPA parameter at all, nothing is printed; the
                ' error is logged and the method returns "".
                Throw New Exception("er_MODALITASTAMPA")
            End If

            Return stampa
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
End Class
