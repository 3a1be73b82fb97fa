' Members of the typed DataSet DDTVendita that its other pieces call, in the shape TypedDataSetGenerator writes.
Partial Public Class DDTVendita
    Inherits Global.System.Data.DataSet
    Private tableDati As DatiDataTable
    Private tableNoteTestata As NoteTestataDataTable
    Private tableNoteRiga As NoteRigaDataTable
    Public Sub New()
        MyBase.New
        Me.BeginInit
        Me.InitClass
        Me.EndInit
    End Sub
    Public ReadOnly Property Dati() As DatiDataTable
        Get
            Return Me.tableDati
        End Get
    End Property
    Public ReadOnly Property NoteTestata() As NoteTestataDataTable
        Get
            Return Me.tableNoteTestata
        End Get
    End Property
    Public ReadOnly Property NoteRiga() As NoteRigaDataTable
        Get
            Return Me.tableNoteRiga
        End Get
    End Property
    Private Sub InitClass()
        Me.DataSetName = "DDTVendita"
        Me.Prefix = ""
        Me.Namespace = "http://tempuri.org/DDTVendita.xsd"
        Me.EnforceConstraints = true
        Me.tableDati = New DatiDataTable()
        MyBase.Tables.Add(Me.tableDati)
        Me.tableNoteTestata = New NoteTestataDataTable()
        MyBase.Tables.Add(Me.tableNoteTestata)
        Me.tableNoteRiga = New NoteRigaDataTable()
        MyBase.Tables.Add(Me.tableNoteRiga)
    End Sub
    Public Delegate Sub DatiRowChangeEventHandler(ByVal sender As Object, ByVal e As DatiRowChangeEvent)
    Public Delegate Sub NoteTestataRowChangeEventHandler(ByVal sender As Object, ByVal e As NoteTestataRowChangeEvent)
    Public Delegate Sub NoteRigaRowChangeEventHandler(ByVal sender As Object, ByVal e As NoteRigaRowChangeEvent)
    Partial Public Class DatiDataTable
        Private columnCHIAVE As Global.System.Data.DataColumn
        Private columnCHIAVEDDT As Global.System.Data.DataColumn
        Private columnRAGIONESOCIALE As Global.System.Data.DataColumn
        Private columnRECAPITO1 As Global.System.Data.DataColumn
        Private columnRECAPITO2 As Global.System.Data.DataColumn
        Private columnTELEFONO1 As Global.System.Data.DataColumn
        Private columnTELEFONO2 As Global.System.Data.DataColumn
        Private columnPARTITAIVA As Global.System.Data.DataColumn
        Private columnCODICEFISCALE As Global.System.Data.DataColumn
        Private columnNUMERODDT As Global.System.Data.DataColumn
        Private columnDATADDT As Global.System.Data.DataColumn
        Private columnINTESTATARIO As Global.System.Data.DataColumn
        Private columnRAGCLIESPED As Global.System.Data.DataColumn
        Private columnPARTIVACLIESPED As Global.System.Data.DataColumn
        Private columnCODFISCCLIESPED As Global.System.Data.DataColumn
        Private columnRAGCLIEFATT As Global.System.Data.DataColumn
        Private columnDESCCAUS As Global.System.Data.DataColumn
        Private columnDESCMODCONS As Global.System.Data.DataColumn
        Private columnDESCMODSPED As Global.System.Data.DataColumn
        Private columnDESCMODPAG As Global.System.Data.DataColumn
        Private columnASPETTOESTERIOREDEIBENI1 As Global.System.Data.DataColumn
        Private columnASPETTOESTERIOREDEIBENI2 As Global.System.Data.DataColumn
        Private columnCOLLI As Global.System.Data.DataColumn
        Private columnPESONETTO As Global.System.Data.DataColumn
        Private columnPESOLORDO As Global.System.Data.DataColumn
        Private columnCODICEARTICOLO As Global.System.Data.DataColumn
        Private columnDESCRIZIONEARTICOLO As Global.System.Data.DataColumn
        Private columnTIPORIGA As Global.System.Data.DataColumn
        Private columnUM As Global.System.Data.DataColumn
        Private columnQUANTITA As Global.System.Data.DataColumn
        Private columnUMVEN As Global.System.Data.DataColumn
        Private columnQTAVEN As Global.System.Data.DataColumn
        Private columnCCIAA As Global.System.Data.DataColumn
        Private columnCAPSOCIALE As Global.System.Data.DataColumn
        Private columnNOTARIGA As Global.System.Data.DataColumn
        Private columnNOTATESTATA As Global.System.Data.DataColumn
        Private columnNOTAFONDO As Global.System.Data.DataColumn
        Private columnDATAORASPEDIZIONE As Global.System.Data.DataColumn
        Private columnCAUSALE As Global.System.Data.DataColumn
        Private columnMODALITACONSEGNA As Global.System.Data.DataColumn
        Private columnMODALITASPEDIZIONE As Global.System.Data.DataColumn
        Private columnMODALITAPAGAMENTO As Global.System.Data.DataColumn
        Private columnINDIRIZZO As Global.System.Data.DataColumn
        Private columnCIVICO As Global.System.Data.DataColumn
        Private columnLOCALITA As Global.System.Data.DataColumn
        Private columnPROVINCIA As Global.System.Data.DataColumn
        Private columnTELEFONO As Global.System.Data.DataColumn
        Private columnINDIRIZZOFATT As Global.System.Data.DataColumn
        Private columnCIVICOFATT As Global.System.Data.DataColumn
        Private columnLOCALITAFATT As Global.System.Data.DataColumn
        Private columnPROVINCIAFATT As Global.System.Data.DataColumn
        Private columnCAP As Global.System.Data.DataColumn
        Private columnCAPFATT As Global.System.Data.DataColumn
        Private columnVETTOREINDIRIZZO As Global.System.Data.DataColumn
        Private columnVETTORECIVICO As Global.System.Data.DataColumn
        Private columnVETTORELOCALITA As Global.System.Data.DataColumn
        Private columnVETTOREPROVINCIA As Global.System.Data.DataColumn
        Private columnVETTORERAGIONE As Global.System.Data.DataColumn
        Private columnTELEFONOFATT As Global.System.Data.DataColumn
        Private columnCOLLISFUSI As Global.System.Data.DataColumn
        Private columnPALLET As Global.System.Data.DataColumn
        Private columnPARTIVACLIEFATT As Global.System.Data.DataColumn
        Private columnCODFISCCLIEFATT As Global.System.Data.DataColumn
        Private columnAIRP_CODSMALTIMENTOMANDRINO As Global.System.Data.DataColumn
        Private columnAIRP_CODSMALTIMENTOPRODOTTO As Global.System.Data.DataColumn
        Private columnAIRP_CODSMALTIMENTOSACCO As Global.System.Data.DataColumn
        Private columnRIFERIMENTICLIENTE As Global.System.Data.DataColumn
        Private columnDATARIFERIMENTICLIENTE As Global.System.Data.DataColumn
        Private columnLOTTIESTERNI As Global.System.Data.DataColumn
        Private columnVETTORECAP As Global.System.Data.DataColumn
        Private columnDETTAGLIRITIRO As Global.System.Data.DataColumn
        Private columnPEZZICONF As Global.System.Data.DataColumn
        Private columnLIVELLOPROD As Global.System.Data.DataColumn
        Private columnHARP_QTAPREL As Global.System.Data.DataColumn
        Private columnHARP_LOTTO As Global.System.Data.DataColumn
        Private columnTOTALEVOLUME As Global.System.Data.DataColumn
        Private columnORDINAMENTO As Global.System.Data.DataColumn
        Public Sub New()
            MyBase.New
            Me.TableName = "Dati"
            Me.BeginInit
            Me.InitClass
            Me.EndInit
        End Sub
        Public ReadOnly Property CHIAVEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCHIAVE
            End Get
        End Property
        Public ReadOnly Property CHIAVEDDTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCHIAVEDDT
            End Get
        End Property
        Public ReadOnly Property RAGIONESOCIALEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRAGIONESOCIALE
            End Get
        End Property
        Public ReadOnly Property RECAPITO1Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnRECAPITO1
            End Get
        End Property
        Public ReadOnly Property RECAPITO2Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnRECAPITO2
            End Get
        End Property
        Public ReadOnly Property TELEFONO1Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnTELEFONO1
            End Get
        End Property
        Public ReadOnly Property TELEFONO2Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnTELEFONO2
            End Get
        End Property
        Public ReadOnly Property PARTITAIVAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPARTITAIVA
            End Get
        End Property
        Public ReadOnly Property CODICEFISCALEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODICEFISCALE
            End Get
        End Property
        Public ReadOnly Property NUMERODDTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNUMERODDT
            End Get
        End Property
        Public ReadOnly Property DATADDTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDATADDT
            End Get
        End Property
        Public ReadOnly Property INTESTATARIOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINTESTATARIO
            End Get
        End Property
        Public ReadOnly Property RAGCLIESPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRAGCLIESPED
            End Get
        End Property
        Public ReadOnly Property PARTIVACLIESPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPARTIVACLIESPED
            End Get
        End Property
        Public ReadOnly Property CODFISCCLIESPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODFISCCLIESPED
            End Get
        End Property
        Public ReadOnly Property RAGCLIEFATTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRAGCLIEFATT
            End Get
        End Property
        Public ReadOnly Property DESCCAUSColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCCAUS
            End Get
        End Property
        Public ReadOnly Property DESCMODCONSColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCMODCONS
            End Get
        End Property
        Public ReadOnly Property DESCMODSPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCMODSPED
            End Get
        End Property
        Public ReadOnly Property DESCMODPAGColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCMODPAG
            End Get
        End Property
        Public ReadOnly Property ASPETTOESTERIOREDEIBENI1Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnASPETTOESTERIOREDEIBENI1
            End Get
        End Property
        Public ReadOnly Property ASPETTOESTERIOREDEIBENI2Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnASPETTOESTERIOREDEIBENI2
            End Get
        End Property
        Public ReadOnly Property COLLIColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCOLLI
            End Get
        End Property
        Public ReadOnly Property PESONETTOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPESONETTO
            End Get
        End Property
        Public ReadOnly Property PESOLORDOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPESOLORDO
            End Get
        End Property
        Public ReadOnly Property CODICEARTICOLOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODICEARTICOLO
            End Get
        End Property
        Public ReadOnly Property DESCRIZIONEARTICOLOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCRIZIONEARTICOLO
            End Get
        End Property
        Public ReadOnly Property TIPORIGAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTIPORIGA
            End Get
        End Property
        Public ReadOnly Property UMColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnUM
            End Get
        End Property
        Public ReadOnly Property QUANTITAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnQUANTITA
            End Get
        End Property
        Public ReadOnly Property UMVENColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnUMVEN
            End Get
        End Property
        Public ReadOnly Property QTAVENColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnQTAVEN
            End Get
        End Property
        Public ReadOnly Property CCIAAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCCIAA
            End Get
        End Property
        Public ReadOnly Property CAPSOCIALEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCAPSOCIALE
            End Get
        End Property
        Public ReadOnly Property NOTARIGAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNOTARIGA
            End Get
        End Property
        Public ReadOnly Property NOTATESTATAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNOTATESTATA
            End Get
        End Property
        Public ReadOnly Property NOTAFONDOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNOTAFONDO
            End Get
        End Property
        Public ReadOnly Property DATAORASPEDIZIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDATAORASPEDIZIONE
            End Get
        End Property
        Public ReadOnly Property CAUSALEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCAUSALE
            End Get
        End Property
        Public ReadOnly Property MODALITACONSEGNAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMODALITACONSEGNA
            End Get
        End Property
        Public ReadOnly Property MODALITASPEDIZIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMODALITASPEDIZIONE
            End Get
        End Property
        Public ReadOnly Property MODALITAPAGAMENTOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMODALITAPAGAMENTO
            End Get
        End Property
        Public ReadOnly Property INDIRIZZOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINDIRIZZO
            End Get
        End Property
        Public ReadOnly Property CIVICOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCIVICO
            End Get
        End Property
        Public ReadOnly Property LOCALITAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLOCALITA
            End Get
        End Property
        Public ReadOnly Property PROVINCIAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPROVINCIA
            End Get
        End Property
        Public ReadOnly Property TELEFONOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTELEFONO
            End Get
        End Property
        Public ReadOnly Property INDIRIZZOFATTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINDIRIZZOFATT
            End Get
        End Property
        Public ReadOnly Property CIVICOFATTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCIVICOFATT
            End Get
        End Property
        Public ReadOnly Property LOCALITAFATTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLOCALITAFATT
            End Get
        End Property
        Public ReadOnly Property PROVINCIAFATTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPROVINCIAFATT
            End Get
        End Property
        Public ReadOnly Property CAPColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCAP
            End Get
        End Property
        Public ReadOnly Property CAPFATTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCAPFATT
            End Get
        End Property
        Public ReadOnly Property VETTOREINDIRIZZOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnVETTOREINDIRIZZO
            End Get
        End Property
        Public ReadOnly Property VETTORECIVICOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnVETTORECIVICO
            End Get
        End Property
        Public ReadOnly Property VETTORELOCALITAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnVETTORELOCALITA
            End Get
        End Property
        Public ReadOnly Property VETTOREPROVINCIAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnVETTOREPROVINCIA
            End Get
        End Property
        Public ReadOnly Property VETTORERAGIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnVETTORERAGIONE
            End Get
        End Property
        Public ReadOnly Property TELEFONOFATTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTELEFONOFATT
            End Get
        End Property
        Public ReadOnly Property COLLISFUSIColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCOLLISFUSI
            End Get
        End Property
        Public ReadOnly Property PALLETColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPALLET
            End Get
        End Property
        Public ReadOnly Property PARTIVACLIEFATTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPARTIVACLIEFATT
            End Get
        End Property
        Public ReadOnly Property CODFISCCLIEFATTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODFISCCLIEFATT
            End Get
        End Property
        Public Event DatiRowChanging As DatiRowChangeEventHandler
        Public Event DatiRowChanged As DatiRowChangeEventHandler
        Public Event DatiRowDeleting As DatiRowChangeEventHandler
        Public Event DatiRowDeleted As DatiRowChangeEventHandler
    End Class
    Public Class DatiRowChangeEvent
        Inherits Global.System.EventArgs
        Private eventRow As DatiRow
        Private eventAction As Global.System.Data.DataRowAction
        Public Sub New(ByVal row As DatiRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub
        Public ReadOnly Property Row() As DatiRow
            Get
                Return Me.eventRow
            End Get
        End Property
        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class
    Public Class NoteTestataRow
        Inherits Global.System.Data.DataRow
        Private tableNoteTestata As NoteTestataDataTable
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableNoteTestata = CType(Me.Table,NoteTestataDataTable)
        End Sub
    End Class
    Public Class NoteTestataRowChangeEvent
        Inherits Global.System.EventArgs
        Private eventRow As NoteTestataRow
        Private eventAction As Global.System.Data.DataRowAction
        Public Sub New(ByVal row As NoteTestataRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub
        Public ReadOnly Property Row() As NoteTestataRow
            Get
                Return Me.eventRow
            End Get
        End Property
        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class
    Public Class NoteRigaRow
        Inherits Global.System.Data.DataRow
        Private tableNoteRiga As NoteRigaDataTable
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableNoteRiga = CType(Me.Table,NoteRigaDataTable)
        End Sub
    End Class
    Public Class NoteRigaRowChangeEvent
        Inherits Global.System.EventArgs
        Private eventRow As NoteRigaRow
        Private eventAction As Global.System.Data.DataRowAction
        Public Sub New(ByVal row As NoteRigaRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub
        Public ReadOnly Property Row() As NoteRigaRow
            Get
                Return Me.eventRow
            End Get
        End Property
        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class
End Class
