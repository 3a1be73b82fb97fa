' Builds a spreadsheet of delivery notes for a carrier and files it in the document archive, and
' provides a separate entry point that loads carrier parameters before delegating Zust file
' generation. GeneraXls_Pallex_Ghisoni reads the carrier's pending control row and either reopens
' the archived workbook or creates a new one through the style and header routines. It then lets
' the body routine append one row per DDT key, saves the package, and inserts or updates the
' archive and control records. ContaRighe is passed by reference so the header and body share the
' next free row, and ListaKDDocumento is passed by reference so the body can add the keys it
' writes. Every method logs exceptions through Utility.LogRecord: the Boolean ones then return
' False and the Subs swallow the error.
Imports TelnoVan.TelnoVan
Imports FileManager
Imports System.IO
Imports EvErroreUpload
Imports System.Globalization
Imports System.Threading.Thread
Imports System.Drawing.Color
Imports ConvalidateSerialKey.Module1
Imports OfficeOpenXml
Imports OfficeOpenXml.Style

Partial Public Class ReportFileVettori


    ''' <summary>
    ''' Produces or extends the carrier workbook for VettoreRif and records it. It returns True only
    ''' when every step succeeds, up to and including deleting the local file, and returns False
    ''' after logging any exception. ListaKDDt is a comma-separated list of DDT keys, one
    ''' spreadsheet row each. Nothing is committed or rolled back here, so the caller decides the
    ''' fate of the writes made through DBDataTran and DBArchivioTran when False comes back.
    ''' </summary>
    Public Function GeneraXls_Pallex_Ghisoni(ByRef DBDataRead As Odbc.OdbcConnection, ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ListaKDDt As String, ListaParametriValue As Generic.Dictionary(Of String, String), VettoreRif As String) As Boolean
        Try
            Dim ClsDocVen As New FunzioniDDTVendita(Login)
            Dim FunzioniDoc As New FunzioniDocumentale(Login)
            Dim ListaDatiAccessori As Generic.Dictionary(Of String, String) = ListaParametriValue
            Dim NumeroDecimaliValori As Integer = 2
            ' Each decimal count defaults to 2 and is replaced only when the key exists with a
            ' non-blank value. Integer.Parse throws on a value such as "2.5", which jumps to the
            ' Catch and makes the whole method return False. Appending "" turns a Nothing value
            ' into an empty string before Trim.
            If ListaDatiAccessori.ContainsKey("NUMERODECIMALIVALORI") AndAlso (ListaDatiAccessori("NUMERODECIMALIVALORI") & "").Trim() <> "" Then
                NumeroDecimaliValori = Integer.Parse(ListaDatiAccessori("NUMERODECIMALIVALORI"))
            End If
            Dim NumeroDecimaliQuantita As Integer = 2
            If ListaDatiAccessori.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso (ListaDatiAccessori("NUMERODECIMALIQUANTITA") & "").Trim() <> "" Then
                NumeroDecimaliQuantita = Integer.Parse(ListaDatiAccessori("NUMERODECIMALIQUANTITA"))
            End If
            Dim NumeroDecimaliSconti As Integer = 2
            If ListaDatiAccessori.ContainsKey("NUMERODECIMALISCONTI") AndAlso (ListaDatiAccessori("NUMERODECIMALISCONTI") & "").Trim() <> "" Then
                NumeroDecimaliSconti = Integer.Parse(ListaDatiAccessori("NUMERODECIMALISCONTI"))
            End If
            ' Totals have no parameter of their own, so their format always gets two decimals.
            Dim NumeroDecimaliTotali As Integer = 2
            Dim ChiaveDocumento As Integer = 0
            Dim ListaKDDocumento As String = ""
            Dim ListaKDDocumentoInfo As String = ""
            Dim DatiDoc As New FunzioniDocumentale.DocumentProperty
            Dim PercorsoFileSaveWithLoghi As String = ""
            ' The name holds the current time to the second (EspoVett_ plus 14 digits plus .xlsx).
            ' It is used both for a new temp file and as the file name stored in the archive.
            Dim NomeFileSave As String = "EspoVett_" & DateTime.Now.ToString("yyyyMMddHHmmss") + ".xlsx"
            '
            '---------------- caricamento tabella dati da documento
            Dim SqlQuery As String = "SELECT * FROM dt_bartoliniddt where INVIATO=0 AND VETTORERIF=?"
            ' Only rows not yet sent for this carrier are read, on DBData within the caller's
            ' transaction DBDataTran.
            Dim command As Odbc.OdbcCommand = New Odbc.OdbcCommand(SqlQuery, DBData, DBDataTran)
            command.Parameters.AddWithValue("@VETTORERIF", (VettoreRif & "").Trim())
            Dim adapters As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(command)
            Dim TabellaDatiDocumento As New DataTable
            adapters.Fill(TabellaDatiDocumento)
            ' If several pending rows exist, the loop keeps the values of the last one. With none,
            ' ChiaveDocumento stays 0 and both lists stay empty, which selects the new-workbook
            ' path below.
            For Each RigaDocumento In TabellaDatiDocumento.Rows
                ChiaveDocumento = RigaDocumento("CHIAVE")
                ListaKDDocumento = RigaDocumento("LISTADDT")
                ListaKDDocumentoInfo = RigaDocumento("LISTADOC")
            Next
            '------------ recupero degli elementi del documento
            If (ListaKDDocumentoInfo & "").Trim() <> "" Then
                ' LISTADOC is parsed as a single integer, so a comma-separated or non-numeric
                ' value throws here and the method returns False.
                DatiDoc = FunzioniDoc.ProprietaDocumento(DBDataRead, Integer.Parse((ListaKDDocumentoInfo & "").Trim()))
            End If
            '---------------- recupero dati file da allegare
            If ChiaveDocumento <> 0 Then
                ' With a control row, the archived workbook is fetched to a local path and edited
                ' in place. Otherwise a path in the temp folder is built for a file that
                ' ExcelPackage creates on save.
                PercorsoFileSaveWithLoghi = FunzioniDoc.RecuperaFileFromPWArchivio(DatiDoc)
            Else
                PercorsoFileSaveWithLoghi = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.TempPath, "GENERIC", "", "", 0, "") + NomeFileSave
            End If
            '
            ' // apertura del template ed inizializazione 
            Dim FileXLS As New FileInfo(PercorsoFileSaveWithLoghi)
            Dim ws As ExcelWorksheet = Nothing

            ' Using disposes the package even when the body step throws; the file on disk is
            ' written only at p.Save.
            Using p As New ExcelPackage(FileXLS)
                '
                ' // recupero del template per lo sviluppo dei dati
                If ChiaveDocumento > 0 Then
                    ' The reopened workbook's sheet at index 1 is reused, and it already carries
                    ' the named styles and header row, so neither is recreated.
                    ws = p.Workbook.Worksheets(1)
                Else
                    ws = p.Workbook.Worksheets.Add("Pallex_Ghisoni")
                    GeneraXls_Style_Pallex_Ghisoni(ws, NumeroDecimaliValori, NumeroDecimaliQuantita, NumeroDecimaliSconti, NumeroDecimaliTotali)
                End If
                '
                '---------------- inserimento delle righe dell'intestazione
                Dim ContaRighe As Integer = 0
                If ChiaveDocumento > 0 Then
                    ' Counts the non-blank cells in column A up to the last used row and adds one.
                    ' With a header in row 1 and three data rows, ContaRighe becomes 5, the next
                    ' free row. This holds only while column A has no gaps, because blank cells
                    ' inside the range are not counted.
                    Dim NumeroRighe As Integer = ws.Dimension.[End].Row
                    For IndiceRighe = 0 To NumeroRighe
                        If (ws.GetValue(IndiceRighe, 1) & "").Trim() <> "" Then
                            ContaRighe = ContaRighe + 1
                        End If
                    Next
                    ContaRighe = ContaRighe + 1
                Else
                    ContaRighe = 1
                    ' The header writes row 1 and advances ContaRighe to 2 by reference, so the
                    ' body starts right below it.
                    GeneraXls_Header_Pallex_Ghisoni(ws, ContaRighe)
                End If
                '---------------- inserimento delle righe del dettagllio
                If Not GeneraXls_Body_Pallex_Ghisoni(DBDataRead, ws, ContaRighe, ListaKDDt, NumeroDecimaliValori, NumeroDecimaliQuantita, ListaKDDocumento) Then
                    Throw New Exception("er_GeneraXls_Body_Pallex_Ghisoni_" & ListaKDDt)
                End If
                '
                ' ------------------- salvataggio del file xls
                p.Save()
                '
            End Using
            '-------------- inserimento delle informazioni chiave nella tabella di controllo e creazione documento
            If ChiaveDocumento <= 0 Then
                ' A new workbook first gets a control row holding the collected keys, then the
                ' file is stored in the archive under type VTPG with today's date as yyyyMMdd,
                ' then the archive key is linked to the carrier. Each step throws on a
                ' non-positive key or False, leaving the earlier writes to the caller's
                ' transaction.
                ChiaveDocumento = ClsDocVen.InserisciDocVettore(DBData, DBDataTran, ListaKDDocumento, "", VettoreRif)
                If ChiaveDocumento <= 0 Then
                    Throw New Exception("ER_InsBartDoc_")
                End If
                Dim ChiaveDoc As Integer = FunzioniDoc.SalvaFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, NomeFileSave, PercorsoFileSaveWithLoghi, 0, "", "VTPG", NomeFileSave, "", "", Login.Utente, 0, "xlsx", (DateTime.Now.ToString("yyyyMMdd")), FunzioniDocumentale.TipoPercorso.PWArchivio, 0, VettoreRif, 0)
                If ChiaveDoc <= 0 Then
                    Throw New Exception("er_SalvaFile")
                End If
                If Not ClsDocVen.AggiungiDocVettore(DBData, DBDataTran, ChiaveDoc, "", "", VettoreRif) Then
                    Throw New Exception("er_AggiungiDocVettore_" & VettoreRif)
                End If
            Else
                ' An existing workbook overwrites the archived file identified by LISTADOC, then
                ' the control row is updated with the extended key list.
                Dim esito As Long = FunzioniDoc.SovraScriviFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, ListaKDDocumentoInfo, PercorsoFileSaveWithLoghi, Nothing, Nothing, Nothing, Nothing, FunzioniDocumentale.TipoPercorso.PWArchivio)
                If esito <= 0 Then
                    Throw New Exception("er_SovraScriviFile")
                End If
                If Not ClsDocVen.ModificaDocVettore(DBData, DBDataTran, ChiaveDocumento, ListaKDDocumento) Then
                    Throw New Exception("ER_ModBartDDT_" & ChiaveDocumento)
                End If
            End If
            ' elimina il file temporaneo
            File.Delete(PercorsoFileSaveWithLoghi)
            ' Reached only after the archive and control-table updates succeed and the local file
            ' is removed; File.Delete does not throw when the file is already absent.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Registers the named workbook styles that the header and body refer to by name. Each numeric
    ''' format is "#,#0" (with thousands grouping), then a point and one zero per decimal, so 3
    ''' gives "#,#0.000" and 0 gives "#,#0" with no point. A negative count behaves like 0, since
    ''' the point is skipped and the loop runs no times. Errors are logged and swallowed, so the
    ''' caller carries on even if a style was not created.
    ''' </summary>
    Private Sub GeneraXls_Style_Pallex_Ghisoni(ByRef WorkSheet As ExcelWorksheet, NumeroDecimaliValori As Integer, NumeroDecimaliQuantita As Integer, NumeroDecimaliSconti As Integer, NumeroDecimaliTotali As Integer)
        Try
            Dim FormattDecimaleValori As String = "#,#0"
            If NumeroDecimaliValori > 0 Then FormattDecimaleValori = FormattDecimaleValori + "."
            For IndiceFormt = 1 To NumeroDecimaliValori
                FormattDecimaleValori = FormattDecimaleValori + "0"
            Next
            Dim FormattDecimaleQuantita As String = "#,#0"
            If NumeroDecimaliQuantita > 0 Then FormattDecimaleQuantita = FormattDecimaleQuantita + "."
            For IndiceFormt = 1 To NumeroDecimaliQuantita
                FormattDecimaleQuantita = FormattDecimaleQuantita + "0"
            Next
            Dim FormattDecimaleSconti As String = "#,#0"
            If NumeroDecimaliSconti > 0 Then FormattDecimaleSconti = FormattDecimaleSconti + "."
            For IndiceFormt = 1 To NumeroDecimaliSconti
                FormattDecimaleSconti = FormattDecimaleSconti + "0"
            Next
            Dim FormattDecimaleTotali As String = "#,#0"
            If NumeroDecimaliTotali > 0 Then FormattDecimaleTotali = FormattDecimaleTotali + "."
            For IndiceFormt = 1 To NumeroDecimaliTotali
                FormattDecimaleTotali = FormattDecimaleTotali + "0"
            Next
            '
            ' ---------- inserimento degli stili
            Dim CurrentStyle As OfficeOpenXml.Style.XmlAccess.ExcelNamedStyleXml
            ' // stile di default delle celle
            CurrentStyle = WorkSheet.Workbook.Styles.CreateNamedStyle("StyleBlack")
            CurrentStyle.Style.HorizontalAlignment = ExcelHorizontalAlignment.Left
            CurrentStyle.Style.VerticalAlignment = ExcelVerticalAlignment.Center
            ' // stile delle celle per le intestazioni
            CurrentStyle = WorkSheet.Workbook.Styles.CreateNamedStyle("StyleHeader")
            CurrentStyle.Style.HorizontalAlignment = ExcelHorizontalAlignment.Center
            CurrentStyle.Style.VerticalAlignment = ExcelVerticalAlignment.Center
            CurrentStyle.Style.Font.Bold = True
            ' // formattazione delle celle per i valori decimali
            CurrentStyle = WorkSheet.Workbook.Styles.CreateNamedStyle("StyleDecimalBlack_Valori")
            CurrentStyle.Style.HorizontalAlignment = ExcelHorizontalAlignment.Right
            CurrentStyle.Style.VerticalAlignment = ExcelVerticalAlignment.Center
            ' The body uses this Valori format for the weight column and the Quantita format for
            ' the package and pallet columns; text cells use StyleBlack.
            CurrentStyle.Style.Numberformat.Format = FormattDecimaleValori
            ' // formattazione delle celle per le quantita decimali
            CurrentStyle = WorkSheet.Workbook.Styles.CreateNamedStyle("StyleDecimalBlack_Quantita")
            CurrentStyle.Style.HorizontalAlignment = ExcelHorizontalAlignment.Right
            CurrentStyle.Style.VerticalAlignment = ExcelVerticalAlignment.Center
            CurrentStyle.Style.Numberformat.Format = FormattDecimaleQuantita
            ' // formattazione delle celle per gli sconti decimali
            CurrentStyle = WorkSheet.Workbook.Styles.CreateNamedStyle("StyleDecimalBlack_Sconti")
            CurrentStyle.Style.HorizontalAlignment = ExcelHorizontalAlignment.Right
            CurrentStyle.Style.VerticalAlignment = ExcelVerticalAlignment.Center
            CurrentStyle.Style.Numberformat.Format = FormattDecimaleSconti
            ' // formattazione delle celle per i totali decimali
            CurrentStyle = WorkSheet.Workbook.Styles.CreateNamedStyle("StyleDecimalBlack_Totali")
            CurrentStyle.Style.HorizontalAlignment = ExcelHorizontalAlignment.Right
            CurrentStyle.Style.VerticalAlignment = ExcelVerticalAlignment.Center
            CurrentStyle.Style.Numberformat.Format = FormattDecimaleTotali
            ' // formattazione delle celle per le date
            CurrentStyle = WorkSheet.Workbook.Styles.CreateNamedStyle("StyleBlackCenterData")
            CurrentStyle.Style.HorizontalAlignment = ExcelHorizontalAlignment.Center
            CurrentStyle.Style.VerticalAlignment = ExcelVerticalAlignment.Center
            CurrentStyle.Style.Numberformat.Format = "dd/MM/yyyy"
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Writes the 15 column headings on row ContaRighe with their widths, in the same order the
    ''' body fills its cells, then advances ContaRighe by one through the reference. Moving or
    ''' renaming a heading needs the matching change in the body, since both rely only on column
    ''' position.
    ''' </summary>
    Private Sub GeneraXls_Header_Pallex_Ghisoni(ByRef WorkSheet As ExcelWorksheet, ByRef ContaRighe As Integer)
        Try
            Dim indeColonna As Integer = 1

            WorkSheet.Column(indeColonna).Width = 10
            WorkSheet.Cells(ContaRighe, indeColonna).Value = "data"
            indeColonna = indeColonna + 1

            WorkSheet.Column(indeColonna).Width = 10
            WorkSheet.Cells(ContaRighe, indeColonna).Value = "ddt"
            indeColonna = indeColonna + 1

            WorkSheet.Column(indeColonna).Width = 30
            WorkSheet.Cells(ContaRighe, indeColonna).Value = "destinatario"
            indeColonna = indeColonna + 1

            WorkSheet.Column(indeColonna).Width = 30
            WorkSheet.Cells(ContaRighe, indeColonna).Value = "via"
            indeColonna = indeColonna + 1

            WorkSheet.Column(indeColonna).Width = 30
            WorkSheet.Cells(ContaRighe, indeColonna).Value = "cap"
            indeColonna = indeColonna + 1

            WorkSheet.Column(indeColonna).Width = 30
            WorkSheet.Cells(ContaRighe, indeColonna).Value = "destinazione"
            indeColonna = indeColonna + 1

            WorkSheet.Column(indeColonna).Width = 30
            WorkSheet.Cells(ContaRighe, indeColonna).Value = "provincia"
            indeColonna = indeColonna + 1

            WorkSheet.Column(indeColonna).Width = 10
            WorkSheet.Cells(ContaRighe, indeColonna).Value = "colli"
            indeColonna = indeColonna + 1

            WorkSheet.Column(indeColonna).Width = 10
            WorkSheet.Cells(ContaRighe, indeColonna).Value = "peso"
            indeColonna = indeColonna + 1

            WorkSheet.Column(indeColonna).Width = 10
            WorkSheet.Cells(ContaRighe, indeColonna).Value = "dati"
            indeColonna = indeColonna + 1

            WorkSheet.Column(indeColonna).Width = 10
            WorkSheet.Cells(ContaRighe, indeColonna).Value = "epal"
            indeColonna = indeColonna + 1

            WorkSheet.Column(indeColonna).Width = 10
            WorkSheet.Cells(ContaRighe, indeColonna).Value = "adr"
            indeColonna = indeColonna + 1

            WorkSheet.Column(indeColonna).Width = 10
            WorkSheet.Cells(ContaRighe, indeColonna).Value = "note"
            indeColonna = indeColonna + 1

            WorkSheet.Column(indeColonna).Width = 10
            WorkSheet.Cells(ContaRighe, indeColonna).Value = "TASSATIVA"
            indeColonna = indeColonna + 1

            WorkSheet.Column(indeColonna).Width = 10
            WorkSheet.Cells(ContaRighe, indeColonna).Value = "GDO"
            indeColonna = indeColonna + 1

            ' After the last heading indeColonna is 16, so the header style covers columns 1 to
            ' 16.
            WorkSheet.Cells(ContaRighe, 1, ContaRighe, indeColonna).StyleName = "StyleHeader"

            ContaRighe = ContaRighe + 1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Appends one row per key in ListaKDDt starting at ContaRighe, leaves ContaRighe on the next
    ''' free row, and appends each written key to ListaDDT. A missing DDT header, a missing
    ''' alternative address or an unknown address owner logs and returns False. Rows already written
    ''' stay in the worksheet, but the caller then throws before saving the package.
    ''' </summary>
    Private Function GeneraXls_Body_Pallex_Ghisoni(ByRef DBData As Odbc.OdbcConnection, ByRef WorkSheet As ExcelWorksheet, ByRef ContaRighe As Integer,
                                                   ListaKDDt As String, NumeroDecimaliValori As Integer, NumeroDecimaliQuantita As Integer, ByRef ListaDDT As String) As Boolean
        Try
            Dim FunzioniElem As New FunzioniElementi(Login)
            Dim FunzioniBartolini As New FunzioniDDTVendita(Login)
            Dim DatiIntestatario As New FunzioniElementi.AnagraficaElementi
            Dim DatiDestinazione As New FunzioniElementi.AnagraficaIndirizzo
            Dim DatiIntestatarioDest As New FunzioniElementi.AnagraficaElementi
            Dim RecordTestateBartolini As New FunzioniDDTVendita.TestataDDTVendita
            Dim TargaMezzo As String = ""
            '
            ' ----------------- recupero dei documenti dvettore
            Dim ListaKDDDT As String() = ListaKDDt.Split(","c)
            For Each KDDT As String In ListaKDDDT
                RecordTestateBartolini = FunzioniBartolini.RecuperaTestataDDTVendita(DBData, KDDT)
                If RecordTestateBartolini.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataDDTVendita_" & KDDT)
                End If
                '
                ' ---------------------------- inserimento della riga
                Dim indexColonna As Integer = 1
                ' Cells follow the header order: date, number, recipient, street, CAP, place,
                ' province, packages, weight, a blank "dati", pallets, a fixed "NO" for adr,
                ' pickup details under note, delivery date under TASSATIVA, and a fixed "NO" for
                ' GDO.
                WorkSheet.Cells(ContaRighe, indexColonna).StyleName = "StyleBlack"
                WorkSheet.Cells(ContaRighe, indexColonna).Value = RecordTestateBartolini.DataDDT
                indexColonna = indexColonna + 1
                WorkSheet.Cells(ContaRighe, indexColonna).StyleName = "StyleBlack"
                WorkSheet.Cells(ContaRighe, indexColonna).Value = RecordTestateBartolini.NumeroDDT
                indexColonna = indexColonna + 1

                ' recupero degli indirizzi o del mittente
                If (RecordTestateBartolini.IndirizzoAlternativo & "").Trim() <> "" AndAlso
                   Integer.Parse(RecordTestateBartolini.IndirizzoAlternativo & "") > 0 Then
                    ' An alternative address is used when IndirizzoAlternativo is non-blank and
                    ' parses to a positive integer; a non-numeric value throws from Integer.Parse
                    ' first. The recipient name then comes from the address's own owner when it
                    ' differs from the original holder, otherwise from the holder, in both cases
                    ' without loading addresses.
                    DatiDestinazione = FunzioniElem.PrelevaAnagraficaIndirizzo(DBData, RecordTestateBartolini.IndirizzoAlternativo)
                    If DatiDestinazione.Codice <= 0 Then
                        Throw New Exception("er_IndirizzoAlternativo")
                    End If
                    If DatiDestinazione.Elemento <> RecordTestateBartolini.IntestatarioOriginale Then
                        DatiIntestatarioDest = FunzioniElem.PrelevaAnagraficaElementi(DBData, DatiDestinazione.Elemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                        ' A blank Codice means the address owner was not found, which aborts the
                        ' whole body.
                        If (DatiIntestatarioDest.Codice & "").Trim() = "" Then
                            Throw New Exception("er_PrelevaAnagraficaElementi_" & DatiDestinazione.Elemento)
                        End If
                    Else
                        DatiIntestatarioDest = FunzioniElem.PrelevaAnagraficaElementi(DBData, RecordTestateBartolini.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                    End If
                Else
                    ' recupero del mittente e Indirizzo di Default
                    DatiIntestatarioDest = FunzioniElem.PrelevaAnagraficaElementi(DBData, RecordTestateBartolini.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, False, False, False, False)
                    DatiDestinazione = New FunzioniElementi.AnagraficaIndirizzo
                    If Not DatiIntestatarioDest.Indirizzi Is Nothing AndAlso DatiIntestatarioDest.Indirizzi.Count > 0 Then
                        DatiDestinazione = DatiIntestatarioDest.Indirizzi(0)
                    End If
                End If
                '
                WorkSheet.Cells(ContaRighe, indexColonna).StyleName = "StyleBlack"
                WorkSheet.Cells(ContaRighe, indexColonna).Value = DatiIntestatarioDest.RagioneSociale
                indexColonna = indexColonna + 1

                ' Street and civic number are joined with a comma and no space, so street A with
                ' civic " 12 " gives "A,12"; a blank civic leaves the street alone.
                TargaMezzo = DatiDestinazione.Via
                If (DatiDestinazione.Civico & "").Trim() <> "" Then TargaMezzo = TargaMezzo + "," + (DatiDestinazione.Civico & "").Trim()
                WorkSheet.Cells(ContaRighe, indexColonna).StyleName = "StyleBlack"
                WorkSheet.Cells(ContaRighe, indexColonna).Value = TargaMezzo
                indexColonna = indexColonna + 1

                WorkSheet.Cells(ContaRighe, indexColonna).StyleName = "StyleBlack"
                WorkSheet.Cells(ContaRighe, indexColonna).Value = DatiDestinazione.CAP
                indexColonna = indexColonna + 1

                WorkSheet.Cells(ContaRighe, indexColonna).StyleName = "StyleBlack"
                WorkSheet.Cells(ContaRighe, indexColonna).Value = DatiDestinazione.Localita
                indexColonna = indexColonna + 1

                WorkSheet.Cells(ContaRighe, indexColonna).StyleName = "StyleBlack"
                WorkSheet.Cells(ContaRighe, indexColonna).Value = DatiDestinazione.Provincia
                indexColonna = indexColonna + 1
                '
                WorkSheet.Cells(ContaRighe, indexColonna).StyleName = "StyleDecimalBlack_Quantita"
                ' Math.Round rounds half to even by default, so with 2 decimals a Decimal 2.125
                ' becomes 2.12; the cell style then displays that many decimals.
                WorkSheet.Cells(ContaRighe, indexColonna).Value = Math.Round(RecordTestateBartolini.TotaleColli, NumeroDecimaliQuantita)
                indexColonna = indexColonna + 1

                WorkSheet.Cells(ContaRighe, indexColonna).StyleName = "StyleDecimalBlack_Valori"
                WorkSheet.Cells(ContaRighe, indexColonna).Value = Math.Round(RecordTestateBartolini.PesoNetto, NumeroDecimaliValori)
                indexColonna = indexColonna + 1

                WorkSheet.Cells(ContaRighe, indexColonna).StyleName = "StyleBlack"
                ' The "dati" column always receives a single space.
                WorkSheet.Cells(ContaRighe, indexColonna).Value = " "
                indexColonna = indexColonna + 1

                WorkSheet.Cells(ContaRighe, indexColonna).StyleName = "StyleDecimalBlack_Quantita"
                WorkSheet.Cells(ContaRighe, indexColonna).Value = Math.Round(RecordTestateBartolini.Pallet, NumeroDecimaliQuantita)
                indexColonna = indexColonna + 1

                WorkSheet.Cells(ContaRighe, indexColonna).StyleName = "StyleBlack"
                WorkSheet.Cells(ContaRighe, indexColonna).Value = "NO"
                indexColonna = indexColonna + 1

                WorkSheet.Cells(ContaRighe, indexColonna).StyleName = "StyleBlack"
                WorkSheet.Cells(ContaRighe, indexColonna).Value = RecordTestateBartolini.DettagliRitiro
                indexColonna = indexColonna + 1

                WorkSheet.Cells(ContaRighe, indexColonna).StyleName = "StyleBlack"
                ' A delivery date accepted by Utility.IsDate is parsed as yyyyMMdd and written as
                ' dd/MM/yyyy text, so the cell holds a string rather than a date value. Any other
                ' value is copied as it is.
                If Utility.IsDate(RecordTestateBartolini.DataConsegna) Then
                    WorkSheet.Cells(ContaRighe, indexColonna).Value = DateTime.ParseExact(RecordTestateBartolini.DataConsegna, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                Else
                    WorkSheet.Cells(ContaRighe, indexColonna).Value = RecordTestateBartolini.DataConsegna
                End If
                indexColonna = indexColonna + 1

                WorkSheet.Cells(ContaRighe, indexColonna).StyleName = "StyleBlack"
                WorkSheet.Cells(ContaRighe, indexColonna).Value = "NO"
                indexColonna = indexColonna + 1

                '
                ' --------------------------- avanzamento riga
                ContaRighe = ContaRighe + 1
                ' Keys accumulate comma-separated: starting from "", key 7 gives "7" and then key
                ' 9 gives "7,9". When the caller passes the list read from the control row, the
                ' new keys extend that list.
                If (ListaDDT & "").Trim() = "" Then
                    ListaDDT = RecordTestateBartolini.Chiave
                Else
                    ListaDDT = ListaDDT & "," & RecordTestateBartolini.Chiave
                End If
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the additional parameters registered for the trimmed carrier code in an_enti_pa and
    ''' hands them, with HashErrori, to GeneraFileZustTestata, which builds the file. Returns False
    ''' after logging when that call fails or anything throws.
    ''' </summary>
    Public Function GeneraFileZust(ByRef DBDataRead As Odbc.OdbcConnection, ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ListaKddt As String, VettoreRif As String, ByRef HashErrori As Hashtable) As Boolean
        Try
            Dim FunzioniParamAtt As New FunzioniParametriAggiuntivi(Login)
            Dim HashParametriCliente As New Hashtable
            Dim ListaParamAttCliente As ArrayList = FunzioniParamAtt.RecuperaListaCampoValoreParametri(DBDataRead, "an_enti_pa", FunzioniParametriAggiuntivi.keyType.codice, (VettoreRif & "").Trim(), True, 0, "")
            ' If the lookup returns several Hashtables, only the last one is kept. With Nothing or
            ' an empty list, the empty Hashtable created above is passed on.
            If Not ListaParamAttCliente Is Nothing AndAlso ListaParamAttCliente.Count > 0 Then
                For Each RecordPA As Hashtable In ListaParamAttCliente
                    ' in lista sara di un solo elemento e contenente parametri comuni GEN SER e la lista del parametro associato al cliente
                    HashParametriCliente = RecordPA
                Next
            End If
            '
            ' -------------------- generazione del file con il layout definito
            If Not GeneraFileZustTestata(DBDataRead, DBData, DBDataTran, DBArchivio, DBArchivioTran, ListaKddt, VettoreRif, HashParametriCliente, HashErrori) Then
                Throw New Exception("er_GeneraFileZustTestata")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
End Class
