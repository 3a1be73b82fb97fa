' Builds the parameters and data for three printouts rendered through the shared Report object: a
' transport delivery note filled from a data table, and product and asset labels filled only from
' parameters. Each generator appends to the class-wide ListaParam list, reads settings from
' ListaParametri or ListaFunzioni, then hands the list to LoadParamsToReport, clears the report's
' data sources and refreshes it. The label generators parse an XML string passed under
' "parametristampa" into name/value pairs and may build a QR payload from a default value stored
' in the report definition file. They then draw that payload into a temp image and pass the
' image's path. Failures are logged with the current user and signalled by returning False.
Imports Microsoft.Reporting.WebForms
Imports System.IO
Imports TelnoVan.TelnoVan
Imports System.Xml

Partial Public Class PWReport

#Region "DDT Vendita"

    ''' <summary>
    ''' Prepares the delivery note report for the document key ChiaveDoc and returns True once the
    ''' dataset is bound and the report refreshed. Any exception outside the inner parameter-loading
    ''' block is logged and turns the result into False.
    ''' </summary>
    Private Function GeneraPDF_DDTTrasporto(ChiaveDoc As Integer) As Boolean
        Try
            Dim NumDecimali As Integer = 2
            ' The decimal count starts at 2, and a non-blank setting replaces it. Text that is not
            ' an integer makes Integer.Parse throw, so the whole method returns False.
            If ListaParametri.ContainsKey("NUMERODECIMALI") AndAlso (ListaParametri("NUMERODECIMALI") & "").Trim <> "" Then
                NumDecimali = Integer.Parse(ListaParametri("NUMERODECIMALI"))
            End If
            ' The ListaFunzioni entry is read second and so overrides the parameter entry: with
            ' ListaParametri "3" and ListaFunzioni "4" the report gets 4.
            If ListaFunzioni.ContainsKey("NUMERODECIMALI") AndAlso (ListaFunzioni("NUMERODECIMALI") & "").Trim <> "" Then
                NumDecimali = Integer.Parse(ListaFunzioni("NUMERODECIMALI"))
            End If
            Dim UsaDescrizioneBrevi As Boolean = False
            If ListaParametri.ContainsKey("USADESCRIZIONEBREVI") AndAlso (ListaParametri("USADESCRIZIONEBREVI") & "").Trim <> "" Then
                ' Boolean.Parse accepts only text such as "True" or "False" in any letter case.
                ' Other non-blank text throws and ends the method with False.
                UsaDescrizioneBrevi = Boolean.Parse(ListaParametri("USADESCRIZIONEBREVI"))
            End If
            ' The integer and boolean values are handed to ReportParameter, which takes text
            ' values. They reach the report as their string forms.
            ListaParam.Add(New ReportParameter("NumDecimali", NumDecimali))
            Dim LogoPath As String = GetCompanyLogoPath()
            ListaParam.Add(New ReportParameter("Logo", (LogoPath & "").Trim))
            ListaParam.Add(New ReportParameter("UtilizzaDescBrevi", UsaDescrizioneBrevi))
            ' These pass the values of the GETDDTTR_TipoRiga members to the report, so report
            ' expressions can compare each row's type against them without hard-coding the codes.
            ListaParam.Add(New ReportParameter("TipoRiga_Desc", GETDDTTR_TipoRiga.Descrizione))
            ListaParam.Add(New ReportParameter("TipoRiga_Class", GETDDTTR_TipoRiga.Classificazione))
            ListaParam.Add(New ReportParameter("TipoRiga_ClassLib", GETDDTTR_TipoRiga.ClassificazioneLibera))
            ListaParam.Add(New ReportParameter("TipoRiga_SoloVal", GETDDTTR_TipoRiga.SoloValore))
            ListaParam.Add(New ReportParameter("TipoRiga_SoloValLib", GETDDTTR_TipoRiga.SoloValoreLibero))

            ' A failure while loading parameters is only logged. The data source is still bound
            ' and the method can still return True.
            Try
                LoadParamsToReport(Report, Language, ListaParam)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
            End Try
            ' Clearing first leaves exactly one source. Its name "DataSet1" must match the dataset
            ' name declared in the report definition for the rows to appear.
            Report.DataSources.Clear()
            Report.DataSources.Add(New ReportDataSource("DataSet1", TableBuilder.CreateDataTable_DDTTrasporto(ChiaveDoc)))
            Report.Refresh()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Etichette"

    ''' <summary>
    ''' Prepares a product label from the values in HashFiltriAgg and returns True when the report
    ''' is refreshed. ChiaveDoc is not read here, and no data source is bound, so the label is
    ''' driven only by parameters.
    ''' </summary>
    Private Function GeneraPDF_EtichettaProdotto(ChiaveDoc As Integer, HashFiltriAgg As Hashtable) As Boolean
        Try
            Dim NumDecimali As Integer = 2
            ' The value is assigned straight from the dictionary text with a late-bound conversion
            ' to Integer. Non-numeric text throws and the method returns False.
            If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso ListaParametri("NUMERODECIMALIQUANTITA").Trim <> "" Then
                NumDecimali = ListaParametri("NUMERODECIMALIQUANTITA")
            End If
            Dim LogoPath As String = GetCompanyLogoPath()
            ListaParam.Add(New ReportParameter("Logo", (LogoPath & "").Trim))
            ' HashDati collects element-name to text pairs from the print XML. Its default
            ' comparer is case-sensitive, so the lookups below need the upper-case names exactly.
            Dim HashDati As New Hashtable
            Dim StrXml As String = ""
            Dim xDocXML As New XmlDocument
            ' Without a "parametristampa" entry, or with blank XML, none of the label values or
            ' the QR image are produced. Only the logo parameter is sent.
            If HashFiltriAgg.ContainsKey("parametristampa") Then
                StrXml = HashFiltriAgg.Item("parametristampa")
            End If
            If (StrXml & "").Trim <> "" Then
                xDocXML.LoadXml(StrXml)
                'Estraggo i parametri dall'XML
                Dim SingoloParam As String = ""
                Dim ValoreParam As String = ""
                Dim rdr As New XmlNodeReader(xDocXML)
                ' A flat walk of the XML nodes. An element start records its name, text records
                ' its value, and an element end stores the pair when both are non-blank, then
                ' resets both. With <P><PRODOTTO>A1</PRODOTTO></P>, PRODOTTO maps to A1 and the
                ' closing P adds nothing because both were already reset.
                While rdr.Read()
                    Select Case rdr.NodeType
                        Case XmlNodeType.Element
                            SingoloParam = rdr.Name
                        Case XmlNodeType.Text
                            ValoreParam = rdr.Value
                        Case XmlNodeType.EndElement
                            ' Hashtable.Add throws on a repeated name. Two elements with the same
                            ' name and non-blank text therefore make the method log the error and
                            ' return False.
                            If (SingoloParam & "").Trim <> "" AndAlso (ValoreParam & "").Trim <> "" Then
                                HashDati.Add(SingoloParam, ValoreParam)
                            End If
                            SingoloParam = "" : ValoreParam = ""
                    End Select
                End While
                Dim ProdVend As String = "" : Dim DescProd As String = "" : Dim Lotto As String = "" : Dim LottoEst As String = ""
                Dim IMB As String = "" : Dim CodBarre As String = "" : Dim Altezza As Decimal = 0 : Dim Lunghezza As Decimal = 0
                Dim Peso As Decimal = 0 : Dim Qta As Decimal = 0 : Dim Seriale As Integer = 0 : Dim DescLibera As String = ""
                Dim NumOrdine As String = ""
                Dim Turno As String = ""
                Dim Spessore As String = ""
                Dim QtaOrdineProd As Decimal = 0
                Dim QtaProdotta As Decimal = 0
                Dim Referenza As String = ""
                Dim Colore As String = ""
                Dim DescColore As String = ""
                Dim Lineato As String = ""
                Dim StampaEarthorn As Boolean = False
                Dim TipoEtichetta As String = ""
                ' Each value defaults to empty text or zero when its element is missing. The
                ' numeric and boolean fields are filled by late-bound conversion from text, so
                ' text that cannot be converted throws and ends the method with False.
                If HashDati.ContainsKey("PRODOTTO") Then
                    ProdVend = HashDati.Item("PRODOTTO")
                End If
                If HashDati.ContainsKey("DESCPROD") Then
                    DescProd = HashDati.Item("DESCPROD")
                End If
                If HashDati.ContainsKey("BATCH") Then
                    Lotto = HashDati.Item("BATCH")
                End If
                If HashDati.ContainsKey("EXTBATCH") Then
                    LottoEst = HashDati.Item("EXTBATCH")
                End If
                If HashDati.ContainsKey("IMB") Then
                    IMB = HashDati.Item("IMB")
                End If
                If HashDati.ContainsKey("BARPROD") Then
                    CodBarre = HashDati.Item("BARPROD")
                End If
                If HashDati.ContainsKey("ALTEZZA") Then
                    Altezza = HashDati.Item("ALTEZZA")
                End If
                If HashDati.ContainsKey("LUNGHEZZA") Then
                    Lunghezza = HashDati.Item("LUNGHEZZA")
                End If
                If HashDati.ContainsKey("PESO") Then
                    Peso = HashDati.Item("PESO")
                End If
                If HashDati.ContainsKey("QTA") Then
                    Qta = HashDati.Item("QTA")
                End If
                If HashDati.ContainsKey("SERIALE") Then
                    Seriale = HashDati.Item("SERIALE")
                End If
                If HashDati.ContainsKey("DESCLIBERA") Then
                    DescLibera = HashDati.Item("DESCLIBERA")
                End If
                If HashDati.ContainsKey("NUMEROORDINE") Then
                    NumOrdine = HashDati.Item("NUMEROORDINE")
                End If
                If HashDati.ContainsKey("TURNO") Then
                    Turno = HashDati.Item("TURNO")
                End If
                If HashDati.ContainsKey("SPESSORE") Then
                    Spessore = HashDati.Item("SPESSORE")
                End If
                If HashDati.ContainsKey("QUANTITAORDINE") Then
                    QtaOrdineProd = HashDati.Item("QUANTITAORDINE")
                End If
                If HashDati.ContainsKey("QUANTITAPRODOTTA") Then
                    QtaProdotta = HashDati.Item("QUANTITAPRODOTTA")
                End If
                If HashDati.ContainsKey("RFPROD") Then
                    Referenza = HashDati.Item("RFPROD")
                End If
                If HashDati.ContainsKey("COLORE") Then
                    Colore = HashDati.Item("COLORE")
                End If
                If HashDati.ContainsKey("DESCCOLORE") Then
                    DescColore = HashDati.Item("DESCCOLORE")
                End If
                If HashDati.ContainsKey("LINEATO") Then
                    Lineato = HashDati.Item("LINEATO")
                End If
                ' The EARTHORN text must convert to Boolean, for example "True" or "False".
                ' Otherwise the conversion throws.
                If HashDati.ContainsKey("EARTHORN") Then
                    StampaEarthorn = HashDati.Item("EARTHORN")
                End If
                ' The label-type value selects an image file in the TipoEtichette folder under the
                ' generic images path. TIPOETICHETTA=2 looks for TipoEtichette\TIPO2.png. When the
                ' file does not exist, the parameter stays empty.
                If HashDati.ContainsKey("TIPOETICHETTA") Then
                    Dim PathTipoEtichettaPNG As String = (Utility.CreatePath(TypePath.Images, "GENERIC", "", "", 0, "") & "").Trim & "TipoEtichette\TIPO" & HashDati.Item("TIPOETICHETTA") & ".png"
                    If File.Exists(PathTipoEtichettaPNG) Then
                        TipoEtichetta = PathTipoEtichettaPNG
                    End If
                End If
                ' Every parameter is added whenever the XML was present, so missing elements reach
                ' the report as empty text or 0 rather than being omitted.
                ListaParam.Add(New ReportParameter("CodiceProdotto", ProdVend))
                ListaParam.Add(New ReportParameter("DescrizioneProdotto", DescProd))
                ListaParam.Add(New ReportParameter("Lotto", Lotto))
                ListaParam.Add(New ReportParameter("LottoEsterno", LottoEst))
                ListaParam.Add(New ReportParameter("DescImb", IMB))
                ListaParam.Add(New ReportParameter("Barcode", CodBarre))
                ListaParam.Add(New ReportParameter("Altezza", Altezza))
                ListaParam.Add(New ReportParameter("Lunghezza", Lunghezza))
                ListaParam.Add(New ReportParameter("Peso", Peso))
                ListaParam.Add(New ReportParameter("QuantitaOrdine", Qta))
                ListaParam.Add(New ReportParameter("Seriale", Seriale))
                ListaParam.Add(New ReportParameter("DescLibera", DescLibera))
                ListaParam.Add(New ReportParameter("NumeroOrdine", NumOrdine))
                ListaParam.Add(New ReportParameter("Turno", Turno))
                ListaParam.Add(New ReportParameter("Spessore", Spessore))
                ListaParam.Add(New ReportParameter("QuantitaOrdineProduzione", QtaOrdineProd))
                ListaParam.Add(New ReportParameter("QauntitaProdotta", QtaProdotta))
                ListaParam.Add(New ReportParameter("TipoEtichetta", TipoEtichetta))
                ListaParam.Add(New ReportParameter("CodiceReferenza", Referenza))
                ListaParam.Add(New ReportParameter("Colore", Colore))
                ListaParam.Add(New ReportParameter("DescrizioneColore", DescColore))
                ListaParam.Add(New ReportParameter("Lineato", Lineato))
                ListaParam.Add(New ReportParameter("StampaEarthorn", StampaEarthorn))

                'Eventuale gestione del QR Code
                For Each rp As ReportParameterInfo In Report.GetParameters
                    ' Only reports that declare a parameter named QRLinkMobProd build the QR
                    ' payload from that parameter's default value. Otherwise the QR carries the
                    ' BARPROD text unchanged.
                    If rp.Name = "QRLinkMobProd" Then
                        Dim LinkQR As String = ""
                        ' The default is read from the report definition file on disk. If
                        ' ReportPath does not point to an existing file, LinkQR stays blank and
                        ' the barcode text is kept.
                        Dim PathReport As String = Report.ReportPath
                        If System.IO.File.Exists(PathReport) Then
                            Dim navigator As System.Xml.XPath.XPathNavigator = Utility.CreaNavigatorXML(PathReport)
                            If navigator Is Nothing Then
                                Throw New Exception("er_CreaNavigatorXML_" & PathReport)
                            End If
                            Dim Contenuto As String = ""
                            ' Only the first node returned for the root selection is used. Its
                            ' inner XML is the whole definition, which is reloaded below as an
                            ' XmlDocument.
                            For Each nav As System.Xml.XPath.XPathNavigator In navigator.Select("/")
                                Contenuto = nav.InnerXml
                                Exit For
                            Next
                            Dim xDoc As New System.Xml.XmlDocument
                            xDoc.LoadXml(Contenuto)
                            Dim nsmgr As New XmlNamespaceManager(xDoc.NameTable)
                            ' Report definitions put their elements in a default namespace.
                            ' Binding that namespace, taken from the document's first node, to the
                            ' prefix "mng" lets the XPath below match those elements.
                            nsmgr.AddNamespace("mng", xDoc.FirstChild.NamespaceURI)
                            ' Each stored value of the QRLinkMobProd default is tried in document
                            ' order.
                            For Each xNode As XmlNode In xDoc.DocumentElement.SelectNodes("//mng:ReportParameter[@Name='" & rp.Name & "']/mng:DefaultValue/mng:Values/mng:Value", nsmgr)
                                ' The default is stored as an expression such as
                                ' ="abc%CODICEPRODOTTO%". With PRODOTTO=A1 it becomes abcA1 once
                                ' the "=" and the surrounding quotes are stripped. Any &amp; left
                                ' in the text becomes &.
                                LinkQR = (xNode.InnerText & "").Trim.Replace("%CODICEPRODOTTO%", ProdVend).Replace("&amp;", "&")
                                ' TrimStart and TrimEnd remove every repeated copy of the
                                ' character, so "==x" becomes x. Each check trims whitespace again
                                ' before testing.
                                If (LinkQR & "").Trim.StartsWith("=") Then
                                    LinkQR = (LinkQR & "").Trim.TrimStart("="c)
                                End If
                                If (LinkQR & "").Trim.StartsWith("""") Then
                                    LinkQR = (LinkQR & "").Trim.TrimStart(""""c)
                                End If
                                If (LinkQR & "").Trim.EndsWith("""") Then
                                    LinkQR = (LinkQR & "").Trim.TrimEnd(""""c)
                                End If
                                ' The first value that is still non-blank after cleaning wins, and
                                ' any later values are ignored.
                                If (LinkQR & "").Trim <> "" Then
                                    Exit For
                                End If
                            Next
                        End If
                        ' A non-blank link replaces the barcode text as the QR payload. A blank
                        ' result keeps the BARPROD value, which may itself be empty.
                        If (LinkQR & "").Trim <> "" Then
                            CodBarre = (LinkQR & "").Trim
                        End If
                        Exit For
                    End If
                Next

                ' The QR is drawn from CodBarre whatever its source, including when it is empty.
                ' The bytes are written to a new file in the temp folder.
                Dim QRCodeObj As New OnBarcode.Barcode.QRCode
                QRCodeObj.Data = CodBarre
                Dim QrImage As Byte() = QRCodeObj.drawBarcodeAsBytes()
                ' The file name carries the time and a unique suffix, so every label drawn gets
                ' its own path, even within the same second.
                Dim PathImmagineQr As String = Utility.CreatePath(TypePath.Temp, "GENERIC", "", "", 0, "") & "QRCode_" & DateTime.Now.ToString("yyyyMMddHHmmss") & "_" & Guid.NewGuid().ToString("N") & ".jpg"
                ' FileMode.Create overwrites any existing file at the path. Closing before the
                ' path is passed on releases the handle so the renderer can read the image.
                Dim ImmagineQr As New System.IO.FileStream(PathImmagineQr, FileMode.Create)
                ImmagineQr.Write(QrImage, 0, QrImage.Length)
                ImmagineQr.Close()
                ImmagineQr.Dispose()
                ' A second Barcode parameter, now holding the image file path, is appended after
                ' the text one added earlier.
                ListaParam.Add(New ReportParameter("Barcode", PathImmagineQr))
            End If

            ' As in the delivery note, a parameter-loading error is logged and the method still
            ' refreshes and returns True.
            Try
                LoadParamsToReport(Report, Language, ListaParam)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
            End Try
            ' Clearing removes any data source left on the shared Report, so the label renders
            ' only from parameters.
            Report.DataSources.Clear()
            Report.Refresh()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Prepares an asset label and follows the same order as the product label: logo, XML parsing
    ''' into HashDati, fixed parameters, optional QR link from the report definition, QR image, then
    ''' load and refresh. Unlike the product label, it reads only product, description, packaging,
    ''' barcode and company values. Its QR link template uses company and barcode placeholders.
    ''' </summary>
    Private Function GeneraPDF_EtichettaCespite(ChiaveDoc As Integer, HashFiltriAgg As Hashtable) As Boolean
        Try
            Dim NumDecimali As Integer = 2
            If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso ListaParametri("NUMERODECIMALIQUANTITA").Trim <> "" Then
                NumDecimali = ListaParametri("NUMERODECIMALIQUANTITA")
            End If
            Dim LogoPath As String = GetCompanyLogoPath()
            ListaParam.Add(New ReportParameter("Logo", (LogoPath & "").Trim))
            Dim HashDati As New Hashtable
            Dim StrXml As String = ""
            Dim xDocXML As New XmlDocument
            ' The same "parametristampa" entry is used. When it is missing or blank, only the logo
            ' parameter reaches the report.
            If HashFiltriAgg.ContainsKey("parametristampa") Then
                StrXml = HashFiltriAgg.Item("parametristampa")
            End If
            If (StrXml & "").Trim <> "" Then
                xDocXML.LoadXml(StrXml)
                'Estraggo i parametri dall'XML
                Dim SingoloParam As String = ""
                Dim ValoreParam As String = ""
                Dim rdr As New XmlNodeReader(xDocXML)
                ' Same flat name/value walk as the product label. A repeated element name with
                ' text makes Hashtable.Add throw and the method return False.
                While rdr.Read()
                    Select Case rdr.NodeType
                        Case XmlNodeType.Element
                            SingoloParam = rdr.Name
                        Case XmlNodeType.Text
                            ValoreParam = rdr.Value
                        Case XmlNodeType.EndElement
                            If (SingoloParam & "").Trim <> "" AndAlso (ValoreParam & "").Trim <> "" Then
                                HashDati.Add(SingoloParam, ValoreParam)
                            End If
                            SingoloParam = "" : ValoreParam = ""
                    End Select
                End While
                ' IMB is read from the XML but is not among the parameters sent to the report
                ' below.
                Dim ProdVend As String = "" : Dim DescProd As String = ""
                Dim IMB As String = "" : Dim CodBarre As String = "" : Dim Azienda As String = ""
                If HashDati.ContainsKey("PRODOTTO") Then
                    ProdVend = HashDati.Item("PRODOTTO")
                End If
                If HashDati.ContainsKey("DESCPROD") Then
                    DescProd = HashDati.Item("DESCPROD")
                End If
                If HashDati.ContainsKey("IMB") Then
                    IMB = HashDati.Item("IMB")
                End If
                If HashDati.ContainsKey("BARPROD") Then
                    CodBarre = HashDati.Item("BARPROD")
                End If
                If HashDati.ContainsKey("AZIENDA") Then
                    Azienda = HashDati.Item("AZIENDA")
                End If
                ' The text barcode is sent here. The image path is appended later under the same
                ' name once the QR file is written.
                ListaParam.Add(New ReportParameter("CodiceProdotto", ProdVend))
                ListaParam.Add(New ReportParameter("DescrizioneProdotto", DescProd))
                ListaParam.Add(New ReportParameter("Barcode", CodBarre))
                ListaParam.Add(New ReportParameter("Azienda", Azienda))

                'Eventuale gestione del QR Code
                For Each rp As ReportParameterInfo In Report.GetParameters
                    ' For reports declaring QRLinkMobProd, the stored default acts as a link
                    ' template filled from the login and the barcode.
                    If rp.Name = "QRLinkMobProd" Then
                        Dim LinkQR As String = ""
                        Dim PathReport As String = Report.ReportPath
                        If System.IO.File.Exists(PathReport) Then
                            Dim navigator As System.Xml.XPath.XPathNavigator = Utility.CreaNavigatorXML(PathReport)
                            If navigator Is Nothing Then
                                Throw New Exception("er_CreaNavigatorXML_" & PathReport)
                            End If
                            Dim Contenuto As String = ""
                            For Each nav As System.Xml.XPath.XPathNavigator In navigator.Select("/")
                                Contenuto = nav.InnerXml
                                Exit For
                            Next
                            Dim xDoc As New System.Xml.XmlDocument
                            xDoc.LoadXml(Contenuto)
                            Dim nsmgr As New XmlNamespaceManager(xDoc.NameTable)
                            nsmgr.AddNamespace("mng", xDoc.FirstChild.NamespaceURI)
                            For Each xNode As XmlNode In xDoc.DocumentElement.SelectNodes("//mng:ReportParameter[@Name='" & rp.Name & "']/mng:DefaultValue/mng:Values/mng:Value", nsmgr)
                                ' %CODICEAZIENDA% becomes the current login's company code.
                                LinkQR = (xNode.InnerText & "").Trim.Replace("%CODICEAZIENDA%", Login.Azienda).Replace("&amp;", "&")
                                ' Spaces in the barcode are encoded as %20 before substitution.
                                ' With company 01 and barcode "AB 12",
                                ' ="x?a=%CODICEAZIENDA%&amp;b=%BARCODE%" ends as x?a=01&b=AB%2012
                                ' after the "=" and quotes are stripped.
                                LinkQR = LinkQR.Replace("%BARCODE%", CodBarre.Replace(" ", "%20")).Replace("&amp;", "&")
                                If (LinkQR & "").Trim.StartsWith("=") Then
                                    LinkQR = (LinkQR & "").Trim.TrimStart("="c)
                                End If
                                If (LinkQR & "").Trim.StartsWith("""") Then
                                    LinkQR = (LinkQR & "").Trim.TrimStart(""""c)
                                End If
                                If (LinkQR & "").Trim.EndsWith("""") Then
                                    LinkQR = (LinkQR & "").Trim.TrimEnd(""""c)
                                End If
                                ' The first value that is non-blank after cleaning is used, and
                                ' later stored values are skipped.
                                If (LinkQR & "").Trim <> "" Then
                                    Exit For
                                End If
                            Next
                        End If
                        ' A resolved link replaces the raw barcode as the QR payload. Otherwise
                        ' the BARPROD text, possibly empty, is encoded.
                        If (LinkQR & "").Trim <> "" Then
                            CodBarre = (LinkQR & "").Trim
                        End If
                        Exit For
                    End If
                Next

                ' The image is drawn and written exactly as for the product label.
                Dim QRCodeObj As New OnBarcode.Barcode.QRCode
                QRCodeObj.Data = CodBarre
                Dim QrImage As Byte() = QRCodeObj.drawBarcodeAsBytes()
                ' The same time-plus-unique-suffix file name applies here, so each label gets its
                ' own path.
                Dim PathImmagineQr As String = Utility.CreatePath(TypePath.Temp, "GENERIC", "", "", 0, "") & "QRCode_" & DateTime.Now.ToString("yyyyMMddHHmmss") & "_" & Guid.NewGuid().ToString("N") & ".jpg"
                Dim ImmagineQr As New System.IO.FileStream(PathImmagineQr, FileMode.Create)
                ImmagineQr.Write(QrImage, 0, QrImage.Length)
                ImmagineQr.Close()
                ImmagineQr.Dispose()
                ' The image path is appended after the text Barcode parameter added above.
                ListaParam.Add(New ReportParameter("Barcode", PathImmagineQr))
            End If

            Try
                LoadParamsToReport(Report, Language, ListaParam)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
            End Try
            ' No data source is added back, so the asset label is built from parameters alone.
            Report.DataSources.Clear()
            Report.Refresh()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
