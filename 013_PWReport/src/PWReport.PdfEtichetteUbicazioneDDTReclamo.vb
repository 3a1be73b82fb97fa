' Builds five kinds of printable label (storage location, delivery-note package, guest badge,
' complaint and packing list) on the class's shared Report viewer. Each method reads optional
' values from the HashFiltriAgg table, turns them into entries in the shared ListaParam list, and
' may generate barcode images as files or Base64 text. It then pushes all parameters with
' LoadParamsToReport, sets any data source and calls Report.Refresh, in that order. Every method
' logs any exception through Utility.LogRecord and reports success only as its Boolean result.
Imports System.IO
Imports System.Xml
Imports System.Data.Odbc
Imports Microsoft.Reporting.WebForms
Imports TelnoVan.Extensions

Partial Public Class PWReport

    ''' <summary>
    ''' Builds a warehouse location label from an XML string under the "parametristampa" key. It
    ''' splits the XML into named values, passes the five location parts as report parameters, and
    ''' writes a QR code image file whose path becomes the "Barcode" parameter. Returns False only
    ''' when an exception escapes the outer Try, for example malformed XML.
    ''' </summary>
    Private Function GeneraPDF_EtichettaUbicazione(ByVal ChiaveDoc As Integer, ByVal HashFiltriAgg As Hashtable) As Boolean
        Try
            Dim QDec As Integer = 2
            ' A non-blank value must convert to Integer. Text such as "abc" throws here, and the
            ' outer Catch then makes the whole label fail.
            If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso ListaParametri("NUMERODECIMALIQUANTITA").Trim() <> "" Then
                QDec = ListaParametri("NUMERODECIMALIQUANTITA")
            End If
            ' Appending "" before Trim turns a Nothing path into an empty string, so the "Logo"
            ' parameter never receives Nothing.
            Dim CompanyLogoPath As String = GetCompanyLogoPath()
            ListaParam.Add(New ReportParameter("Logo", (CompanyLogoPath & "").Trim()))

            'INFO UBICAZIONE
            Dim HashInfoUbicazione As New Hashtable
            Dim XmlInfoUbicazione As New XmlDocument
            Dim StrXmlInfoUbicazione = ""
            ' Without this key, or with blank XML, none of the Area…Posizione or Barcode
            ' parameters are added, and the report gets only the logo.
            If HashFiltriAgg.ContainsKey("parametristampa") Then
                StrXmlInfoUbicazione = HashFiltriAgg("parametristampa")
            End If
            If (StrXmlInfoUbicazione & "").Trim() <> "" Then
                XmlInfoUbicazione.LoadXml(StrXmlInfoUbicazione)
                Dim Nodo As String = ""
                Dim Valore As String = ""
                Dim Xml As XmlNodeReader = New XmlNodeReader(XmlInfoUbicazione)
                ' Keeps each element's last text and stores it when that element closes, so only
                ' leaf elements with text are kept. Example: <R><AREA>A</AREA></R> adds AREA="A".
                ' The closing </R> is skipped because Nodo was reset to "". Attributes are
                ' ignored.
                Do While Xml.Read()
                    Select Case Xml.NodeType
                        Case XmlNodeType.Element
                            Nodo = Xml.Name
                        Case XmlNodeType.Text
                            Valore = Xml.Value
                        Case XmlNodeType.EndElement
                            If (Nodo & "").Trim() <> "" AndAlso (Valore & "").Trim() <> "" Then
                                ' Hashtable.Add throws on a repeated element name. Two <AREA>
                                ' leaves therefore make the method return False instead of keeping
                                ' one value.
                                HashInfoUbicazione.Add(Nodo, Valore)
                            End If
                            Nodo = ""
                            Valore = ""
                    End Select
                Loop
                'Carica info specifiche ubicazione
                Dim Area As String = ""
                Dim Scaffale As String = ""
                Dim Colonna As String = ""
                Dim Altezza As String = ""
                Dim Posizione As String = ""
                ' Hashtable keys compare case-sensitively here, so the XML element names must be
                ' uppercase, exactly as written.
                If HashInfoUbicazione.ContainsKey("AREA") Then
                    Area = HashInfoUbicazione("AREA")
                End If
                If HashInfoUbicazione.ContainsKey("SCAFFALE") Then
                    Scaffale = HashInfoUbicazione("SCAFFALE")
                End If
                If HashInfoUbicazione.ContainsKey("COLONNA") Then
                    Colonna = HashInfoUbicazione("COLONNA")
                End If
                If HashInfoUbicazione.ContainsKey("ALTEZZA") Then
                    Altezza = HashInfoUbicazione("ALTEZZA")
                End If
                If HashInfoUbicazione.ContainsKey("POSIZIONE") Then
                    Posizione = HashInfoUbicazione("POSIZIONE")
                End If
                ListaParam.Add(New ReportParameter("Area", Area))
                ListaParam.Add(New ReportParameter("Scaffale", Scaffale))
                ListaParam.Add(New ReportParameter("Colonna", Colonna))
                ListaParam.Add(New ReportParameter("Altezza", Altezza))
                ListaParam.Add(New ReportParameter("Posizione", Posizione))

                'Crea QR Code
                Dim Ubicazione As String = Area & Scaffale & Colonna & Altezza & If((Posizione & "").Trim() <> "", Posizione, "")
                Dim QRCodeText As String = "(UB)" & Ubicazione
                Dim QRCode As New OnBarcode.Barcode.QRCode()
                QRCode.Data = QRCodeText
                Dim ImageBytes() As Byte = QRCode.drawBarcodeAsBytes()
                ' The name holds the location and a timestamp to the second. FileMode.Create
                ' overwrites a file that already has the same name.
                Dim ImagePath As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.DocumentiGenerati, "GENERIC", "", "", 0, "") & "QRCode_" & Ubicazione & "_" & DateTime.Now.ToString("yyyyMMddHHmmss") & ".jpg"
                Dim ImageStream = New IO.FileStream(ImagePath, IO.FileMode.Create)
                ImageStream.Write(ImageBytes, 0, ImageBytes.Length)
                ImageStream.Close()
                ImageStream.Dispose()
                ' The report receives the file path rather than the image bytes, so the file must
                ' still exist when the report renders.
                ListaParam.Add(New ReportParameter("Barcode", ImagePath))
            End If

            ' A failure while loading parameters is only logged, and the method still refreshes
            ' and returns True.
            Try
                LoadParamsToReport(Report, Language, ListaParam)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
            End Try
            ' This label binds no dataset, so any data source left on the shared Report is removed
            ' before rendering.
            Report.DataSources.Clear()
            Report.Refresh()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Builds a delivery-note package label. The header is loaded by ChiaveDoc, label fields come
    ''' from HashFiltriAgg, and NomeModello selects the carrier logo. It can add a Code 128 image as
    ''' Base64 text and a Data Matrix image file. The TestataDDT dataset is bound last, after the
    ''' parameters are loaded.
    ''' </summary>
    Private Function GeneraPDF_EtichettaDDT(ByVal ChiaveDoc As Integer, ByVal HashFiltriAgg As Hashtable, ByVal NomeModello As String) As Boolean
        Try
            Dim FunzioniDDT = New PWKernel.FunzioniDDTVendita(Login)
            ' The header is used only for the routing codes below. Its Chiave decides whether they
            ' are looked up.
            Dim TestataDDT = FunzioniDDT.RecuperaTestataDDTVendita(DBData, ChiaveDoc)

            'Dati ditta
            Dim QDec As Integer = 2
            If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso ListaParametri("NUMERODECIMALIQUANTITA").Trim() <> "" Then
                QDec = ListaParametri("NUMERODECIMALIQUANTITA")
            End If
            Dim CompanyLogoPath As String = GetCompanyLogoPath()
            ListaParam.Add(New ReportParameter("Logo", CompanyLogoPath.Trim()))

            'Dati etichetta
            Dim CodiceProdotto As String = ""
            Dim DescrizioneProdotto As String = ""
            Dim Quantita As Decimal = 0
            Dim Lotto As String = ""
            Dim ReferenzaCliente As String = ""
            Dim EdizioneTavola As String = ""
            Dim RiferimentiOrdine As String = ""
            Dim UM As String = ""
            Dim IDFornitore As String = ""
            Dim DatOra As String = ""
            Dim DataProduzione As String = ""
            Dim DataLotto As String = ""
            Dim Nota As String = ""
            Dim DataMatrix As String = ""
            Dim Code128 As String = ""
            Dim NrCollo As Integer = 0

            Dim LottoEsterno As String = ""

            If HashFiltriAgg.ContainsKey("PRODOTTO") Then
                CodiceProdotto = HashFiltriAgg("PRODOTTO")
            End If
            If HashFiltriAgg.ContainsKey("DESCPROD") Then
                DescrizioneProdotto = HashFiltriAgg("DESCPROD")
            End If
            ' Hashtable values are converted implicitly. A non-numeric QUANTITA or NRCOLLO throws,
            ' and the outer Catch returns False.
            If HashFiltriAgg.ContainsKey("QUANTITA") Then
                Quantita = HashFiltriAgg("QUANTITA")
            End If
            If HashFiltriAgg.ContainsKey("LOTTO") Then
                Lotto = HashFiltriAgg("LOTTO")
            End If

            If HashFiltriAgg.ContainsKey("LOTTOESTERNO") Then
                LottoEsterno = HashFiltriAgg("LOTTOESTERNO")
            End If

            If HashFiltriAgg.ContainsKey("REFERENZACLIENTE") Then
                ReferenzaCliente = HashFiltriAgg("REFERENZACLIENTE")
            End If
            If HashFiltriAgg.ContainsKey("EDIZIONETAVOLA") Then
                EdizioneTavola = HashFiltriAgg("EDIZIONETAVOLA")
            End If
            If HashFiltriAgg.ContainsKey("RIFERIMENTOORDINE") Then
                RiferimentiOrdine = HashFiltriAgg("RIFERIMENTOORDINE")
            End If
            If HashFiltriAgg.ContainsKey("UM") Then
                UM = HashFiltriAgg("UM")
            End If
            If HashFiltriAgg.ContainsKey("IDFORNITORE") Then
                IDFornitore = HashFiltriAgg("IDFORNITORE")
            End If
            If HashFiltriAgg.ContainsKey("DATALOTTO") Then
                DataLotto = HashFiltriAgg("DATALOTTO")
            End If
            If HashFiltriAgg.ContainsKey("NOTA") Then
                Nota = HashFiltriAgg("NOTA")
            End If
            If HashFiltriAgg.ContainsKey("DATAMATRIX") Then
                DataMatrix = HashFiltriAgg("DATAMATRIX")
            End If
            If HashFiltriAgg.ContainsKey("DATASTAMPA") Then
                DatOra = HashFiltriAgg("DATASTAMPA")
            End If
            If HashFiltriAgg.ContainsKey("CODE128") Then
                Code128 = HashFiltriAgg("CODE128")
            End If
            If HashFiltriAgg.ContainsKey("NRCOLLO") Then
                NrCollo = HashFiltriAgg("NRCOLLO")
            End If

            ' For this single company code, three fields are rewritten before use.
            ' ReferenzaCliente "X,B" sets EdizioneTavola to "B", RiferimentiOrdine "ORD/145"
            ' becomes "145", and UM is always "PCE". Values with no separator keep their previous
            ' content.
            If Login.Azienda = "NORSAFEN" Then
                If ReferenzaCliente.Split(",").Count > 1 Then
                    EdizioneTavola = ReferenzaCliente.Split(",")(1)
                End If
                If RiferimentiOrdine.Split("/").Count > 1 Then
                    RiferimentiOrdine = RiferimentiOrdine.Split("/")(1)
                End If
                UM = "PCE"
            End If

            'Carico i valori nei parametri del report
            'Dati nel Footer
            ListaParam.Add(New ReportParameter("CodiceProdotto", CodiceProdotto))
            ListaParam.Add(New ReportParameter("DescrizioneProdotto", DescrizioneProdotto))
            ' Quantita and NrCollo are numbers converted to text by the ReportParameter
            ' constructor, using the current culture's number format.
            ListaParam.Add(New ReportParameter("Quantita", Quantita))
            ListaParam.Add(New ReportParameter("Lotto", Lotto))
            ListaParam.Add(New ReportParameter("LottoEsterno", LottoEsterno))
            ListaParam.Add(New ReportParameter("ReferenzaCliente", ReferenzaCliente))
            ListaParam.Add(New ReportParameter("EdizioneTavola", EdizioneTavola))
            ListaParam.Add(New ReportParameter("RiferimentiOrdine", RiferimentiOrdine))
            ListaParam.Add(New ReportParameter("UM", UM))
            ListaParam.Add(New ReportParameter("IDFornitore", IDFornitore))
            ListaParam.Add(New ReportParameter("DataLotto", DataLotto))
            ListaParam.Add(New ReportParameter("Nota", Nota))
            ListaParam.Add(New ReportParameter("BarcodeText", DataMatrix))
            ListaParam.Add(New ReportParameter("DataStampa", DatOra))

            ListaParam.Add(New ReportParameter("Code128", Code128))
            ListaParam.Add(New ReportParameter("NrCollo", NrCollo))

            'Logo Vettore
            Dim CarrierLogoPath As String = GetCarrierLogoPath(NomeModello)
            ListaParam.Add(New ReportParameter("LogoVettore", CarrierLogoPath.Trim()))

            'Recupero codici linea
            Dim CodiceLinea As String = ""
            Dim CodiceZona As String = ""
            ' Routing codes are looked up only when a header with a positive key was found.
            ' Otherwise both parameters stay empty strings.
            If TestataDDT.Chiave > 0 Then
                FunzioniDDT.RecuperaCodiciInstradamentoSUSA(DBData, TestataDDT, CodiceLinea, CodiceZona)
            End If
            ListaParam.Add(New ReportParameter("CodiceLinea", CodiceLinea))
            ListaParam.Add(New ReportParameter("CodiceZona", CodiceZona))

            Dim Parametri As ReportParameterInfoCollection = Report.GetParameters
            ' GetParameters reads the template's declared parameters. The image is built only when
            ' this template declares "BarcodeImg" and there is Code 128 text, so templates without
            ' that parameter never receive it.
            If Parametri.Any(Function(P) P.Name = "BarcodeImg") AndAlso IsNotEmpty(Code128) Then
                'BARCODE 1D
                Dim Barcode As New OnBarcode.Barcode.Linear
                With Barcode
                    ' The barcode layout uses millimetre units set on the barcode object.
                    .Type = OnBarcode.Barcode.BarcodeType.CODE128
                    .Data = Code128
                    .UOM = OnBarcode.Barcode.UnitOfMeasure.MM
                    .BarcodeHeight = 3
                    .BarcodeWidth = 14.3
                    .X = 1
                    .Y = 90
                End With

                'Conversione in Base64
                Dim bitmap As System.Drawing.Bitmap = Barcode.drawBarcode()
                Dim content As Byte()
                Dim bmpString As String
                Using ms As New MemoryStream()
                    bitmap.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
                    ' In Visual Basic, New Byte(n) declares the upper bound, so the bound is
                    ' ms.Length - 1 and the array holds exactly the PNG bytes.
                    content = New Byte(ms.Length - 1) {}
                    ms.Seek(0, SeekOrigin.Begin)
                    ms.Read(content, 0, ms.Length)
                End Using
                bmpString = Convert.ToBase64String(content)
                ListaParam.Add(New ReportParameter("BarcodeImg", bmpString))
            End If


            ' This is a Data Matrix symbol. The same file path is passed both as "Barcode" and
            ' as "DataMatrix", so templates using either name find it. The file name has the
            ' timestamp and a unique suffix, so each label gets its own file.
            If IsNotEmpty(DataMatrix) Then

                'QR Code
                Dim QRCode As New OnBarcode.Barcode.DataMatrix
                QRCode.Data = DataMatrix
                Dim ImageBytes() As Byte = QRCode.drawBarcodeAsBytes()
                Dim ImagePath As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.DocumentiGenerati, "GENERIC", "", "", 0, "") & "QRCode_" & DateTime.Now.ToString("yyyyMMddHHmmss") & "_" & Guid.NewGuid().ToString("N") & ".jpg"
                Dim ImageStream = New IO.FileStream(ImagePath, IO.FileMode.Create)
                ImageStream.Write(ImageBytes, 0, ImageBytes.Length)
                ImageStream.Close()
                ImageStream.Dispose()
                ListaParam.Add(New ReportParameter("Barcode", ImagePath))
                ListaParam.Add(New ReportParameter("DataMatrix", ImagePath))
            End If

            Try
                LoadParamsToReport(Report, Language, ListaParam)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
            End Try
            Report.DataSources.Clear()
            ' The dataset name must match the name the template uses, "TestataDDT". It is built
            ' again from ChiaveDoc, separately from the header read above.
            Report.DataSources.Add(New ReportDataSource("TestataDDT", TableBuilder.CreateDataTable_DDTVendita(ChiaveDoc)))
            Report.Refresh()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a guest badge from the OSPITE and DITTA values. Date and entry time come from the
    ''' server clock when the badge is generated. No data source is bound.
    ''' </summary>
    Private Function GeneraPDF_EtichettaOspite(ByVal HashFiltriAgg As Hashtable) As Boolean
        Try
            Report.EnableHyperlinks = True
            Dim CompanyLogoPath As String = GetCompanyLogoPath()
            ListaParam.Add(New ReportParameter("Logo", (CompanyLogoPath & "").Trim()))

            Dim Nome As String = ""
            ' Uses fixed formats, day/month/year and a 24-hour clock, so the printed text does not
            ' depend on culture settings.
            Dim Data As String = DateTime.Now.ToString("dd/MM/yyyy")
            Dim OraIngresso As String = DateTime.Now.ToString("HH:mm:ss")
            Dim Ditta As String = ""

            If HashFiltriAgg.ContainsKey("OSPITE") Then
                Nome = HashFiltriAgg("OSPITE")
            End If
            If HashFiltriAgg.ContainsKey("DITTA") Then
                Ditta = HashFiltriAgg("DITTA")
            End If

            'Carico i valori nei parametri del report
            ListaParam.Add(New ReportParameter("Nome", Nome))
            ListaParam.Add(New ReportParameter("Data", Data))
            ListaParam.Add(New ReportParameter("OraIngresso", OraIngresso))
            ListaParam.Add(New ReportParameter("Ditta", Ditta))

            Try
                LoadParamsToReport(Report, Language, ListaParam)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
            End Try

            Report.Refresh()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds complaint labels, one row per entry in the InfoEtichette table passed under
    ''' "ETICHETTE". Each row gets its own QR code as Base64 text, and the table becomes the
    ''' "Etichette" dataset. Shared complaint fields go in as report parameters. Returns False if
    ''' the company record or the label table is missing.
    ''' </summary>
    Private Function GeneraPDF_EtichettaReclamo(ByRef DBSys As OdbcConnection, ByVal HashFiltriAgg As Hashtable) As Boolean
        Try
            Report.EnableHyperlinks = True
            Dim FunzReclami As New PWKernel.FunzioniReclami(Login, Nothing)
            Dim FP As New PWKernel.FunzioniProdotti(Login)
            Dim FunzQ As New PWKernel.FunzioniControlloQualita(Login)
            Dim FunzG As New PWKernel.FunzioniPegasoWeb(Login)

            'Logo aziendale
            Dim CompanyLogoPath As String = ""
            ' A company record with a blank code is treated as an error. The exception is caught
            ' below, so the method returns False.
            If (FunzG.RecuperaAzienda(DBSys, Login.Azienda).Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaAzienda_" & Login.Azienda)
            End If
            Dim PathImmagini As String = (Utility.CreatePath(TelnoVan.TelnoVan.TypePath.ImmaginiDocumenti, "GENERIC", "", "", 0, "") & "").Trim
            ' A complaint-specific logo in the document images folder wins, PNG before JPG. Only
            ' when neither exists does the general company logo apply.
            If File.Exists(PathImmagini & "LogoReclamo.png") Then
                CompanyLogoPath = PathImmagini & "LogoReclamo.png"
            ElseIf File.Exists(PathImmagini & "LogoReclamo.jpg") Then
                CompanyLogoPath = PathImmagini & "LogoReclamo.jpg"
            End If
            If (CompanyLogoPath & "").Trim = "" Then
                CompanyLogoPath = GetCompanyLogoPath()
            End If

            'Carico i valori nei parametri del report
            Dim ChiaveReclamo As Integer = 0
            Dim CodiceProdotto As String = ""
            Dim DescrizioneProdotto As String = ""
            Dim NumeroReclamo As String = ""
            Dim NumeroLotto As String = ""
            Dim Um As String = ""
            Dim RagioneCliente As String = ""
            Dim IndirizzoPartenza As String = ""
            Dim IndirizzoArrivo As String = ""
            Dim CodiceReferenza As String = ""
            Dim DescrizioneReferenza As String = ""
            Dim NotaMagazzino As String = ""

            Dim InfoEtichette As EtichReclamo.InfoEtichetteDataTable = Nothing

            ' The label table is required. Without it, no rows or QR codes could be produced, so
            ' the method fails here.
            If Not HashFiltriAgg.ContainsKey("ETICHETTE") Then
                Throw New Exception("Etichette non trovate!")
            Else
                InfoEtichette = HashFiltriAgg("ETICHETTE")
            End If

            ' Each remaining key is optional and defaults to empty or 0.
            If HashFiltriAgg.ContainsKey("CHIAVERECLAMO") Then
                ChiaveReclamo = HashFiltriAgg("CHIAVERECLAMO")
            End If
            If HashFiltriAgg.ContainsKey("CODICEPRODOTTO") Then
                CodiceProdotto = HashFiltriAgg("CODICEPRODOTTO")
            End If
            If HashFiltriAgg.ContainsKey("DESCRIZIONEPRODOTTO") Then
                DescrizioneProdotto = HashFiltriAgg("DESCRIZIONEPRODOTTO")
            End If
            If HashFiltriAgg.ContainsKey("NUMERORECLAMO") Then
                NumeroReclamo = HashFiltriAgg("NUMERORECLAMO")
            End If
            If HashFiltriAgg.ContainsKey("NUMEROLOTTO") Then
                NumeroLotto = HashFiltriAgg("NUMEROLOTTO")
            End If
            If HashFiltriAgg.ContainsKey("UM") Then
                Um = HashFiltriAgg("UM")
            End If
            If HashFiltriAgg.ContainsKey("RAGIONECLIENTE") Then
                RagioneCliente = HashFiltriAgg("RAGIONECLIENTE")
            End If
            If HashFiltriAgg.ContainsKey("INDIRIZZOPARTENZA") Then
                IndirizzoPartenza = HashFiltriAgg("INDIRIZZOPARTENZA")
            End If
            If HashFiltriAgg.ContainsKey("INDIRIZZOARRIVO") Then
                IndirizzoArrivo = HashFiltriAgg("INDIRIZZOARRIVO")
            End If
            If HashFiltriAgg.ContainsKey("CODICEREFERENZA") Then
                CodiceReferenza = HashFiltriAgg("CODICEREFERENZA")
            End If
            If HashFiltriAgg.ContainsKey("DESCRIZIONEREFERENZA") Then
                DescrizioneReferenza = HashFiltriAgg("DESCRIZIONEREFERENZA")
            End If
            If HashFiltriAgg.ContainsKey("NOTAMAGAZZINO") Then
                NotaMagazzino = HashFiltriAgg("NOTAMAGAZZINO")
            End If

            ' A blank lot becomes a single space, so both the "(10)" part of the QR text and the
            ' NumeroLotto parameter carry " " instead of "".
            If (NumeroLotto & "").Trim = "" Then NumeroLotto = " "

            ' Each QR code combines the shared fields with the row's quantity and serial, each
            ' after a bracketed tag. For example, product P1, lot L5, quantity 12.5, serial S9,
            ' company AZ and complaint R7 give "(240)P1(10)L5(30)12.5(99)S9(97)AZ(98)R7".
            For Each Etichetta As EtichReclamo.InfoEtichetteRow In InfoEtichette
                Dim QRCodeText = "(240)" & CodiceProdotto
                QRCodeText &= "(10)" & NumeroLotto
                ' "G" formatting follows the current culture, so a decimal comma is replaced by a
                ' dot. This way 12,5 is always encoded as 12.5.
                QRCodeText &= "(30)" & Etichetta.Quantita.ToString("G").Replace(",", ".")
                QRCodeText &= "(99)" & Etichetta.Seriale
                QRCodeText &= "(97)" & Login.Azienda
                QRCodeText &= "(98)" & NumeroReclamo

                'creo QRCode
                Dim QRCode As New OnBarcode.Barcode.QRCode
                QRCode.Data = QRCodeText
                Dim ImageBytes() As Byte = QRCode.drawBarcodeAsBytes()
                ' The image is stored in the row itself, so each label in the dataset carries its
                ' own QR code.
                Etichetta.QR = Convert.ToBase64String(ImageBytes)
            Next

            ' The rows are bound only after every QR column has been filled.
            Report.DataSources.Add(New ReportDataSource("Etichette", InfoEtichette))
            ListaParam.Add(New ReportParameter("Logo", CompanyLogoPath.Trim))
            ListaParam.Add(New ReportParameter("NumeroReclamo", NumeroReclamo))
            ListaParam.Add(New ReportParameter("NumeroLotto", NumeroLotto))
            ListaParam.Add(New ReportParameter("CodiceProdotto", CodiceProdotto))
            ListaParam.Add(New ReportParameter("DescrizioneProdotto", DescrizioneProdotto))
            ListaParam.Add(New ReportParameter("Um", Um))
            ListaParam.Add(New ReportParameter("RagioneCliente", RagioneCliente))
            ListaParam.Add(New ReportParameter("IndirizzoPartenza", IndirizzoPartenza))
            ListaParam.Add(New ReportParameter("IndirizzoArrivo", IndirizzoArrivo))
            ListaParam.Add(New ReportParameter("CodiceReferenza", CodiceReferenza))
            ListaParam.Add(New ReportParameter("DescrizioneReferenza", DescrizioneReferenza))
            ListaParam.Add(New ReportParameter("NotaMagazzino", NotaMagazzino))

            Try
                LoadParamsToReport(Report, Language, ListaParam)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
            End Try

            Report.Refresh()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a packing-list label showing the company logo, the pallet number and the box count
    ''' from HashFiltriAgg. No data source is bound.
    ''' </summary>
    Private Function GeneraPDF_EtichettaPackingList(ByRef DBSys As OdbcConnection, ByVal HashFiltriAgg As Hashtable) As Boolean
        Try
            Report.EnableHyperlinks = True 'serve x far diventare cliccabili gli hyperlinks

            Dim FunzVen As New PWKernel.FunzioniPegasoWeb(Login)

            'Carico i valori nei parametri del report
            Dim CompanyLogoPath = GetCompanyLogoPath()

            Dim NumeroPallet As Integer = 0
            Dim NumeroBox As Decimal = 0
            ' NUMEROPALLET must convert to Integer and NUMEROBOX to Decimal. A non-numeric value
            ' throws, and the method returns False.
            If HashFiltriAgg.ContainsKey("NUMEROPALLET") Then
                NumeroPallet = HashFiltriAgg("NUMEROPALLET")
            End If
            If HashFiltriAgg.ContainsKey("NUMEROBOX") Then
                NumeroBox = HashFiltriAgg("NUMEROBOX")
            End If

            ListaParam.Add(New ReportParameter("Logo", (CompanyLogoPath & "").Trim()))
            ListaParam.Add(New ReportParameter("NumeroPallet", NumeroPallet))
            ListaParam.Add(New ReportParameter("NumeroBox", NumeroBox))

            Try
                LoadParamsToReport(Report, Language, ListaParam)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
            End Try
            Report.Refresh()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
