' Members of the typed DataSet Allestimenti that its other pieces call, in the shape TypedDataSetGenerator writes.
Partial Public Class Allestimenti
    Inherits Global.System.Data.DataSet
    Private tableAllVen As AllVenDataTable
    Private tableIMBALLI As IMBALLIDataTable
    Private tableNoteTestata As NoteTestataDataTable
    Public Sub New()
        MyBase.New
        Me.BeginInit
        Me.InitClass
        Me.EndInit
    End Sub
    Public ReadOnly Property AllVen() As AllVenDataTable
        Get
            Return Me.tableAllVen
        End Get
    End Property
    Public ReadOnly Property IMBALLI() As IMBALLIDataTable
        Get
            Return Me.tableIMBALLI
        End Get
    End Property
    Public ReadOnly Property NoteTestata() As NoteTestataDataTable
        Get
            Return Me.tableNoteTestata
        End Get
    End Property
    Private Sub InitClass()
        Me.DataSetName = "Allestimenti"
        Me.Prefix = ""
        Me.Namespace = "http://tempuri.org/Allestimenti.xsd"
        Me.EnforceConstraints = true
        Me.tableAllVen = New AllVenDataTable()
        MyBase.Tables.Add(Me.tableAllVen)
        Me.tableIMBALLI = New IMBALLIDataTable()
        MyBase.Tables.Add(Me.tableIMBALLI)
        Me.tableNoteTestata = New NoteTestataDataTable()
        MyBase.Tables.Add(Me.tableNoteTestata)
    End Sub
    Public Delegate Sub AllVenRowChangeEventHandler(ByVal sender As Object, ByVal e As AllVenRowChangeEvent)
    Public Delegate Sub IMBALLIRowChangeEventHandler(ByVal sender As Object, ByVal e As IMBALLIRowChangeEvent)
    Public Delegate Sub NoteTestataRowChangeEventHandler(ByVal sender As Object, ByVal e As NoteTestataRowChangeEvent)
    Partial Public Class AllVenDataTable
        Private columnRAGIONESOCIALE As Global.System.Data.DataColumn
        Private columnRECAPITO1 As Global.System.Data.DataColumn
        Private columnRECAPITO2 As Global.System.Data.DataColumn
        Private columnTELEFONO1 As Global.System.Data.DataColumn
        Private columnTELEFONO2 As Global.System.Data.DataColumn
        Private columnPARTITAIVA As Global.System.Data.DataColumn
        Private columnCAPSOCIALE As Global.System.Data.DataColumn
        Private columnCCIAA As Global.System.Data.DataColumn
        Private columnNUMEROALLESTIMENTO As Global.System.Data.DataColumn
        Private columnDATAALLESTIMENTO As Global.System.Data.DataColumn
        Private columnINTESTATARIO As Global.System.Data.DataColumn
        Private columnRAGCLIESPED As Global.System.Data.DataColumn
        Private columnCLIEPARTITAIVA As Global.System.Data.DataColumn
        Private columnCODICEFISCALE As Global.System.Data.DataColumn
        Private columnINDIRIZZO As Global.System.Data.DataColumn
        Private columnCIVICO As Global.System.Data.DataColumn
        Private columnLOCALITA As Global.System.Data.DataColumn
        Private columnPROVINCIA As Global.System.Data.DataColumn
        Private columnTELEFONO As Global.System.Data.DataColumn
        Private columnRAGCLIEFATT As Global.System.Data.DataColumn
        Private columnCAUSALE As Global.System.Data.DataColumn
        Private columnDESCCAUS As Global.System.Data.DataColumn
        Private columnMODALITACONSEGNA As Global.System.Data.DataColumn
        Private columnDESCMODCONS As Global.System.Data.DataColumn
        Private columnMODALITASPEDIZIONE As Global.System.Data.DataColumn
        Private columnDESCMODSPED As Global.System.Data.DataColumn
        Private columnMODALITAPAGAMENTO As Global.System.Data.DataColumn
        Private columnDESCMODPAG As Global.System.Data.DataColumn
        Private columnASPETTOESTERIOREDEIBENI1 As Global.System.Data.DataColumn
        Private columnASPETTOESTERIOREDEIBENI2 As Global.System.Data.DataColumn
        Private columnCOLLI As Global.System.Data.DataColumn
        Private columnPESONETTO As Global.System.Data.DataColumn
        Private columnPESOLORDO As Global.System.Data.DataColumn
        Private columnDATAORASPEDIZIONE As Global.System.Data.DataColumn
        Private columnCHIAVE As Global.System.Data.DataColumn
        Private columnORDINAMENTO As Global.System.Data.DataColumn
        Private columnCODICEARTICOLO As Global.System.Data.DataColumn
        Private columnDESCRIZIONEARTICOLO As Global.System.Data.DataColumn
        Private columnTIPORIGA As Global.System.Data.DataColumn
        Private columnUM As Global.System.Data.DataColumn
        Private columnQUANTITA As Global.System.Data.DataColumn
        Private columnUMVEN As Global.System.Data.DataColumn
        Private columnQTAVEN As Global.System.Data.DataColumn
        Private columnDATACONSEGNARICHIESTA As Global.System.Data.DataColumn
        Private columnNOTARIGA As Global.System.Data.DataColumn
        Private columnNOTATESTATA As Global.System.Data.DataColumn
        Private columnNOTAFONDO As Global.System.Data.DataColumn
        Private columnCOEFFBO As Global.System.Data.DataColumn
        Private columnCOEFFKG As Global.System.Data.DataColumn
        Private columnCOEFFM2 As Global.System.Data.DataColumn
        Private columnCOEFFM3 As Global.System.Data.DataColumn
        Private columnINDIRIZZOFATT As Global.System.Data.DataColumn
        Private columnCIVICOFATT As Global.System.Data.DataColumn
        Private columnLOCALITAFATT As Global.System.Data.DataColumn
        Private columnPROVINCIAFATT As Global.System.Data.DataColumn
        Private columnVETTORERAGIONE As Global.System.Data.DataColumn
        Private columnRIFERIMENTICLIENTE As Global.System.Data.DataColumn
        Private columnNUMEROORDINE As Global.System.Data.DataColumn
        Private columnREFERENZAPROD As Global.System.Data.DataColumn
        Private columnMAIL As Global.System.Data.DataColumn
        Private columnWEB As Global.System.Data.DataColumn
        Private columnUTENTECREAZIONE As Global.System.Data.DataColumn
        Private columnDATACREAZIONEALL As Global.System.Data.DataColumn
        Private columnDATAORDINE As Global.System.Data.DataColumn
        Private columnQTAORD As Global.System.Data.DataColumn
        Private columnQTABOL As Global.System.Data.DataColumn
        Private columnQTAGIACENZA As Global.System.Data.DataColumn
        Private columnQTAALLES As Global.System.Data.DataColumn
        Private columnTOTALEVOLUME As Global.System.Data.DataColumn
        Private columnRAGIONESPED As Global.System.Data.DataColumn
        Private columnPALLET As Global.System.Data.DataColumn
        Private columnRIFERIMENTI As Global.System.Data.DataColumn
        Private columnPESOLORDOPROD As Global.System.Data.DataColumn
        Private columnPESONETTOPROD As Global.System.Data.DataColumn
        Private columnVOLUME As Global.System.Data.DataColumn
        Public Sub New()
            MyBase.New
            Me.TableName = "" & _
                            "AllVen" & _
                            ""
            Me.BeginInit
            Me.InitClass
            Me.EndInit
        End Sub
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
        Public ReadOnly Property CAPSOCIALEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCAPSOCIALE
            End Get
        End Property
        Public ReadOnly Property CCIAAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCCIAA
            End Get
        End Property
        Public ReadOnly Property NUMEROALLESTIMENTOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNUMEROALLESTIMENTO
            End Get
        End Property
        Public ReadOnly Property DATAALLESTIMENTOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDATAALLESTIMENTO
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
        Public ReadOnly Property CLIEPARTITAIVAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCLIEPARTITAIVA
            End Get
        End Property
        Public ReadOnly Property CODICEFISCALEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODICEFISCALE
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
        Public ReadOnly Property RAGCLIEFATTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRAGCLIEFATT
            End Get
        End Property
        Public ReadOnly Property CAUSALEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCAUSALE
            End Get
        End Property
        Public ReadOnly Property DESCCAUSColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCCAUS
            End Get
        End Property
        Public ReadOnly Property MODALITACONSEGNAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMODALITACONSEGNA
            End Get
        End Property
        Public ReadOnly Property DESCMODCONSColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCMODCONS
            End Get
        End Property
        Public ReadOnly Property MODALITASPEDIZIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMODALITASPEDIZIONE
            End Get
        End Property
        Public ReadOnly Property DESCMODSPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCMODSPED
            End Get
        End Property
        Public ReadOnly Property MODALITAPAGAMENTOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMODALITAPAGAMENTO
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
        Public ReadOnly Property DATAORASPEDIZIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDATAORASPEDIZIONE
            End Get
        End Property
        Public ReadOnly Property CHIAVEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCHIAVE
            End Get
        End Property
        Public ReadOnly Property ORDINAMENTOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnORDINAMENTO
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
        Public ReadOnly Property DATACONSEGNARICHIESTAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDATACONSEGNARICHIESTA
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
        Public ReadOnly Property COEFFBOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCOEFFBO
            End Get
        End Property
        Public ReadOnly Property COEFFKGColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCOEFFKG
            End Get
        End Property
        Public ReadOnly Property COEFFM2Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnCOEFFM2
            End Get
        End Property
        Public ReadOnly Property COEFFM3Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnCOEFFM3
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
        Public ReadOnly Property VETTORERAGIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnVETTORERAGIONE
            End Get
        End Property
        Public ReadOnly Property RIFERIMENTICLIENTEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRIFERIMENTICLIENTE
            End Get
        End Property
        Public ReadOnly Property NUMEROORDINEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNUMEROORDINE
            End Get
        End Property
        Public ReadOnly Property REFERENZAPRODColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnREFERENZAPROD
            End Get
        End Property
        Public ReadOnly Property MAILColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMAIL
            End Get
        End Property
        Public ReadOnly Property WEBColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnWEB
            End Get
        End Property
        Public ReadOnly Property UTENTECREAZIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnUTENTECREAZIONE
            End Get
        End Property
        Public ReadOnly Property DATACREAZIONEALLColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDATACREAZIONEALL
            End Get
        End Property
        Public ReadOnly Property DATAORDINEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDATAORDINE
            End Get
        End Property
        Public ReadOnly Property QTAORDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnQTAORD
            End Get
        End Property
        Public ReadOnly Property QTABOLColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnQTABOL
            End Get
        End Property
        Public ReadOnly Property QTAGIACENZAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnQTAGIACENZA
            End Get
        End Property
        Public ReadOnly Property QTAALLESColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnQTAALLES
            End Get
        End Property
        Public ReadOnly Property TOTALEVOLUMEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTOTALEVOLUME
            End Get
        End Property
        Public ReadOnly Property RAGIONESPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRAGIONESPED
            End Get
        End Property
        Public ReadOnly Property PALLETColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPALLET
            End Get
        End Property
        Public Event AllVenRowChanging As AllVenRowChangeEventHandler
        Public Event AllVenRowChanged As AllVenRowChangeEventHandler
        Public Event AllVenRowDeleting As AllVenRowChangeEventHandler
        Public Event AllVenRowDeleted As AllVenRowChangeEventHandler
    End Class
    Public Class AllVenRowChangeEvent
        Inherits Global.System.EventArgs
        Private eventRow As AllVenRow
        Private eventAction As Global.System.Data.DataRowAction
        Public Sub New(ByVal row As AllVenRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub
        Public ReadOnly Property Row() As AllVenRow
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
    Public Class IMBALLIRow
        Inherits Global.System.Data.DataRow
        Private tableIMBALLI As IMBALLIDataTable
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableIMBALLI = CType(Me.Table,IMBALLIDataTable)
        End Sub
    End Class
    Public Class IMBALLIRowChangeEvent
        Inherits Global.System.EventArgs
        Private eventRow As IMBALLIRow
        Private eventAction As Global.System.Data.DataRowAction
        Public Sub New(ByVal row As IMBALLIRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub
        Public ReadOnly Property Row() As IMBALLIRow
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
End Class
