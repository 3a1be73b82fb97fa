' Prepares report layouts for printing to PDF. Each GeneraPDF_ function adds its ReportParameter
' values to the shared ListaParam and pushes them to Report with LoadParamsToReport. Where data is
' needed, it then replaces Report's data sources with tables from TableBuilder and calls Refresh.
' Parameters must be in ListaParam before LoadParamsToReport runs, and a failure there is only
' logged. Any other exception is logged against Login.Utente, and the function returns False
' instead of raising. The five functions cover a complaint group label, a credentials sheet with a
' QR code, a signed work report, an asset list and a price list.
Imports TelnoVan.Extensions
Imports System.Data.Odbc
Imports Microsoft.Reporting.WebForms
Imports System.Text
Imports System.IO
Imports System.Drawing.Printing
Imports System.Drawing.Imaging
Imports OnBarcode.Barcode

Partial Public Class PWReport
#Region " Dichiarazioni "

#End Region

#Region " Funzioni Generali "
    ''' <summary>
    ''' Builds the label for the group of complaints that share one collective order. Starting from
    ''' one complaint key, it collects the parent complaint numbers of that order, a customer name,
    ''' the destination warehouse address and the fitting numbers. Returns False after logging if
    ''' the complaint or warehouse cannot be found, if no destination warehouse code is configured,
    ''' or if any step throws.
    ''' </summary>
    Private Function GeneraPDF_EtichettaReclamoGruppoOrdine(ByVal ChiaveReclamo As Integer) As Boolean
        Try
            ' nel report abilita gli hyperlink
            Report.EnableHyperlinks = True

            ' Options of the complaint module; only MAGADEFDEST is read from them, to choose the
            ' destination warehouse.
            Dim Opts As Dictionary(Of String, String) = Utility.GetParameters("GestioneReclami", "", True)
            Dim Fnc As New PWKernel.FunzioniPegasoWeb(Login)
            Dim ReclamiVenDB As New PWKernel.FunzioniReclami(Login, Nothing)
            Dim MagDB As New PWKernel.FunzioniMagazzino(Login)
            Dim AnagDB As New PWKernel.FunzioniAnagrafiche(Login)
            Dim AllVenDB As New PWKernel.FunzioniAllestimentiVendita(Login)

            Dim PathLogo As String = Me.GetCompanyLogoPath()

            ' recupero del reclamo
            Dim RecVen As PWKernel.FunzioniReclami.Reclamo = ReclamiVenDB.RecuperaReclamo(DBData, ChiaveReclamo)
            ' A key of zero or less means no complaint exists for ChiaveReclamo. Throwing jumps to
            ' the outer Catch, so the method logs and returns False before any parameter is added.
            If RecVen.Chiave <= 0 Then Throw New Exception("er_RecuperaReclamo " & ChiaveReclamo)
            ' Every complaint linked to the same collective order (KOrdineColl), so the label
            ' describes the whole group and not just the requested complaint.
            Dim ListaReclami As ArrayList = ReclamiVenDB.RecuperaListaReclamiDaOrdVen(DBData, RecVen.KOrdineColl)

            Dim CodiceCliente As String = String.Empty
            ' recupero dell'elemento da visualizzare
            Dim NumReclamo As String = String.Empty
            ' Comma-terminated accumulator such as "R1,R2,". ListContains stops a number from
            ' being added twice, and the trailing comma is removed when the parameter is built.
            Dim StringNumReclamo As String = String.Empty
            For Each DatiReclamo As PWKernel.FunzioniReclami.Reclamo In ListaReclami
                ' prelevo solo il reclamo padre
                If DatiReclamo.KReclamoPadre = DatiReclamo.Chiave Then
                    ' Only parent complaints, whose KReclamoPadre equals their own key, contribute
                    ' a number. Child complaints are skipped here but can still supply the
                    ' customer name below.
                    If Not StringNumReclamo.ListContains(DatiReclamo.NumeroReclamo, ",") Then
                        StringNumReclamo = StringNumReclamo & DatiReclamo.NumeroReclamo & ","
                    End If
                End If
                ' recupero il codice e la descrizione dell'elemento
                If CodiceCliente.IsEmpty Then
                    ' The customer is looked up in an_enti from the complaint's Elemento, and the
                    ' first non-empty result is kept. Appending "" turns a Nothing result into an
                    ' empty string, so a failed lookup lets the next complaint try.
                    CodiceCliente = Utility.GetCodeValue(DBData, "an_enti", DatiReclamo.Elemento, "CODICE", "RAGIONE", True, Nothing, "", -1) & ""
                End If
            Next

            ' ritorno i possibili allestimenti
            Dim TestoAllest As String = ""
            ' Fitting rows of the same order. Their numbers are deduplicated into a comma list the
            ' same way as the complaint numbers: rows A1, A1, A2 give "A1,A2,".
            Dim ListaDatiNumAllest As ArrayList = AllVenDB.RecuperaRigheAllestimentoVenditaDaChiaveOrdine(DBData, RecVen.KOrdineColl)
            For Each NumAll As PWKernel.FunzioniAllestimentiVendita.RigaAllestimento In ListaDatiNumAllest
                ' prelevo solo il numero dell'allestimento
                If Not TestoAllest.ListContains(NumAll.NumeroAllestimento, ",") Then
                    TestoAllest = TestoAllest & NumAll.NumeroAllestimento & ","
                End If
            Next

            ' magazzino di destinazione
            Dim CodMagazz As String = Opts.GetString("MAGADEFDEST", Nothing)

            ' When the option gives no code, the company parameter MAGAZZINOPRINCIPALE is used,
            ' trimmed so padding does not defeat the IsNotEmpty test below. If neither gives a
            ' code, the Else branch throws and no label is produced.
            If CodMagazz.IsEmpty AndAlso Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") Then
                ' se non ho definito nessun valore di default per il magazzino di destinazione definito prendo
                ' il valore di quello principale dell'azienda
                CodMagazz = Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & ""
                CodMagazz = CodMagazz.Trim
            End If

            ' recupero la prima è attiva dell'anagrafica principale del magazzino di destinazione
            Dim RecAnagInd As New PWKernel.FunzioniElementi.AnagraficaIndirizzo
            Dim IndirizzoArrivo As String = ""
            If CodMagazz.IsNotEmpty Then
                ' A blank Codice means the warehouse record was not found; the exception aborts
                ' the whole label.
                Dim DatiMaga As PWKernel.FunzioniMagazzino.Magazzino = MagDB.RecuperaInformazioniMazzino(DBData, CodMagazz)
                If (DatiMaga.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaInformazioniMazzino_" & CodMagazz)

                ' carico l'anagrafica indirizzi del magazzino
                Dim ListaDValIndirizzi As ArrayList = MagDB.PrelevaAnagraficaIndirizzi(DBData, DatiMaga.Codice)

                ' With no address rows, IndirizzoArrivo stays empty and the label is still
                ' produced with an empty destination.
                If ListaDValIndirizzi.Count > 0 Then
                    ' carico i dati della nazione
                    Dim Nazione As New PWKernel.FunzioniAnagrafiche.Nazione
                    ' The nation is looked up only for a positive key. A returned Codice of zero
                    ' or less counts as not found and aborts the report.
                    If RecAnagInd.Nazione > 0 Then
                        Nazione = AnagDB.RecuperaNazione(DBData, RecAnagInd.Nazione)
                        If Nazione.Codice <= 0 Then Throw New Exception("er_RecuperaNazione_" & RecAnagInd.Nazione)
                    End If

                    ' dovrebbe averne 1 solo
                    Dim DatiIndirizzo As PWKernel.FunzioniMagazzino.AnagraficaIndirizzo = ListaDValIndirizzi(0)

                    ' Only the first address row is used. The text has three lines: the
                    ' description; the street plus an optional house number; then town, postal
                    ' code, optional province and nation.
                    IndirizzoArrivo = DatiIndirizzo.Descrizione & Environment.NewLine & _
                                          DatiIndirizzo.Via & " "
                    If (DatiIndirizzo.Civico & "").Trim <> "" Then
                        IndirizzoArrivo = IndirizzoArrivo & DatiIndirizzo.Civico
                    End If

                    ' For example, Localita "Milano", CAP "20100", Provincia "MI" and no nation
                    ' give "Milano 20100 (MI)". A blank province adds nothing, and the nation is
                    ' appended only when its Codice is positive.
                    IndirizzoArrivo = IndirizzoArrivo & Environment.NewLine & _
                                          DatiIndirizzo.Localita & " " & _
                                          DatiIndirizzo.CAP & _
                                         IIf((DatiIndirizzo.Provincia & "").Trim <> "", " (" & (DatiIndirizzo.Provincia) & ")", "") & _
                                         IIf(Nazione.Codice > 0, " " & Nazione.Descrizione, "")
                End If
            Else
                ' Reached only when both MAGADEFDEST and MAGAZZINOPRINCIPALE leave the warehouse
                ' code empty.
                Throw New Exception("er_MAGADEFDEST-MAGAZZINOPRINCIPALE")
            End If

            ' gestione parametri
            Me.ListaParam.Add(New ReportParameter("Logo", (PathLogo & "").Trim))
            ' "R1,R2," becomes "R1, R2": the trailing comma is trimmed first, then each remaining
            ' separator gets a space. An empty list gives an empty string.
            Me.ListaParam.Add(New ReportParameter("NumeroReclamo", StringNumReclamo.TrimEnd(",").Replace(",", ", ")))              ' i dato saranno composti da più reclami separate da ", "
            Me.ListaParam.Add(New ReportParameter("RagioneCliente", CodiceCliente))
            Me.ListaParam.Add(New ReportParameter("IndirizzoArrivo", IndirizzoArrivo))              ' indirizzo dove dovrà arrivare l'ordine è quello del magazzino principale dell'azienda
            Me.ListaParam.Add(New ReportParameter("NumeroAllestimento", TestoAllest.TrimEnd(",").Replace(",", ", ")))      ' verrà riempito dal magazzino
            ' A parameter the layout rejects is only logged. Execution continues to the data
            ' source and Refresh, so the label can still be produced.
            Try
                LoadParamsToReport(Report, Language, ListaParam)
            Catch ex As Exception
                ' Se per caso qualcuno rimuove il parametro (Cose che possono succedere) si blocca la stampa
                ' Ma per mancanza di tempo è meglio non prendersi il rischio e forzatura del pacco
                Utility.LogRecord(ex, Login.Utente)
            End Try

            ' gestione datasource
            Me.Report.DataSources.Clear()
            ' Existing sources are cleared first so none bound earlier on the same Report stays
            ' alongside "Prodotti". The products table is built from the requested complaint key,
            ' not from the order key.
            Me.Report.DataSources.Add(New ReportDataSource("Prodotti", TableBuilder.CreateDataTable_ReclamoGruppoOrdine(ChiaveReclamo)))

            ' carico il report
            Me.Report.Refresh()

            ' True means parameters and data were bound and Refresh completed without an
            ' exception.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Builds a credentials sheet from the USERNAME, PASSWORD and LINKPORTALE entries of
    ''' HashFiltriAgg. When a portal link is given, it also writes a QR code of that link to an
    ''' image file and passes the file path to the report as QRPortale.
    ''' </summary>
    Private Function GeneraPDF_CredenzialiPegaso(ByVal HashFiltriAgg As Hashtable) As Boolean
        Try
            ' nel report abilita gli hyperlink
            Report.EnableHyperlinks = True

            Dim PathLogo As String = Me.GetCompanyLogoPath()

            ' gestione parametri
            Me.ListaParam.Add(New ReportParameter("Logo", (PathLogo & "").Trim))

            Dim Username As String = ""
            Dim Password As String = ""
            Dim LinkPortale As String = ""

            ' recupera credenziali
            If HashFiltriAgg.ContainsKey("USERNAME") Then Username = HashFiltriAgg.Item("USERNAME")
            If HashFiltriAgg.ContainsKey("PASSWORD") Then Password = HashFiltriAgg.Item("PASSWORD")
            If HashFiltriAgg.ContainsKey("LINKPORTALE") Then LinkPortale = HashFiltriAgg.Item("LINKPORTALE")

            ' aggiunge immagine QR
            Dim QRPortale As String = ""
            ' Without a link, no file is written and QRPortale stays an empty string.
            If (LinkPortale & "").Trim <> "" Then
                Dim S_QR As New QRCode
                S_QR.Data = LinkPortale
                ' The OnBarcode QRCode encodes the link and returns the image as bytes, which are
                ' written unchanged to the file.
                Dim RetBytes() As Byte = S_QR.drawBarcodeAsBytes
                'metto il QR generato direttamente nella directory generic per uso futuro
                QRPortale = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Physical, "GENERIC", "", "", 0, "") + "QRCode_PortaleHR_" + DateTime.Now.ToString("yyyyMMddHHmmss") + ".jpg"
                ' The file is fully written and closed before the parameters are loaded and the
                ' report refreshed, so the image exists when the layout uses QRPortale.
                Dim stream As New FileStream(QRPortale, FileMode.Create)
                stream.Write(RetBytes, 0, RetBytes.Length)
                stream.Close()
                stream.Dispose()
            End If

            Me.ListaParam.Add(New ReportParameter("Username", Username))
            Me.ListaParam.Add(New ReportParameter("Password", Password))
            Me.ListaParam.Add(New ReportParameter("UrlPortale", LinkPortale))
            Me.ListaParam.Add(New ReportParameter("QRPortale", QRPortale))
            Try
                ' As in the other functions, parameter errors are logged and the sheet is still
                ' refreshed.
                LoadParamsToReport(Report, Language, ListaParam)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
            End Try

            ' carico il report
            Me.Report.Refresh()

            ' No data source is cleared or bound in this method; everything the sheet shows
            ' arrives through parameters.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Builds the work report for ChiaveDoc. An optional SVG signature in HashFiltriAgg("firma") is
    ''' rasterised, turned by the quarter turns in "rotfirma", encoded as base64 PNG and passed as
    ''' the "firma" parameter. The report, material and company tables are then bound.
    ''' </summary>
    Private Function GeneraPDF_Rapportino(ByVal ChiaveDoc As Integer, ByVal HashFiltriAgg As Hashtable) As Boolean
        Try
            Dim PathLogo As String = Me.GetCompanyLogoPath()

            ' gestione parametri
            Me.ListaParam.Add(New ReportParameter("Logo", (PathLogo & "").Trim))

            ' legge firma da filtri agg
            Dim strFirmaSVG As String = Nothing
            ' HashFiltriAgg may be Nothing here; each lookup tests for it first.
            If HashFiltriAgg IsNot Nothing AndAlso HashFiltriAgg.ContainsKey("firma") Then
                strFirmaSVG = HashFiltriAgg.Item("firma")
            End If

            Dim rotFirma As Integer = 0
            If HashFiltriAgg IsNot Nothing AndAlso HashFiltriAgg.ContainsKey("rotfirma") Then
                rotFirma = HashFiltriAgg.Item("rotfirma")
            End If

            ' Clamps the turn count to 0–3: negatives become 0 and larger values wrap, so 5 gives
            ' 1 and 6 gives 2. RotateFlip later receives it directly, where 0–3 are the
            ' RotateFlipType members for no turn, 90°, 180° and 270° clockwise.
            rotFirma = Math.Max(0, rotFirma) Mod 4

            ' converte se necessario il contenuto SVG in PNG e lo aggiunge ai parametri
            If strFirmaSVG.IsNotEmpty Then
                Dim SvgDoc = Svg.SvgDocument.FromSvg(Of Svg.SvgDocument)(strFirmaSVG)
                SvgDoc.ShapeRendering = Svg.SvgShapeRendering.Auto

                Dim wFirma As Decimal = 0
                Dim hFirma As Decimal = 0
                ' se 0 o due produce la rotazione, il valore è prima del ridimensionamento
                If rotFirma Mod 2 = 0 Then
                    ' Even turn counts keep the orientation, so the width is fixed at 700 pixels
                    ' and the height follows the SVG aspect ratio. A 350×100 SVG gives 700×200.
                    wFirma = 700
                    ' A zero SVG width makes this division throw; the outer Catch logs it and the
                    ' method returns False.
                    hFirma = wFirma * CDec(SvgDoc.Height) / CDec(SvgDoc.Width)
                Else
                    ' Odd turn counts swap the axes, so the pre-turn height, which becomes the
                    ' width after the turn, is fixed at 700. The same 350×100 SVG is drawn
                    ' 2450×700 and ends up 700 wide and 2450 tall.
                    hFirma = 700
                    wFirma = hFirma * CDec(SvgDoc.Width) / CDec(SvgDoc.Height)
                End If

                ' converte in bitmap
                Dim bmpFirma = SvgDoc.Draw(Convert.ToInt32(wFirma), Convert.ToInt32(hFirma))

                ' esegue rotazione del bmp
                bmpFirma.RotateFlip(rotFirma Mod 4)

                ' salva bmp in array
                Dim aFirBytes As Byte()
                ' After Save, the stream position is at the end. The buffer is therefore sized
                ' from Length and the stream rewound before reading the PNG bytes back.
                Using memStreamFirma As New MemoryStream()
                    bmpFirma.Save(memStreamFirma, ImageFormat.Png)
                    aFirBytes = New Byte(CInt(memStreamFirma.Length) - 1) {}
                    memStreamFirma.Seek(0, SeekOrigin.Begin)
                    memStreamFirma.Read(aFirBytes, 0, CInt(memStreamFirma.Length))
                End Using
                ' The bitmap is released once its bytes have been copied; only the base64 text
                ' travels further.
                bmpFirma.Dispose()

                ' converte array in stringa base64
                Dim strFirma_b64 As String = Convert.ToBase64String(aFirBytes)

                ' aggiunge parametro firma
                Me.ListaParam.Add(New ReportParameter("firma", strFirma_b64))

            End If

            ' Without a signature, no "firma" parameter is added; the layout receives only the
            ' logo.
            Try
                LoadParamsToReport(Report, Language, ListaParam)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
            End Try

            ' gestione datasource
            Me.Report.DataSources.Clear()
            ' All three tables are rebuilt on each call. Material rows share the same document key
            ' as the report header.
            Me.Report.DataSources.Add(New ReportDataSource("Rapportino", TableBuilder.CreateDataTable_Rapportino(ChiaveDoc)))
            Me.Report.DataSources.Add(New ReportDataSource("Materiale", TableBuilder.CreateDataTable_MatRapportino(ChiaveDoc)))
            Me.Report.DataSources.Add(New ReportDataSource("Azienda", TableBuilder.CreateDataTable_AnagraficaAzienda(Nothing)))

            ' carico il report
            Me.Report.Refresh()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Builds the asset list. The decimals for values and quantities default to 2 and can be
    ''' overridden from HashFiltriAgg, and the year filter defaults to the current year. The asset
    ''' table is built from the whole HashFiltriAgg, not from ChiaveDoc.
    ''' </summary>
    Private Function GeneraPDF_ElencoCespiti(ByVal ChiaveDoc As Integer, ByVal HashFiltriAgg As Hashtable) As Boolean
        Try
            Dim NumDecVal As Integer = 2
            ' Only non-negative values replace the default: -1 keeps 2, while 0 gives no decimals.
            If HashFiltriAgg IsNot Nothing AndAlso HashFiltriAgg.ContainsKey("NUMERODECIMALIVALORI") AndAlso HashFiltriAgg.Item("NUMERODECIMALIVALORI") >= 0 Then
                NumDecVal = HashFiltriAgg.Item("NUMERODECIMALIVALORI")
            End If

            Me.ListaParam.Add(New ReportParameter("NumDecimaliValori", NumDecVal))

            Dim NumDecQta As Integer = 2
            ' Same rule as for values, applied to quantities.
            If HashFiltriAgg IsNot Nothing AndAlso HashFiltriAgg.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso HashFiltriAgg.Item("NUMERODECIMALIQUANTITA") >= 0 Then
                NumDecQta = HashFiltriAgg.Item("NUMERODECIMALIQUANTITA")
            End If

            Me.ListaParam.Add(New ReportParameter("NumDecimaliQuantita", NumDecQta))

            Dim PathLogo As String = Me.GetCompanyLogoPath()
            ' gestione parametri
            Me.ListaParam.Add(New ReportParameter("Logo", (PathLogo & "").Trim))

            ' A missing or blank filtroanno falls back to today's year. A non-numeric value makes
            ' Integer.Parse throw, which ends the method with False.
            If HashFiltriAgg.ContainsKey("filtroanno") AndAlso (HashFiltriAgg.Item("filtroanno") & "").trim <> "" Then
                ListaParam.Add(New ReportParameter("AnnoFiltro", Integer.Parse(HashFiltriAgg.Item("filtroanno"))))
            Else
                ListaParam.Add(New ReportParameter("AnnoFiltro", Date.Today.Year))
            End If
            Try
                LoadParamsToReport(Report, Language, ListaParam)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
            End Try

            ' gestione datasource
            Me.Report.DataSources.Clear()
            ' The same filter table drives both the rows and the year shown, so the two stay
            ' consistent.
            Me.Report.DataSources.Add(New ReportDataSource("ElencoCespiti", TableBuilder.CreateDataTable_ElencoCespiti(HashFiltriAgg)))
            Me.Report.DataSources.Add(New ReportDataSource("Azienda", TableBuilder.CreateDataTable_AnagraficaAzienda(Nothing)))

            ' carico il report
            Me.Report.Refresh()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Builds the price list ChiaveDoc. It collects the validity date and the decimals for values,
    ''' discounts and quantities, the VAT and PMV flags, and the commission flags, then binds the
    ''' list rows, the linked customer or group and the company data.
    ''' </summary>
    Private Function GeneraPDF_LISTINO(ByVal ChiaveDoc As Integer, ByVal HashFiltriAgg As Hashtable) As Boolean
        Try
            Dim ListDB As New PWKernel.FunzioniListini(Login)

            Dim DatiList As PWKernel.FunzioniListini.Listino = ListDB.RecuperaInformazioniListino(Me.DBData, ChiaveDoc)
            ' A key of zero or less means the price list was not found; the method logs and
            ' returns False.
            If DatiList.Chiave <= 0 Then Throw New Exception("er_RecuperaInformazioniListino_" & ChiaveDoc)

            Dim ValidoAl As Integer = 0
            ' Only a value accepted by Utility.IsDate is used; otherwise ValiditaAl is sent as 0.
            If HashFiltriAgg IsNot Nothing AndAlso HashFiltriAgg.ContainsKey("cercavalidita") AndAlso Utility.IsDate(HashFiltriAgg.Item("cercavalidita")) Then
                ValidoAl = HashFiltriAgg.Item("cercavalidita")
            End If

            Me.ListaParam.Add(New ReportParameter("ValiditaAl", ValidoAl))

            Dim numdecimali As Integer = 2
            ' As with the other decimal options, a negative entry keeps the default of 2.
            If HashFiltriAgg IsNot Nothing AndAlso HashFiltriAgg.ContainsKey("NUMERODECIMALIVALORI") AndAlso HashFiltriAgg.Item("NUMERODECIMALIVALORI") >= 0 Then
                numdecimali = HashFiltriAgg.Item("NUMERODECIMALIVALORI")
            End If

            Me.ListaParam.Add(New ReportParameter("NumDecimaliValori", numdecimali))

            Dim NumDecimaliSconti As Integer = 2
            If HashFiltriAgg IsNot Nothing AndAlso HashFiltriAgg.ContainsKey("NUMERODECIMALISCONTI") AndAlso HashFiltriAgg.Item("NUMERODECIMALISCONTI") >= 0 Then
                NumDecimaliSconti = HashFiltriAgg.Item("NUMERODECIMALISCONTI")
            End If

            Me.ListaParam.Add(New ReportParameter("NumDecimaliSconti", NumDecimaliSconti))

            Dim NumDecimaliQta As Integer = 2
            If HashFiltriAgg IsNot Nothing AndAlso HashFiltriAgg.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso HashFiltriAgg.Item("NUMERODECIMALIQUANTITA") >= 0 Then
                NumDecimaliQta = HashFiltriAgg.Item("NUMERODECIMALIQUANTITA")
            End If

            Me.ListaParam.Add(New ReportParameter("NumDecimaliQuantita", NumDecimaliQta))

            Dim ConIva As Boolean = False
            ' A missing STAMPACONIVA key leaves prices without VAT; a present value is converted
            ' to Boolean.
            If HashFiltriAgg.Contains("STAMPACONIVA") Then ConIva = HashFiltriAgg.Item("STAMPACONIVA")

            Me.ListaParam.Add(New ReportParameter("InclIva", ConIva))

            ' se i parametri non abilitano la stampa delle provv 
            ' azzero le run
            Dim Stampaprovv As Boolean = False

            Me.ListaParam.Add(New ReportParameter("StampaProvv", Stampaprovv))

            Dim StampaProvAge As Boolean = False
            Dim StampaProvCap As Boolean = False
            Dim StampaProvNeg As Boolean = False

            If Stampaprovv Then
                Dim AbilitaAGE As Boolean = True
                Dim AbilitaCAP As Boolean = True
                Dim AbilitaNEG As Boolean = True

                If Not ListaFunzioni.ContainsKey("AUTORIZZATUTTILISTINI") OrElse Not Boolean.Parse(ListaFunzioni("AUTORIZZATUTTILISTINI")) Then

                    ' verifico se chi lo ha visualizzato è un agente e quindi se può oppure no visualizzare anche le provvigioni degli altri agenti 
                    ' se non è un agente distinguo caporzona da negozio.
                    If Login.ElementoCollegato <> "" Then
                        Dim EntiDB As New PWKernel.FunzioniElementi(Login)
                        Dim DatiEntita As PWKernel.FunzioniElementi.AnagraficaElementi = EntiDB.PrelevaAnagraficaElementi(DBData, Login.ElementoCollegato, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Nessuno, False, False, False, False, False)
                        If DatiEntita.Tipo = "AGENTE" Then
                            Dim SQLVerificaCAP As String = "SELECT COUNT(CODICE) FROM  an_enti WHERE CAPOZONA = ?"
                            Dim Cmd As New OdbcCommand(SQLVerificaCAP, Me.DBData)
                            Cmd.Parameters.AddWithValue("@CAPOZONA", DatiEntita.Codice)
                            Dim NumeroNeg As Object
                            NumeroNeg = Cmd.ExecuteScalar
                            If NumeroNeg Is DBNull.Value OrElse NumeroNeg = 0 Then
                                AbilitaCAP = False
                            End If
                        Else
                            AbilitaAGE = False
                            AbilitaCAP = False
                        End If
                    Else
                        AbilitaAGE = False
                        AbilitaCAP = False
                    End If
                    AbilitaNEG = False
                End If

                If AbilitaAGE AndAlso ListaParametri.ContainsKey("ABILITAPROVVIGIONEAGENTE") AndAlso Boolean.Parse(ListaParametri("ABILITAPROVVIGIONEAGENTE")) Then
                    StampaProvAge = True
                End If

                If AbilitaCAP AndAlso ListaParametri.ContainsKey("ABILITAPROVVIGIONECAPOZONA") AndAlso Boolean.Parse(ListaParametri("ABILITAPROVVIGIONECAPOZONA")) Then
                    StampaProvCap = True
                End If

                If AbilitaNEG AndAlso ListaParametri.ContainsKey("ABILITAPROVVIGIONENEGOZIO") AndAlso Boolean.Parse(ListaParametri("ABILITAPROVVIGIONENEGOZIO")) Then
                    StampaProvNeg = True
                End If
            End If

            Me.ListaParam.Add(New ReportParameter("ProvvAGE", StampaProvAge))
            Me.ListaParam.Add(New ReportParameter("ProvvCAP", StampaProvCap))
            Me.ListaParam.Add(New ReportParameter("ProvvNEG", StampaProvNeg))

            Dim StampaSenzaPMV As Boolean = False
            ' A missing STAMPACONFRONTOPMV key sends False to StampaConfPMV; a present value is
            ' converted to Boolean.
            If HashFiltriAgg.Contains("STAMPACONFRONTOPMV") Then StampaSenzaPMV = HashFiltriAgg.Item("STAMPACONFRONTOPMV")

            Me.ListaParam.Add(New ReportParameter("StampaConfPMV", StampaSenzaPMV))

            Dim PathLogo As String = Me.GetCompanyLogoPath()
            ' gestione parametri
            Me.ListaParam.Add(New ReportParameter("Logo", (PathLogo & "").Trim))
            ' A parameter that fails to load is logged, and the list is still bound and refreshed.
            Try
                LoadParamsToReport(Report, Language, ListaParam)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
            End Try

            Dim CodiceEnte As String = ""
            ' The customer block comes from the list's own element code when set, otherwise from
            ' its association, and otherwise from its consortium. With all three empty, the Entita
            ' table is built from an empty code.
            If DatiList.CodiceElemento <> "" Then
                CodiceEnte = DatiList.CodiceElemento
            Else
                CodiceEnte = IIf(DatiList.Associazione <> "", DatiList.Associazione, DatiList.Consorzio)
            End If


            ' gestione datasource
            Me.Report.DataSources.Clear()
            ' DatiList.Chiave is used here; after the check above it is the positive key of the
            ' list that was found.
            Me.Report.DataSources.Add(New ReportDataSource("Listino", TableBuilder.CreateDataTable_Listino(DatiList.Chiave, HashFiltriAgg)))
            Me.Report.DataSources.Add(New ReportDataSource("Cliente", TableBuilder.CreateDataTable_Entita(CodiceEnte)))
            Me.Report.DataSources.Add(New ReportDataSource("Azienda", TableBuilder.CreateDataTable_AnagraficaAzienda(Nothing)))

            ' carico il report
            Me.Report.Refresh()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
