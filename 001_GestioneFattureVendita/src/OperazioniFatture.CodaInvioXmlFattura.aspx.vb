' Handles user actions on the electronic invoice send queue and on single sales invoices: updating
' or removing queue entries, showing an invoice's XML, excluding or re-including an invoice from
' e-invoicing, and building a zip window. The XML shown is either freshly generated or taken from
' the archive, and it can optionally be rendered to HTML through an XSL stylesheet. Each action
' reads its keys from the request (chiavecoda, chiavefattura, kfattbollo, azione) and opens its
' own ODBC connection on Login.DBAziendaString. Actions that write do all their work in one
' transaction, committed only after every step succeeds and rolled back otherwise; failures are
' logged with Utility.LogRecord and not rethrown. A file is shown by adding a script that opens
' fileviewer.aspx with the encrypted file path and a mime type, and XmlSemplificato picks between
' the fresh preview and the archived document according to the invoice's e-invoicing state.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.Odbc
Imports System.Xml

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Updates every queue entry listed in chiavecoda within one transaction, so the entries are
    ''' updated all together or not at all.
    ''' </summary>
    Private Sub AggiornaInCoda()
        Dim myConn As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try
            myConn.ConnectionString = Login.DBAziendaString
            myConn.Open()
            myTrans = myConn.BeginTransaction

            ' Assigning Nothing to an Integer gives 0; TryParse overwrites it on each pass of the
            ' loop.
            Dim iKeyCoda As Integer = Nothing

            If (Request("chiavecoda").Trim) <> "" Then
                ' chiavecoda holds a comma-separated list of queue keys. For example, "12,15" runs
                ' the loop twice, and "12,x" throws er_chiavecoda on the second item, which rolls
                ' back the update already made for 12.
                Dim arKeyCoda As String() = Request("chiavecoda").ToString.Split(",")
                For Each sChiaveCoda As String In arKeyCoda
                    If Not (Integer.TryParse(sChiaveCoda, iKeyCoda) AndAlso iKeyCoda > 0) Then
                        Throw New Exception("er_chiavecoda")
                    End If
                    ' A queue key is resolved to its queue record, and the invoice key it carries
                    ' is what the update works on; a ChiaveFatt of zero or less is treated as not
                    ' found.
                    Dim curFattEle As PWKernel.FunzioniFattureVendita.FattElettronicaInCoda = FunzioniFattureVendita.RecuperaFattEleInCoda(myConn, myTrans, iKeyCoda)
                    If curFattEle.ChiaveFatt <= 0 Then
                        Throw New Exception("er_RecuperaFattEleInCoda_" & iKeyCoda)
                    End If

                    ' The record's own Sent value is passed back unchanged, together with two
                    ' empty strings.
                    If Not FunzioniFattureVendita.ModificaFatturaInCodaInvio(myConn, myTrans, curFattEle.ChiaveFatt, curFattEle.Sent, "", "") Then
                        Throw New Exception("er_ModificaFatturaInCodaInvio_" & curFattEle.ChiaveFatt)
                    End If
                Next
            Else
                Throw New Exception("er_chiavecoda")
            End If

            ' The commit is reached only if every key in the list passed validation and was
            ' updated.
            myTrans.Commit()
            myConn.Close()
        Catch ex As Exception
            If myTrans IsNot Nothing Then
                myTrans.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' This block runs on both success and failure, so the queue window is always rebuilt
            ' and shows the current state whatever happened.
            If myConn.State <> ConnectionState.Closed Then myConn.Close()
            GeneraWindowCodaInvioFattEle()
        End Try
    End Sub

    ''' <summary>
    ''' Returns an error code string, or "" when the queue entry can be deleted. A chiavecoda that
    ''' is empty or not a single integer makes Integer.Parse throw, which returns
    ''' er_ControllaDatiEliminaInCoda instead of an error-presence check.
    ''' </summary>
    Private Function ControllaDatiEliminaInCoda() As String
        Try
            If FunzioniFattureVendita.ControllaPresenzaErroriFattEle(Integer.Parse((Request("chiavecoda") & "").Trim)) Then
                Return "er_presentierrorifattele"
            End If

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiEliminaInCoda"
        End Try
    End Function

    ''' <summary>
    ''' Removes one queue entry. Unlike AggiornaInCoda, chiavecoda must be a single positive integer
    ''' here, so a list such as "12,15" fails TryParse and throws er_chiavecoda.
    ''' </summary>
    Private Sub EliminaInCoda()
        Dim myConn As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try
            myConn.ConnectionString = Login.DBAziendaString
            myConn.Open()
            myTrans = myConn.BeginTransaction

            Dim iKeyCoda As Integer = Nothing

            If ((Request("chiavecoda") & "").Trim) = "" Then
                Throw New Exception("er_chiavecoda")
            End If
            If Not (Integer.TryParse(((Request("chiavecoda") & "").Trim), iKeyCoda) AndAlso iKeyCoda > 0) Then
                Throw New Exception("er_chiavecoda")
            End If

            ' The queue key is resolved to its invoice key, and the deletion is then done by
            ' invoice key, not by queue key.
            Dim curFattEle As PWKernel.FunzioniFattureVendita.FattElettronicaInCoda = FunzioniFattureVendita.RecuperaFattEleInCoda(myConn, myTrans, iKeyCoda)
            If curFattEle.ChiaveFatt <= 0 Then
                Throw New Exception("er_RecuperaFattEleInCoda_" & iKeyCoda)
            End If
            If Not FunzioniFattureVendita.EliminaFatturaInCodaInvio(myConn, myTrans, curFattEle.ChiaveFatt, True) Then
                Throw New Exception("er_EliminaFatturaInCodaInvio_" & curFattEle.ChiaveFatt)
            End If

            myTrans.Commit()
            myConn.Close()
        Catch ex As Exception
            If myTrans IsNot Nothing Then
                myTrans.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' As in AggiornaInCoda, the queue window is regenerated whether the deletion succeeded
            ' or was rolled back.
            If myConn.State <> ConnectionState.Closed Then myConn.Close()
            GeneraWindowCodaInvioFattEle()
        End Try
    End Sub

    ''' <summary>
    ''' Generates the electronic invoice for chiavefattura and opens it in fileviewer.aspx, either
    ''' as XML or as HTML when azione is xmlsemplificato. Two connections are used: myConnFatt
    ''' carries the transaction for the invoice-changing steps, while myConn does registry,
    ''' configuration and document lookups outside it.
    ''' </summary>
    Private Sub AnteprimaXmlFattura()
        Dim myConn As New OdbcConnection
        Dim myConnFatt As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try
            myConn.ConnectionString = Login.DBAziendaString
            myConn.Open()
            myConnFatt.ConnectionString = Login.DBAziendaString
            myConnFatt.Open()
            myTrans = myConnFatt.BeginTransaction

            Dim iChiaveFattura As Integer

            If Not (Integer.TryParse((Request("chiavefattura") & "").Trim(), iChiaveFattura) AndAlso iChiaveFattura > 0) Then
                Throw New Exception("er_ChiaveFattura_" & (Request("chiavefattura") & "").Trim)
            End If

            Dim sMsg As String = "", sPathFatt As String = ""

            Dim ReportParameters As New Hashtable
            Dim ReportDS As New Hashtable

            ' kfattbollo is a comma list of invoice keys that need the virtual stamp. Wrapping
            ' both sides in commas makes the match exact: for kfattbollo "5,12", key 12 finds
            ' ",12," in ",5,12,", while key 1 does not match, because ",1," is not present.
            If ("," & (Request("kfattbollo") & "").Trim & ",").Contains("," & iChiaveFattura & ",") Then
                ' The stamp is applied inside the transaction, so it is kept only if the rest of
                ' the preview reaches the commit.
                If Not FunzioniFattureVendita.ApplicaBolloVirtuale(myConnFatt, myTrans, iChiaveFattura, True) Then
                    Throw New Exception("er_ApplicaBolloVirtuale_" & iChiaveFattura)
                End If
            End If

            Dim curFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(myConnFatt, myTrans, iChiaveFattura)
            If curFattura.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaVendita_" & iChiaveFattura)
            End If

            ' The customer is read from IntestatarioOriginale on the non-transactional connection;
            ' an empty Codice means the lookup failed.
            Dim curElemento As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(myConn, curFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Standard, False, True, False, False, False)
            If (curElemento.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & curFattura.IntestatarioOriginale)
            End If

            Dim iTypeLocaEst As PWKernel.FunzioniAnagrafiche.LocaEst = PWKernel.FunzioniAnagrafiche.LocaEst.NoDefine

            ' A customer whose nation equals the company's nation selects the domestic
            ' configuration; every other customer selects the foreign one.
            If (curElemento.Nazione & "").Trim = (Login.NazioneAzienda & "").Trim Then
                iTypeLocaEst = PWKernel.FunzioniAnagrafiche.LocaEst.Loca
            Else
                iTypeLocaEst = PWKernel.FunzioniAnagrafiche.LocaEst.Estera
            End If

            ' The Pdf flag of the e-invoice configuration, chosen by domestic/foreign, invoice
            ' causal and customer code, decides whether a printed copy is involved.
            Dim fattura_pdf As Boolean = FunzioniPegasoWeb.RecuperaConfigurazioneFattEle(myConn, iTypeLocaEst, (curFattura.Causale & "").Trim, (curElemento.Codice & "").Trim).Pdf

            ' se è richiesta la stampa e la fattura non è ancora stampata, viene prelevato il cod. documentale.
            'CASO: bottone "Anteprima" abilitato
            If fattura_pdf Then
                ' For an invoice that is already printed, its archived document code is put into
                ' ReportDS under the invoice key, so that the generation call below receives the
                ' existing document.
                If curFattura.Stampato Then
                    Dim curDoc As PWKernel.FunzioniDocumentale.DocumentProperty = FunzioniDocumentale.PrelevaDocumentoDaChiaveDoc(myConn, curFattura.Chiave, "FATTURAVENDITA")
                    If curDoc.Codice <= 0 Then
                        Throw New Exception("er_PrelevaDocumentoDaChiaveDoc_" & curFattura.Chiave)
                    End If
                    ReportDS.Add(curFattura.Chiave, curDoc.Codice)
                End If
            End If

            'CASO di generazione del documento da parte del DLL FATTELE quando è richiesta la stampa della fattura.
            If Not (FunzioniFattureVendita.FatturazioneElettronica(myConnFatt, myTrans, curFattura.Chiave, sMsg, sPathFatt, ReportParameters, ReportDS, True) = TelnoVan.TelnoVan.stResult.Ok) Then
                ' A result other than Ok does not stop the method. The message window is shown
                ' only when a message came back, and execution continues with whatever
                ' ReportParameters now holds.
                If (sMsg & "").Trim <> "" Then
                    Dim wndFattEle As New WebWindow.PWWindow(Login, Language, ListaFunzioni, sMsg, Request, sPathFatt, "", "", "", "", "")
                    Me.Controls.Add(wndFattEle)
                End If
            End If

            Dim sChiaveReport As String = ""
            ' The path returned by the generation call is discarded here; from this point the file
            ' to show comes only from ReportParameters.
            sPathFatt = ""

            If Not ReportParameters Is Nothing AndAlso ReportParameters.Count > 0 Then
                If ReportParameters.ContainsKey(curFattura.Chiave) Then
                    ' If the invoice key is present but its value is blank, the method throws
                    ' er_NoPath; if the key is absent, sPathFatt stays "" and no viewer is opened.
                    sPathFatt = (ReportParameters(curFattura.Chiave) & "").Trim
                    If sPathFatt = "" Then
                        Throw New Exception("er_NoPath_" & curFattura.Chiave)
                    End If
                    ' A value of the form "name.ext;path" is split in two. For example,
                    ' "FATT01.xml;tempdir\FATT01.xml" gives sChiaveReport "FATT01" and the path
                    ' "tempdir\FATT01.xml". A value without a semicolon is used whole as the path,
                    ' and sChiaveReport stays "".
                    If sPathFatt <> "" AndAlso sPathFatt.Trim.Split(";").Count > 1 Then
                        sChiaveReport = sPathFatt.Trim.Split(";").First.Split(".").First.Trim
                        sPathFatt = sPathFatt.Trim.Split(";").Last
                    End If
                End If

            End If

            Dim CreaXmlSemplificato As Boolean = False
            Dim sMime As String = "xml"
            If (Request("azione") & "").Trim = "xmlsemplificato" Then
                Dim sPathXsl As String = Server.MapPath("FogliDiStile")
                If curElemento.AttributiFinanziari.PaPr = PWKernel.FunzioniElementi.PaPr.Pr Then
                    sPathXsl = sPathXsl & "\AssoSoftware.xsl"
                    sMime = sMime & ":pr"
                ElseIf curElemento.AttributiFinanziari.PaPr = PWKernel.FunzioniElementi.PaPr.Pa Then
                    sPathXsl = sPathXsl & "\AssoSoftware.xsl"
                    sMime = sMime & ":pa"
                End If

                sMime = "html"
                CreaXmlSemplificato = True

                Dim aXslT As New Xsl.XslCompiledTransform
                ' When the customer is neither PA nor PR, sPathXsl is still the folder itself,
                ' File.Exists returns false for it, and no transform is done.
                If (sPathXsl & "").Trim <> "" AndAlso IO.File.Exists(sPathXsl) Then
                    ' The HTML goes into the generic temp path as sChiaveReport & "_AS.html", and
                    ' it replaces the XML path only if the file was actually written.
                    Dim sHtmlPathXml As String = IO.Path.GetFullPath(Utility.CreatePath(TelnoVan.TelnoVan.TypePath.DefaultPhysicalPathTemp, "GENERIC", "", "", 0, "") & "\" & sChiaveReport & "_AS.html")
                    aXslT.Load(sPathXsl)
                    aXslT.Transform(sPathFatt, sHtmlPathXml)
                    If (sHtmlPathXml & "").Trim <> "" AndAlso IO.File.Exists(sHtmlPathXml) Then
                        sPathFatt = (sHtmlPathXml & "").Trim
                    End If
                End If
                aXslT = Nothing
            End If

            'Come primo passo si rende disponibile il path per la fattura elettronica
            sPathFatt = Utility.CryptData((sPathFatt & "").Trim)
            If (sPathFatt & "").Trim <> "" Then
                Dim SctFattEle As New HtmlControls.HtmlGenericControl("SCRIPT")
                Dim Parameters As String = "file=" & sPathFatt
                Parameters &= "&mime=" & sMime
                If CreaXmlSemplificato Then
                    Parameters &= "&contenttype=text"
                End If
                ' The script control is added to this control's tree, so the viewer window opens
                ' when the page is rendered.
                SctFattEle.InnerHtml = "window.open('fileviewer.aspx?" & Parameters & "');"
                Me.Controls.Add(SctFattEle)
            End If

            ' The commit comes after the viewer script is added, which keeps the stamp and
            ' generation changes only when a file was produced without errors.
            myTrans.Commit()
            myConnFatt.Close()
            myConn.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If myTrans IsNot Nothing Then
                myTrans.Rollback()
            End If
        Finally
            If myConn.State <> ConnectionState.Closed Then myConn.Close()
            If myConnFatt.State <> ConnectionState.Closed Then myConnFatt.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Shows the already-sent e-invoice for chiavefattura from the archive or from the document
    ''' URL. It follows the same viewer flow as AnteprimaXmlFattura, but it does no generation and
    ''' uses a single transactional connection.
    ''' </summary>
    Private Sub DocArchiviatoXmlFattura()
        Dim myConn As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try
            myConn.ConnectionString = Login.DBAziendaString
            myConn.Open()
            myTrans = myConn.BeginTransaction

            Dim iChiaveFattura As Integer

            If Not (Integer.TryParse((Request("chiavefattura") & "").Trim(), iChiaveFattura) AndAlso iChiaveFattura > 0) Then
                Throw New Exception("er_ChiaveFattura_" & (Request("chiavefattura") & "").Trim)
            End If

            Dim curFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(myConn, myTrans, iChiaveFattura)
            If curFattura.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaVendita_" & iChiaveFattura)
            End If

            Dim arStatoFattEle As ArrayList = FunzioniFattureVendita.RecuperaStatoFattElettronicaDaChiaveFattura(myConn, myTrans, curFattura.Chiave)
            If arStatoFattEle Is Nothing OrElse arStatoFattEle.Count <= 0 Then
                Throw New Exception("er_RecuperaStatoFattElettronicaDaChiaveFattura_" & curFattura.Chiave)
            End If

            ' The last entry of the state history is taken as the current e-invoice state, and its
            ' key must be positive.
            Dim curStatoFattEle As PWKernel.FunzioniFattureVendita.StatoFattElettronica = arStatoFattEle.Item(arStatoFattEle.Count - 1)
            If curStatoFattEle.Chiave <= 0 Then
                Throw New Exception("er_RecuperaStatoFattElettronicaDaChiaveFattura_" & curFattura.Chiave)
            End If

            Dim curElemento As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(myConn, myTrans, curFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Standard, False, True, False, False, False)
            If (curElemento.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & curFattura.IntestatarioOriginale)
            End If

            ' The base name is the text before the first dot of NomeDocumento, so "FATT01.xml"
            ' gives "FATT01"; it names the HTML output of the simplified view.
            Dim sNomeFile As String = curStatoFattEle.NomeDocumento.Trim.Split(".").First.Trim
            Dim sPathFatt As String = ""

            Dim curDoc As PWKernel.FunzioniDocumentale.DocumentProperty = Nothing

            ' With an archive document key, the file comes from the archive, falling back to
            ' UrlDocumento when the archived path does not exist on disk. Without one, only
            ' UrlDocumento is used. In both cases the final path must exist, or er_NoPath is
            ' thrown.
            If curStatoFattEle.KDoc > 0 Then

                curDoc = FunzioniDocumentale.PrelevaDocumentoDaCodice(myConn, myTrans, curStatoFattEle.KDoc)
                If curDoc.Codice <= 0 Then
                    Throw New Exception("er_PrelevaDocumentoDaCodice_" & curStatoFattEle.KDoc)
                End If

                sPathFatt = FunzioniDocumentale.RecuperaFileFromPWArchivio(myConn, myTrans, curDoc.Codice)
                If (sPathFatt & "").Trim = "" Then
                    Throw New Exception("er_RecuperaFileFromPWArchivio_" & curDoc.Codice)
                End If

                If Not IO.File.Exists(sPathFatt) Then
                    If (curStatoFattEle.UrlDocumento & "").Trim <> "" Then
                        sPathFatt = (curStatoFattEle.UrlDocumento & "").Trim
                    Else
                        Throw New Exception("er_NoPath_" & curStatoFattEle.KDoc)
                    End If

                    If Not IO.File.Exists(sPathFatt) Then
                        Throw New Exception("er_NoPath_" & sPathFatt)
                    End If
                End If
            Else
                If (curStatoFattEle.UrlDocumento & "").Trim <> "" Then
                    sPathFatt = (curStatoFattEle.UrlDocumento & "").Trim
                Else
                    Throw New Exception("er_NoPath_" & curStatoFattEle.Chiave)
                End If

                If Not IO.File.Exists(sPathFatt) Then
                    Throw New Exception("er_NoPath_" & sPathFatt)
                End If
            End If

            Dim CreaXmlSemplificato As Boolean = False
            ' The mime type comes from the archived document record; for the simplified view it is
            ' overridden with "html" further down.
            Dim sMime As String = curDoc.Mime

            If (Request("azione") & "").Trim = "xmlsemplificato" Then
                Dim sPathXsl As String = Server.MapPath("FogliDiStile")
                If curElemento.AttributiFinanziari.PaPr = PWKernel.FunzioniElementi.PaPr.Pr Then
                    sPathXsl = sPathXsl & "\AssoSoftware.xsl"
                    sMime = sMime & ":pr"
                ElseIf curElemento.AttributiFinanziari.PaPr = PWKernel.FunzioniElementi.PaPr.Pa Then
                    sPathXsl = sPathXsl & "\AssoSoftware.xsl"
                    sMime = sMime & ":pa"
                End If

                sMime = "html"
                CreaXmlSemplificato = True

                Dim aXslT As New Xsl.XslCompiledTransform
                If (sPathXsl & "").Trim <> "" AndAlso IO.File.Exists(sPathXsl) Then
                    ' The naming and the replacement rule are the same as in AnteprimaXmlFattura,
                    ' with the document base name used instead of the report key.
                    Dim sHtmlPathXml As String = IO.Path.GetFullPath(Utility.CreatePath(TelnoVan.TelnoVan.TypePath.DefaultPhysicalPathTemp, "GENERIC", "", "", 0, "") & "\" & sNomeFile & "_AS.html")
                    aXslT.Load(sPathXsl)
                    aXslT.Transform(sPathFatt, sHtmlPathXml)
                    If (sHtmlPathXml & "").Trim <> "" AndAlso IO.File.Exists(sHtmlPathXml) Then
                        sPathFatt = (sHtmlPathXml & "").Trim
                    End If
                End If
                aXslT = Nothing
            End If

            ' As in AnteprimaXmlFattura, the path is encrypted and passed to fileviewer.aspx
            ' through an injected window.open script.
            sPathFatt = Utility.CryptData((sPathFatt & "").Trim)
            If (sPathFatt & "").Trim <> "" Then
                Dim SctFattEle As New HtmlControls.HtmlGenericControl("SCRIPT")
                Dim Parameters As String = "file=" & sPathFatt
                Parameters &= "&mime=" & sMime
                If CreaXmlSemplificato Then
                    Parameters &= "&contenttype=text"
                End If
                SctFattEle.InnerHtml = "window.open('fileviewer.aspx?" & Parameters & "');"
                Me.Controls.Add(SctFattEle)
            End If
            ' This commit follows reads only, since no step in this method writes.
            myTrans.Commit()
            myConn.Close()
        Catch ex As Exception
            If myTrans IsNot Nothing Then
                myTrans.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If myConn.State <> ConnectionState.Closed Then myConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Entry point that picks how to show an invoice. It validates chiavefattura, applies the
    ''' virtual stamp through the connectionless overload when kfattbollo lists the invoice, and
    ''' then dispatches by state. The called methods read the same request values again themselves.
    ''' </summary>
    Private Sub XmlSemplificato()
        Try
            Dim iChiaveFattura As Integer

            If Not (Integer.TryParse((Request("chiavefattura") & "").Trim(), iChiaveFattura) AndAlso iChiaveFattura > 0) Then
                Throw New Exception("er_ChiaveFattura_" & (Request("chiavefattura") & "").Trim)
            End If

            If ("," & (Request("kfattbollo") & "").Trim & ",").Contains("," & iChiaveFattura & ",") Then
                If Not FunzioniFattureVendita.ApplicaBolloVirtuale(iChiaveFattura, True) Then
                    Throw New Exception("er_ApplicaBolloVirtuale_" & iChiaveFattura)
                End If
            End If

            Dim curFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(iChiaveFattura)
            If curFattura.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaVendita_" & iChiaveFattura)
            End If

            ' An invoice whose e-invoicing state is DocumentoNonConsegnato or NondaInviare has no
            ' final sent document, so its XML is regenerated; any other state shows the archived
            ' copy.
            If curFattura.StatoFattElettronica = PWKernel.FunzioniFattureVendita.StatoFatturazioneElettronica.DocumentoNonConsegnato OrElse curFattura.StatoFattElettronica = PWKernel.FunzioniFattureVendita.StatoFatturazioneElettronica.NondaInviare Then
                AnteprimaXmlFattura()
            Else
                DocArchiviatoXmlFattura()
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Excludes an invoice from e-invoicing by setting its header state to AnnullamentoDocumento.
    ''' IncludiFattEle undoes this by restoring the last state from the history.
    ''' </summary>
    Private Sub EscludiFattEle()
        Dim myConn As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try
            myConn.ConnectionString = Login.DBAziendaString
            myConn.Open()
            myTrans = myConn.BeginTransaction


            Dim iChiaveFattura As Integer

            If Not (Integer.TryParse(((Request("chiavefattura") & "").Trim), iChiaveFattura) AndAlso iChiaveFattura > 0) Then
                Throw New Exception("er_ChiaveFattura_" & (Request("chiavefattura") & "").Trim)
            End If

            Dim curFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(myConn, myTrans, iChiaveFattura)
            If curFattura.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaVendita_" & iChiaveFattura)
            End If

            If Not FunzioniFattureVendita.AggiornaStatoTestata(myConn, myTrans, curFattura.Chiave, PWKernel.FunzioniFattureVendita.StatoFatturazioneElettronica.AnnullamentoDocumento) Then
                Throw New Exception("er_AggiornaStatoTestata_Escludi_" & curFattura.Chiave)
            End If

            myTrans.Commit()
            myConn.Close()

            ' The invoice page is reached with "ok_escludifattele" only after the commit; a
            ' failure anywhere rolls back and goes there with "er_escludifattele" instead.
            VaiSchedaFattura("ok_escludifattele")
        Catch ex As Exception
            If myTrans IsNot Nothing Then
                myTrans.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFattura("er_escludifattele")
        Finally
            If myConn.State <> ConnectionState.Closed Then myConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Re-includes an invoice by copying its last recorded e-invoice state back onto the header,
    ''' which overwrites the AnnullamentoDocumento set by EscludiFattEle.
    ''' </summary>
    Private Sub IncludiFattEle()
        Dim myConn As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try
            myConn.ConnectionString = Login.DBAziendaString
            myConn.Open()
            myTrans = myConn.BeginTransaction

            Dim iChiaveFattura As Integer

            If Not (Integer.TryParse(((Request("chiavefattura") & "").Trim), iChiaveFattura) AndAlso iChiaveFattura > 0) Then
                Throw New Exception("er_ChiaveFattura_" & (Request("chiavefattura") & "").Trim)
            End If

            Dim curFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(myConn, myTrans, iChiaveFattura)
            If curFattura.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaVendita_" & iChiaveFattura)
            End If

            Dim IStatoFatt As PWKernel.FunzioniFattureVendita.StatoFatturazioneElettronica = FunzioniFattureVendita.RecuperaUltimoStatoFattEle(myConn, myTrans, iChiaveFattura)
            ' RecuperaUltimoStatoFattEle signals a failed lookup with -1, and that case is turned
            ' into an exception before the header is touched.
            If IStatoFatt = -1 Then
                Throw New Exception("er_RecuperaUltimoStatoFattEle_" & iChiaveFattura)
            End If

            If Not FunzioniFattureVendita.AggiornaStatoTestata(myConn, myTrans, curFattura.Chiave, IStatoFatt) Then
                Throw New Exception("er_AggiornaStatoTestata_Includi_" & curFattura.Chiave)
            End If

            myTrans.Commit()
            myConn.Close()

            ' As in EscludiFattEle, the ok or er code is passed to VaiSchedaFattura depending on
            ' whether the transaction was committed.
            VaiSchedaFattura("ok_includifattele")
        Catch ex As Exception
            If myTrans IsNot Nothing Then
                myTrans.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFattura("er_includifattele")
        Finally
            If myConn.State <> ConnectionState.Closed Then myConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the zip window, 600 by 250 pixels, inside the container named by the container2
    ''' request value. The connection is opened only so GeneraWindowZip_Tabella can fill the window,
    ''' and no transaction is used because nothing is written.
    ''' </summary>
    Private Sub GeneraWindowZip()
        Dim myConn As New OdbcConnection
        Try
            myConn.ConnectionString = Login.DBAziendaString
            myConn.Open()
            Dim wnd As New WebWindow.WebWindow(Login, "windowzip", True, Request("container2"))
            ' The title is the localized text for "generazip" when the Language dictionary has it;
            ' otherwise it is the key itself.
            If Language.ContainsKey("generazip") Then
                wnd.Title = Language.Item("generazip")
            Else
                wnd.Title = "generazip"
            End If
            wnd.Width = 600
            wnd.Height = 250

            GeneraWindowZip_Tabella(wnd, myConn)

            ' The ids in this close script must match those given to the two KeyboardManager
            ' instances below ("windowzip" and "toolwindowzip"), so that closing the window turns
            ' off their key handling.
            wnd.OnCloseWindow = "DeActivateActionKeyList('windowzip');DeActivateFunctionKeyList('toolwindowzip');"
            Controls.Add(wnd)

            Dim kbList As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListAction), "windowzip")
            Controls.Add(kbList)

            Dim kbListTool As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction), "toolwindowzip")
            Controls.Add(kbListTool)

            ' Two empty DIVs with ids Container4 and Container5 are added; the same variable is
            ' reused, and each control keeps the ID it was given before the variable is
            ' reassigned.
            Dim Container4 As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Controls.Add(Container4)

            Container4 = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container4.ID = "Container5"
            Controls.Add(Container4)

            myConn.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If myConn.State <> ConnectionState.Closed Then myConn.Close()
        End Try
    End Sub

End Class
