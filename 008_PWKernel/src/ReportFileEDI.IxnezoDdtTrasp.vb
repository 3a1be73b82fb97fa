' Builds an Excel workbook from one transport delivery note (DDT) for an EDI flow, archives it and
' links it to the source document. GeneraFile_IXNEZO_DdtTrasp loads the header and rows, then
' calls GeneraFile_IXNEZO_Style, GeneraFile_IXNEZO_Header_DTTR and GeneraFile_IXNEZO_Body_DTTR in
' that order on one worksheet. The header and body routines share a ByRef row counter, so each
' starts writing where the previous one stopped. After saving, the file goes to the document
' archive through SalvaFile and is then bound to the flow with InserisciDocFlussoEDI. Failures
' surface as a returned message, never as an exception.
Imports System.Data.Odbc
Imports TelnoVan
Imports OfficeOpenXml
Partial Public Class ReportFileEDI
#Region "FILE IXNEZO"
    ''' <summary>
    ''' Returns an empty string on success, or the caught exception message otherwise. If that
    ''' message is blank, it returns "errore generico". Every failing step throws a coded message
    ''' such as "er_SalvaFile", so the caller gets a short tag. DocConErrore is filled only by the
    ''' body routine, with the DDT number, when row generation fails.
    ''' </summary>
    Public Function GeneraFile_IXNEZO_DdtTrasp(ByRef DBDataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction,
                                               KDoc As String, ByRef DocConErrore As String,
                                             ObjAnagraficaFlusso As FunzioniAnagrafiche.AnagraficaFlusso) As String

        Try
            Dim ObjFunzioniDocumentale As New FunzioniDocumentale(Login)
            Dim ObjFunzioniAnag As New FunzioniAnagrafiche(Login)
            Dim ObjFunzioniElementi As New FunzioniElementi(Login)
            Dim ObjFunzioniDDTTrasporto As New FunzioniDDTTrasporto(Login)
            'Recupero parametri generali:
            Dim HParameters As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneDDTTrasporto", "", True)
            ' The sale-causal lookup is keyed by causal code; the body routine indexes it with the
            ' DDT header causal.
            Dim HashCausaliVen As Generic.Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita) = ObjFunzioniAnag.RecuperaHashCausaliVendita(DBDataRead, "")
            ' The default of 2 decimals applies when the parameter is missing or blank. A
            ' non-numeric value makes Integer.Parse throw, and the Catch turns that into the
            ' returned message.
            Dim NumDecimaliQuantita As Integer = 2
            If HParameters.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso (HParameters("NUMERODECIMALIQUANTITA") & "").Trim <> "" Then
                NumDecimaliQuantita = Integer.Parse(HParameters("NUMERODECIMALIQUANTITA"))
            End If
            'Nome del file:
            Dim nomefile As String = ""
            Dim PathFileExcel As String = ""
            Dim WorkSheet As ExcelWorksheet = Nothing
            Dim infoFile As System.IO.FileInfo = Nothing
            Dim contarighe As Integer
            Dim codiceDocPerLegame As Integer = 0
            ' The header is read on the transactional connection, so it sees uncommitted work in
            ' DBDataTran. A non-positive Chiave means the note was not found, and nothing further
            ' is produced.
            Dim TestataDDT As FunzioniDDTTrasporto.TestataDDTTrasporto = ObjFunzioniDDTTrasporto.RecuperaTestataDDTTrasporto(DBData, DBDataTran, KDoc)
            If TestataDDT.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataDDTTrasporto_" & KDoc)
            End If
            ' The rows are read on the separate read connection, using the header key just
            ' validated.
            Dim ListaRigheDDT As ArrayList = ObjFunzioniDDTTrasporto.RecuperaRigheDDTTrasporto(DBDataRead, TestataDDT.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "")

            ' The file name is made of the DDT number and the first four characters of DataDDT's
            ' string form. Substring(0, 4) throws if that string is shorter than four characters.
            nomefile = "DOC_USCITA_" & TestataDDT.NumeroDDT & "_" & TestataDDT.DataDDT.ToString.Substring(0, 4) & ".xlsx"
            PathFileExcel = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PWDownload, "GENERIC", "", "", 0, "") & nomefile
            ' Any leftover file with the same name is removed first, so ExcelPackage starts from
            ' an empty workbook instead of opening the old one.
            If System.IO.File.Exists(PathFileExcel) Then System.IO.File.Delete(PathFileExcel)
            infoFile = New System.IO.FileInfo(PathFileExcel)
            Using pck As New ExcelPackage(infoFile)
                WorkSheet = pck.Workbook.Worksheets.Add("DDT")
                'Stili Excel:
                GeneraFile_IXNEZO_Style(WorkSheet, NumDecimaliQuantita)
                ' Row 1 takes the header; the header routine advances the counter to 2 for the
                ' body.
                contarighe = 1

                'Intestazione
                GeneraFile_IXNEZO_Header_DTTR(WorkSheet, contarighe)
                ' A False result from the body routine becomes an exception here. That skips
                ' pck.Save, so no archived file or link is created for a partial sheet.
                If Not GeneraFile_IXNEZO_Body_DTTR(DBData, DBDataTran, DBDataRead, WorkSheet, contarighe, HashCausaliVen, TestataDDT,
                                             ListaRigheDDT, DocConErrore) Then
                    Throw New Exception("er_GeneraXls_Body_DTTR")
                End If
                ' The workbook is written to PathFileExcel only here; the archive call below reads
                ' that path, so Save must come first.
                pck.Save()
            End Using
            ' The archive call returns the new document code; a value of zero or less is treated
            ' as failure. The file is stored with today's date in yyyyMMdd form and linked to
            ' KDoc.
            codiceDocPerLegame = ObjFunzioniDocumentale.SalvaFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, nomefile, PathFileExcel,
                                                                  0, "", "DFLU", KDoc, "", "", Login.Utente, 0, "xlsx",
                                                                  Date.Now.ToString("yyyyMMdd"), FunzioniDocumentale.TipoPercorso.PWArchivio, 0, "", 0)
            If codiceDocPerLegame <= 0 Then
                Throw New Exception("er_SalvaFile")
            End If
            'Leghiamo il documento al documento originale di PW ( in modo da avere lo storico base per il flusso EDI)
            If Not ObjFunzioniElementi.InserisciDocFlussoEDI(DBData, DBDataTran, KDoc, codiceDocPerLegame, ObjAnagraficaFlusso.Codice, "ddttrasporto") Then
                Throw New Exception("er_InserisciDocFlussoEDI_" & codiceDocPerLegame)
            End If

            ' The local workbook is removed only after archiving and linking both succeed. If
            ' either step throws, control jumps to the Catch and the file stays in the download
            ' folder.
            System.IO.File.Delete(PathFileExcel)
            Return ""
        Catch ex As Exception
            ' Errors are logged with the current user before the message is returned.
            Utility.LogRecord(ex, Login.Utente)
            If (ex.Message & "").Trim <> "" Then
                Return ex.Message
            Else
                Return "errore generico"
            End If
        End Try

    End Function
    ''' <summary>
    ''' Writes the fourteen column titles on the row given by ContaRighe, each column 20 wide, then
    ''' advances ContaRighe by one. The column order here must match the order in which the body
    ''' routine writes its values.
    ''' </summary>
    Private Sub GeneraFile_IXNEZO_Header_DTTR(ByRef WorkSheet As ExcelWorksheet, ByRef ContaRighe As Integer)
        Try
            Dim ContaColonna As Integer = 1
            WorkSheet.Column(ContaColonna).Width = 20
            WorkSheet.Cells(ContaRighe, ContaColonna).Value = "CAUS_DOC"
            ContaColonna += 1
            WorkSheet.Column(ContaColonna).Width = 20
            WorkSheet.Cells(ContaRighe, ContaColonna).Value = "NUM_DOC"
            ContaColonna += 1
            WorkSheet.Column(ContaColonna).Width = 20
            WorkSheet.Cells(ContaRighe, ContaColonna).Value = "GMA_DOC"
            ContaColonna += 1
            WorkSheet.Column(ContaColonna).Width = 20
            WorkSheet.Cells(ContaRighe, ContaColonna).Value = "ANAGRAFICA"
            ContaColonna += 1
            WorkSheet.Column(ContaColonna).Width = 20
            WorkSheet.Cells(ContaRighe, ContaColonna).Value = "CAUS_RIGA"
            ContaColonna += 1
            WorkSheet.Column(ContaColonna).Width = 20
            WorkSheet.Cells(ContaRighe, ContaColonna).Value = "ARTICOLO"
            ContaColonna += 1
            WorkSheet.Column(ContaColonna).Width = 20
            WorkSheet.Cells(ContaRighe, ContaColonna).Value = "QTA"
            ContaColonna += 1
            WorkSheet.Column(ContaColonna).Width = 20
            WorkSheet.Cells(ContaRighe, ContaColonna).Value = "MAG_ENT"
            ContaColonna += 1
            WorkSheet.Column(ContaColonna).Width = 20
            WorkSheet.Cells(ContaRighe, ContaColonna).Value = "LOTTO_ENT"
            ContaColonna += 1
            WorkSheet.Column(ContaColonna).Width = 20
            WorkSheet.Cells(ContaRighe, ContaColonna).Value = "SPEZZONE"
            ContaColonna += 1
            WorkSheet.Column(ContaColonna).Width = 20
            WorkSheet.Cells(ContaRighe, ContaColonna).Value = "MAG_USC"
            ContaColonna += 1
            WorkSheet.Column(ContaColonna).Width = 20
            WorkSheet.Cells(ContaRighe, ContaColonna).Value = "LOTTO_USC"
            ContaColonna += 1
            WorkSheet.Column(ContaColonna).Width = 20
            WorkSheet.Cells(ContaRighe, ContaColonna).Value = "NUM_REG_ORD"
            ContaColonna += 1
            WorkSheet.Column(ContaColonna).Width = 20
            WorkSheet.Cells(ContaRighe, ContaColonna).Value = "PROG_RIG_ORD"
            ContaColonna += 1

            ' ContaColonna has already been incremented past the last title, so the styled range
            ' runs from column 1 up to that value.
            WorkSheet.Cells(ContaRighe, 1, ContaRighe, ContaColonna).StyleName = "StyleHeader"
            ContaRighe += 1
        Catch ex As Exception
            ' Exceptions are logged and swallowed, so the caller continues with the row counter as
            ' far as it got.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Appends the data rows starting at ContaRighe and leaves ContaRighe on the first free row. On
    ''' any exception it logs, puts the DDT number into DocConErrore and returns False. When the
    ''' list of rows is Nothing or empty, no rows are written and it returns True.
    ''' </summary>
    Private Function GeneraFile_IXNEZO_Body_DTTR(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection,
                                             ByRef WorkSheet As ExcelWorksheet, ByRef ContaRighe As Integer,
                                             HashCausaliVen As Generic.Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita),
                                             ObjDDTTrasp As FunzioniDDTTrasporto.TestataDDTTrasporto, ListaRigheDDT As ArrayList,
                                             ByRef DocConErrore As String) As Boolean

        ' NumDoc is declared outside the Try so the Catch can report it even if the failure
        ' happens early.
        Dim NumDoc As String = ""
        Try
            Dim ObjFunzioniControlloQualita As New FunzioniControlloQualita(Login)
            Dim ContaColonna As Integer = 1
            Dim ListaPrelievi As ArrayList = Nothing
            Dim CausSpot As FunzioniAnagrafiche.CausaleVendita = Nothing
            Dim ObjTestataLotto As New FunzioniControlloQualita.TestataLotto
            Dim ArrLottiPrelievo As New Generic.Dictionary(Of Integer, FunzioniControlloQualita.TestataLotto)
            Dim CodArticolo As String = ""
            Dim CodLotto As String = ""
            'Recupero numero documento e causale:
            NumDoc = ObjDDTTrasp.NumeroDDT
            ' Indexing the dictionary throws when the header causal is not a key. That is caught
            ' below and yields False. A found entry with a blank Codice is rejected explicitly.
            CausSpot = HashCausaliVen(ObjDDTTrasp.Causale)
            If (CausSpot.Codice & "").Trim = "" Then
                Throw New Exception("er_hashCausVen_" & ObjDDTTrasp.Causale)
            End If
            If Not ListaRigheDDT Is Nothing AndAlso ListaRigheDDT.Count > 0 Then
                ' Each DDT row produces either one worksheet row per withdrawal found for it, or a
                ' single row when there are none.
                For Each RigaDDT As FunzioniDDTTrasporto.RigaDDT In ListaRigheDDT
                    ContaColonna = 1

                    ' Prodotto is split on underscores into article and lot. "ART_L7" gives
                    ' article "ART" and lot "L7"; "A_B_C" gives "A" and "B", and the third part is
                    ' dropped. Without an underscore, the whole code is the article and the lot is
                    ' empty.
                    If (RigaDDT.Prodotto & "").Trim.Contains("_") Then
                        CodArticolo = (RigaDDT.Prodotto & "").Trim.Split("_")(0)
                        CodLotto = (RigaDDT.Prodotto & "").Trim.Split("_")(1)
                    Else
                        CodArticolo = (RigaDDT.Prodotto & "").Trim
                        CodLotto = ""
                    End If
                    ' Withdrawals are searched by this DDT row's key and its origin warehouse. The
                    ' resulting count decides which branch below runs.
                    ListaPrelievi = ObjFunzioniControlloQualita.RecuperaPrelievi(DBDataRead, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTTrasporto, RigaDDT.Chiave, RigaDDT.MagazzinoOrigine, 0)
                    If Not ListaPrelievi Is Nothing AndAlso ListaPrelievi.Count > 0 Then
                        ' Every withdrawal row repeats the values of its DDT row, including
                        ' Quantita; the withdrawal itself supplies none of the cell values.
                        For Each Prelievo As FunzioniControlloQualita.Prelievo In ListaPrelievi
                            ContaColonna = 1
                            'CAUS_DOC
                            WorkSheet.Column(ContaColonna).Width = 20
                            WorkSheet.Cells(ContaRighe, ContaColonna).StyleName = "StyleBlack"

                            ' Row causals are translated to export codes: OCV to CV15, OC15 and OC
                            ' to D15, OCP to BC15 and OTRD to TR15. Any other value is written
                            ' trimmed and unchanged.
                            Select Case (RigaDDT.Causale & "").Trim
                                Case "OCV"
                                    WorkSheet.Cells(ContaRighe, ContaColonna).Value = "CV15"
                                Case "OC15", "OC"
                                    WorkSheet.Cells(ContaRighe, ContaColonna).Value = "D15"
                                Case "OCP"
                                    WorkSheet.Cells(ContaRighe, ContaColonna).Value = "BC15"
                                Case "OTRD"
                                    WorkSheet.Cells(ContaRighe, ContaColonna).Value = "TR15"
                                Case Else
                                    WorkSheet.Cells(ContaRighe, ContaColonna).Value = (RigaDDT.Causale & "").Trim
                            End Select

                            'numero doc
                            ContaColonna += 1
                            WorkSheet.Column(ContaColonna).Width = 20
                            WorkSheet.Cells(ContaRighe, ContaColonna).StyleName = "StyleBlack"
                            WorkSheet.Cells(ContaRighe, ContaColonna).Value = RigaDDT.NumeroDDT
                            'GMA_DOC
                            ContaColonna += 1
                            WorkSheet.Column(ContaColonna).Width = 20
                            WorkSheet.Cells(ContaRighe, ContaColonna).StyleName = "StyleBlackCenterData"
                            ' Only a DataDDT that Utility.IsDate accepts is written; otherwise the
                            ' cell keeps its style but stays empty. ParseExact then expects the
                            ' yyyyMMdd form and writes it out as dd/MM/yyyy text.
                            If Utility.IsDate(RigaDDT.DataDDT) Then
                                WorkSheet.Cells(ContaRighe, ContaColonna).Value = Date.ParseExact(RigaDDT.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                            End If
                            'ANAGRAFICA
                            ContaColonna += 1
                            WorkSheet.Column(ContaColonna).Width = 20
                            WorkSheet.Cells(ContaRighe, ContaColonna).StyleName = "StyleBlack"
                            ' Leading C characters are stripped first, then leading F characters.
                            ' "CF12" becomes "12", "CC5" becomes "5", but "FC12" becomes "C12",
                            ' because the C pass runs before the F is removed.
                            WorkSheet.Cells(ContaRighe, ContaColonna).Value = RigaDDT.CodiceElemento.TrimStart("C").TrimStart("F")
                            'CAUS_RIGA
                            ContaColonna += 1
                            WorkSheet.Column(ContaColonna).Width = 20
                            WorkSheet.Cells(ContaRighe, ContaColonna).StyleName = "StyleBlack"
                            ' The row causal column is always the constant GCM.
                            WorkSheet.Cells(ContaRighe, ContaColonna).Value = "GCM"
                            'ARTICOLO
                            ContaColonna += 1
                            WorkSheet.Column(ContaColonna).Width = 20
                            WorkSheet.Cells(ContaRighe, ContaColonna).StyleName = "StyleBlack"
                            WorkSheet.Cells(ContaRighe, ContaColonna).Value = CodArticolo
                            'QTA
                            ContaColonna += 1
                            WorkSheet.Column(ContaColonna).Width = 20
                            WorkSheet.Cells(ContaRighe, ContaColonna).StyleName = "StyleDecimalBlack_Valori"
                            WorkSheet.Cells(ContaRighe, ContaColonna).Value = RigaDDT.Quantita
                            'MAG_ENT
                            ContaColonna += 1
                            WorkSheet.Column(ContaColonna).Width = 20
                            WorkSheet.Cells(ContaRighe, ContaColonna).StyleName = "StyleBlack"
                            WorkSheet.Cells(ContaRighe, ContaColonna).Value = RigaDDT.MagazzinoOrigine
                            'LOTTO_ENT
                            ContaColonna += 1
                            WorkSheet.Column(ContaColonna).Width = 20
                            WorkSheet.Cells(ContaRighe, ContaColonna).StyleName = "StyleBlack"
                            ' LOTTO_ENT comes from ObjTestataLotto: "XX" when its TipoLotto is
                            ' Fittizio, otherwise its LottoEsterno. The branch with no withdrawals
                            ' writes an empty string here instead.
                            If ObjTestataLotto.TipoLotto = FunzioniControlloQualita.TipoLotto.Fittizio Then
                                WorkSheet.Cells(ContaRighe, ContaColonna).Value = "XX"
                            Else
                                WorkSheet.Cells(ContaRighe, ContaColonna).Value = ObjTestataLotto.LottoEsterno
                            End If
                            'SPEZZONE
                            ContaColonna += 1
                            WorkSheet.Column(ContaColonna).Width = 20
                            WorkSheet.Cells(ContaRighe, ContaColonna).StyleName = "StyleBlack"
                            ' SPEZZONE carries the part of Prodotto after the first underscore,
                            ' worked out above for this DDT row.
                            WorkSheet.Cells(ContaRighe, ContaColonna).Value = CodLotto
                            'MAG_USC
                            ContaColonna += 1
                            WorkSheet.Column(ContaColonna).Width = 20
                            WorkSheet.Cells(ContaRighe, ContaColonna).StyleName = "StyleBlack"
                            WorkSheet.Cells(ContaRighe, ContaColonna).Value = RigaDDT.MagazzinoDestinazione
                            'LOTTO_USC
                            ContaColonna += 1
                            WorkSheet.Column(ContaColonna).Width = 20
                            WorkSheet.Cells(ContaRighe, ContaColonna).StyleName = "StyleBlack"
                            WorkSheet.Cells(ContaRighe, ContaColonna).Value = ""
                            'NUM_REG_ORD
                            ContaColonna += 1
                            WorkSheet.Column(ContaColonna).Width = 20
                            WorkSheet.Cells(ContaRighe, ContaColonna).StyleName = "StyleBlack"
                            WorkSheet.Cells(ContaRighe, ContaColonna).Value = ""
                            'PROG_RIG_ORD
                            ContaColonna += 1
                            WorkSheet.Column(ContaColonna).Width = 20
                            WorkSheet.Cells(ContaRighe, ContaColonna).StyleName = "StyleBlack"
                            'Il Progressivo numero riga è il numero riga x 10
                            WorkSheet.Cells(ContaRighe, ContaColonna).Value = RigaDDT.NumeroRiga * 10
                            ContaColonna += 1
                            ' Moving to the next sheet row keeps the counter shared with the
                            ' caller, because ContaRighe is ByRef.
                            ContaRighe += 1
                        Next
                    Else
                        'CAUS_DOC
                        WorkSheet.Column(ContaColonna).Width = 20
                        WorkSheet.Cells(ContaRighe, ContaColonna).StyleName = "StyleBlack"
                        Select Case (RigaDDT.Causale & "").Trim
                            Case "OCV"
                                WorkSheet.Cells(ContaRighe, ContaColonna).Value = "CV15"
                            Case "OC15", "OC"
                                WorkSheet.Cells(ContaRighe, ContaColonna).Value = "D15"
                            Case "OCP"
                                WorkSheet.Cells(ContaRighe, ContaColonna).Value = "BC15"
                            Case "OTRD"
                                WorkSheet.Cells(ContaRighe, ContaColonna).Value = "TR15"
                            Case Else
                                WorkSheet.Cells(ContaRighe, ContaColonna).Value = (RigaDDT.Causale & "").Trim
                        End Select

                        'numero doc
                        ContaColonna += 1
                        WorkSheet.Column(ContaColonna).Width = 20
                        WorkSheet.Cells(ContaRighe, ContaColonna).StyleName = "StyleBlack"
                        WorkSheet.Cells(ContaRighe, ContaColonna).Value = RigaDDT.NumeroDDT
                        'GMA_DOC
                        ContaColonna += 1
                        WorkSheet.Column(ContaColonna).Width = 20
                        WorkSheet.Cells(ContaRighe, ContaColonna).StyleName = "StyleBlackCenterData"
                        If Utility.IsDate(RigaDDT.DataDDT) Then
                            WorkSheet.Cells(ContaRighe, ContaColonna).Value = Date.ParseExact(RigaDDT.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                        End If
                        'ANAGRAFICA
                        ContaColonna += 1
                        WorkSheet.Column(ContaColonna).Width = 20
                        WorkSheet.Cells(ContaRighe, ContaColonna).StyleName = "StyleBlack"
                        WorkSheet.Cells(ContaRighe, ContaColonna).Value = RigaDDT.CodiceElemento.TrimStart("C").TrimStart("F")
                        'CAUS_RIGA
                        ContaColonna += 1
                        WorkSheet.Column(ContaColonna).Width = 20
                        WorkSheet.Cells(ContaRighe, ContaColonna).StyleName = "StyleBlack"
                        WorkSheet.Cells(ContaRighe, ContaColonna).Value = "GCM"
                        'ARTICOLO
                        ContaColonna += 1
                        WorkSheet.Column(ContaColonna).Width = 20
                        WorkSheet.Cells(ContaRighe, ContaColonna).StyleName = "StyleBlack"
                        WorkSheet.Cells(ContaRighe, ContaColonna).Value = CodArticolo
                        'QTA
                        ContaColonna += 1
                        WorkSheet.Column(ContaColonna).Width = 20
                        WorkSheet.Cells(ContaRighe, ContaColonna).StyleName = "StyleDecimalBlack_Valori"
                        WorkSheet.Cells(ContaRighe, ContaColonna).Value = RigaDDT.Quantita
                        'MAG_ENT
                        ContaColonna += 1
                        WorkSheet.Column(ContaColonna).Width = 20
                        WorkSheet.Cells(ContaRighe, ContaColonna).StyleName = "StyleBlack"
                        WorkSheet.Cells(ContaRighe, ContaColonna).Value = RigaDDT.MagazzinoOrigine
                        'LOTTO_ENT
                        ContaColonna += 1
                        WorkSheet.Column(ContaColonna).Width = 20
                        WorkSheet.Cells(ContaRighe, ContaColonna).StyleName = "StyleBlack"
                        ' LOTTO_ENT is left empty when the row has no withdrawals.
                        WorkSheet.Cells(ContaRighe, ContaColonna).Value = ""
                        'SPEZZONE
                        ContaColonna += 1
                        WorkSheet.Column(ContaColonna).Width = 20
                        WorkSheet.Cells(ContaRighe, ContaColonna).StyleName = "StyleBlack"
                        WorkSheet.Cells(ContaRighe, ContaColonna).Value = CodLotto
                        'MAG_USC
                        ContaColonna += 1
                        WorkSheet.Column(ContaColonna).Width = 20
                        WorkSheet.Cells(ContaRighe, ContaColonna).StyleName = "StyleBlack"
                        WorkSheet.Cells(ContaRighe, ContaColonna).Value = RigaDDT.MagazzinoDestinazione
                        'LOTTO_USC
                        ContaColonna += 1
                        WorkSheet.Column(ContaColonna).Width = 20
                        WorkSheet.Cells(ContaRighe, ContaColonna).StyleName = "StyleBlack"
                        WorkSheet.Cells(ContaRighe, ContaColonna).Value = ""
                        'NUM_REG_ORD
                        ContaColonna += 1
                        WorkSheet.Column(ContaColonna).Width = 20
                        WorkSheet.Cells(ContaRighe, ContaColonna).StyleName = "StyleBlack"
                        WorkSheet.Cells(ContaRighe, ContaColonna).Value = ""
                        'PROG_RIG_ORD
                        ContaColonna += 1
                        WorkSheet.Column(ContaColonna).Width = 20
                        WorkSheet.Cells(ContaRighe, ContaColonna).StyleName = "StyleBlack"
                        'Il Progressivo numero riga è il numero riga x 10
                        WorkSheet.Cells(ContaRighe, ContaColonna).Value = RigaDDT.NumeroRiga * 10
                        ContaColonna += 1
                        ContaRighe += 1
                    End If
                Next
            End If
            ' Reached when every row was written; the caller then saves the package.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The DDT number lets the caller report which document failed, while the returned
            ' False stops the save.
            DocConErrore = NumDoc
            Return False
        End Try
    End Function
#End Region
End Class
