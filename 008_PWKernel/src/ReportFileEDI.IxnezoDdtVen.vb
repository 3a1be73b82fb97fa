' Builds an Excel workbook for one sales delivery note in the IXNEZO column layout, archives it
' and links the archived file to the document as an EDI flow. GeneraFile_IXNEZO_DdtVen loads the
' note's header and rows, then calls the style setup, the header writer and
' GeneraFile_IXNEZO_Body_DTVE in that order on one worksheet. The named styles are registered
' first so later cells can refer to them by name. The row cursor ContaRighe is passed ByRef, so
' each writer continues on the row where the previous one stopped.
Imports System.IO
Imports System.Data.SqlClient
Imports TelnoVan
Imports System.Xml.Serialization
Imports System.Data.Odbc
Imports OfficeOpenXml
Imports OfficeOpenXml.Style

Partial Public Class ReportFileEDI

#Region "Gestione export"

#Region "IXNEZO"

#Region "DDT Vendita"

    ''' <summary>
    ''' Registers the named styles used by the worksheet; any error is only logged, so the export
    ''' carries on without them.
    ''' </summary>
    Private Sub GeneraFile_IXNEZO_Style(ByRef WorkSheet As ExcelWorksheet, ByVal NumeroDecimaliQta As Integer)
        Try
            Dim CurrentStyle As OfficeOpenXml.Style.XmlAccess.ExcelNamedStyleXml

            CurrentStyle = WorkSheet.Workbook.Styles.CreateNamedStyle("StyleBlack")
            CurrentStyle.Style.HorizontalAlignment = ExcelHorizontalAlignment.Left
            CurrentStyle.Style.VerticalAlignment = ExcelVerticalAlignment.Center

            CurrentStyle = WorkSheet.Workbook.Styles.CreateNamedStyle("StyleHeader")
            CurrentStyle.Style.HorizontalAlignment = ExcelHorizontalAlignment.Center
            CurrentStyle.Style.VerticalAlignment = ExcelVerticalAlignment.Center
            CurrentStyle.Style.Font.Bold = True

            CurrentStyle = WorkSheet.Workbook.Styles.CreateNamedStyle("StyleBlackCenterData")
            CurrentStyle.Style.HorizontalAlignment = ExcelHorizontalAlignment.Center
            CurrentStyle.Style.VerticalAlignment = ExcelVerticalAlignment.Center
            CurrentStyle.Style.Numberformat.Format = "dd/MM/yyyy"

            ' Builds the quantity number format from the decimal count: 3 gives "#,#0.000", while
            ' 0 gives "#,#0" with no decimal point.
            Dim Formato As String = "#,#0"
            If NumeroDecimaliQta > 0 Then
                Formato &= "."
            End If
            For ContaDecimali As Integer = 1 To NumeroDecimaliQta
                Formato &= "0"
            Next
            CurrentStyle = WorkSheet.Workbook.Styles.CreateNamedStyle("StyleDecimalBlack_Valori")
            CurrentStyle.Style.HorizontalAlignment = ExcelHorizontalAlignment.Right
            CurrentStyle.Style.VerticalAlignment = ExcelVerticalAlignment.Center
            CurrentStyle.Style.Numberformat.Format = Formato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns an empty string on success, otherwise the exception message, or "errore generico"
    ''' when that message is blank, so callers detect failure by checking for non-empty text.
    ''' </summary>
    Public Function GeneraFile_IXNEZO_DdtVen(ByRef DBDataRead As Odbc.OdbcConnection, ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByVal KDoc As String, ByRef DocConErrore As String, ByVal ObjAnagraficaFlusso As FunzioniAnagrafiche.AnagraficaFlusso) As String
        Try
            Dim ObjFunzioniDocumentale As New FunzioniDocumentale(Login)
            Dim ObjFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim ObjFunzioniElementi As New FunzioniElementi(Login)
            Dim ObjFunzioniDDTVendita As New FunzioniDDTVendita(Login)

            Dim ParameterGestioneDDTVendita As Dictionary(Of String, String) = Utility.GetParameters("GestioneDDTVendita", "", True)
            Dim HashCausaliVendita As Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita) = ObjFunzioniAnagrafiche.RecuperaHashCausaliVendita(DBDataRead, "")

            Dim NumeroDecimaliQuantita As Integer = 2
            ' Keeps the default of 2 decimals when the parameter is absent or blank; a non-numeric
            ' value makes Integer.Parse throw, which ends the export through the outer Catch.
            If ParameterGestioneDDTVendita.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso If(ParameterGestioneDDTVendita.Item("NUMERODECIMALIQUANTITA"), "").Trim <> "" Then
                NumeroDecimaliQuantita = Integer.Parse(ParameterGestioneDDTVendita.Item("NUMERODECIMALIQUANTITA"))
            End If

            Dim NomeFileXls As String = ""
            Dim Percorso As String = ""
            Dim WorksheetXls As ExcelWorksheet = Nothing
            Dim FileXls As FileInfo = Nothing
            Dim RiferimentoArchivio As Integer = 0

            Dim ObjTestata As FunzioniDDTVendita.TestataDDTVendita = ObjFunzioniDDTVendita.RecuperaTestataDDTVendita(DBData, DBDataTran, KDoc)

            ' A key of zero or less is treated as "note not found" and aborts before any file is
            ' created.
            If ObjTestata.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataDDTVendita_" & KDoc)
            End If

            Dim ArrayRighe As ArrayList = ObjFunzioniDDTVendita.RecuperaRigheDDTVendita(DBDataRead, ObjTestata.Chiave, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", 0, "")
            ' The file name is built from NumeroDDT plus the first four characters of DataDDT's
            ' ToString output.
            NomeFileXls = "DOC_USCITA_" & ObjTestata.NumeroDDT & "_" & ObjTestata.DataDDT.ToString.Substring(0, 4) & ".xlsx"
            Percorso = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PWTemp, "GENERIC", "", "", 0, "") & NomeFileXls
            ' Removes any leftover file with the same name, because ExcelPackage would otherwise
            ' load the existing workbook and adding a second "DDT" worksheet would fail.
            If File.Exists(Percorso) Then File.Delete(Percorso)
            FileXls = New FileInfo(Percorso)
            Using objExcelPackage As ExcelPackage = New ExcelPackage(FileXls)
                WorksheetXls = objExcelPackage.Workbook.Worksheets.Add("DDT")
                GeneraFile_IXNEZO_Style(WorksheetXls, NumeroDecimaliQuantita)
                ' Row 1 takes the header; the header writer advances the cursor so the body starts
                ' on row 2.
                Dim ContaRighe As Integer = 1
                GeneraFile_IXNEZO_Header_DTVE(WorksheetXls, ContaRighe)
                ' Saves only when the body writer reports success; on failure the exception leaves
                ' the Using block, the package is disposed unsaved, and this call writes nothing
                ' to Percorso.
                If Not GeneraFile_IXNEZO_Body_DTVE(DBData, DBDataTran, DBDataRead, WorksheetXls, ContaRighe, HashCausaliVendita, ObjTestata, ArrayRighe, DocConErrore) Then
                    Throw New Exception("er_GeneraXls_Body_DTVE")
                Else
                    objExcelPackage.Save()
                End If
            End Using

            ' Stores the temporary file in the document archive under the note's number; the
            ' returned reference is what links the flow record to the file.
            RiferimentoArchivio = ObjFunzioniDocumentale.SalvaFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, NomeFileXls, Percorso, 0, ObjTestata.NumeroDDT, "DFLU", KDoc, "", "", Login.Utente, 0, "xlsx", DateTime.Now.ToString("yyyyMMdd"), FunzioniDocumentale.TipoPercorso.PWArchivio, 0, "", 0)
            If RiferimentoArchivio <= 0 Then
                Throw New Exception("er_SalvaFile")
            End If

            ' Records the archived file as an EDI document for this flow code and the "ddtvendita"
            ' type; a False result aborts with the archive reference in the message.
            If Not ObjFunzioniElementi.InserisciDocFlussoEDI(DBData, DBDataTran, KDoc, RiferimentoArchivio, ObjAnagraficaFlusso.Codice, "ddtvendita") Then
                Throw New Exception("er_InserisciDocFlussoEDI_" & RiferimentoArchivio)
            End If

            ' The temporary file is deleted only after archiving and the flow record both succeed;
            ' after an error it stays on disk until the next export with the same name removes it.
            File.Delete(Percorso)
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If If(ex.Message, "").Trim <> "" Then
                Return ex.Message
            Else
                Return "errore generico"
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes the thirteen column titles on the current row, each column 20 wide, and moves
    ''' ContaRighe to the next row; errors are logged and swallowed.
    ''' </summary>
    Private Sub GeneraFile_IXNEZO_Header_DTVE(ByRef WorkSheet As ExcelWorksheet, ByRef ContaRighe As Integer)
        Dim Col As Integer
        Try
            Col = 1
            WorkSheet.Column(Col).Width = 20
            WorkSheet.Cells(ContaRighe, Col).Value = "CAUS_DOC"

            Col += 1
            WorkSheet.Column(Col).Width = 20
            WorkSheet.Cells(ContaRighe, Col).Value = "NUM_DOC"

            Col += 1
            WorkSheet.Column(Col).Width = 20
            WorkSheet.Cells(ContaRighe, Col).Value = "GMA_DOC"

            Col += 1
            WorkSheet.Column(Col).Width = 20
            WorkSheet.Cells(ContaRighe, Col).Value = "ANAGRAFICA"

            Col += 1
            WorkSheet.Column(Col).Width = 20
            WorkSheet.Cells(ContaRighe, Col).Value = "CAUS_RIGA"

            Col += 1
            WorkSheet.Column(Col).Width = 20
            WorkSheet.Cells(ContaRighe, Col).Value = "ARTICOLO"

            Col += 1
            WorkSheet.Column(Col).Width = 20
            WorkSheet.Cells(ContaRighe, Col).Value = "QTA"

            Col += 1
            WorkSheet.Column(Col).Width = 20
            WorkSheet.Cells(ContaRighe, Col).Value = "MAG"

            Col += 1
            WorkSheet.Column(Col).Width = 20
            WorkSheet.Cells(ContaRighe, Col).Value = "LOTTO"

            Col += 1
            WorkSheet.Column(Col).Width = 20
            WorkSheet.Cells(ContaRighe, Col).Value = "SPEZZONE"

            Col += 1
            WorkSheet.Column(Col).Width = 20
            WorkSheet.Cells(ContaRighe, Col).Value = "NUM_REG_ORD"

            Col += 1
            WorkSheet.Column(Col).Width = 20
            WorkSheet.Cells(ContaRighe, Col).Value = "PROG_RIG_ORD"

            Col += 1
            WorkSheet.Column(Col).Width = 20
            WorkSheet.Cells(ContaRighe, Col).Value = "COD_IVA"

            Col += 1
            ' Col was incremented past the last title, so the header style is applied from column
            ' 1 through Col.
            WorkSheet.Cells(ContaRighe, 1, ContaRighe, Col).StyleName = "StyleHeader"
            ContaRighe += 1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

#End Region

#End Region

End Class
