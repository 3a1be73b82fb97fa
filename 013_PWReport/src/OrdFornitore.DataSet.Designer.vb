' Members of the typed DataSet OrdFornitore that its other pieces call, in the shape TypedDataSetGenerator writes.
Partial Public Class OrdFornitore
    Inherits Global.System.Data.DataSet
    Private tableDati As DatiDataTable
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
    Private Sub InitClass()
        Me.DataSetName = "OrdFornitore"
        Me.Prefix = ""
        Me.Namespace = "http://tempuri.org/OrdFornitore.xsd"
        Me.EnforceConstraints = true
        Me.tableDati = New DatiDataTable()
        MyBase.Tables.Add(Me.tableDati)
    End Sub
    Public Delegate Sub DatiRowChangeEventHandler(ByVal sender As Object, ByVal e As DatiRowChangeEvent)
    Partial Public Class DatiDataTable
        Private columnNUMEROORDINE As Global.System.Data.DataColumn
        Private columnDATAORDINE As Global.System.Data.DataColumn
        Private columnMODALITACONSEGNA As Global.System.Data.DataColumn
        Private columnMODALITASPEDIZIONE As Global.System.Data.DataColumn
        Private columnMODALITAPAGAMENTO As Global.System.Data.DataColumn
        Private columnCODICEFISCALE As Global.System.Data.DataColumn
        Private columnPARTITAIVA As Global.System.Data.DataColumn
        Private columnVETTORE As Global.System.Data.DataColumn
        Private columnTOTALEORDINE As Global.System.Data.DataColumn
        Private columnINDIRIZZOPARTENZARAGIONE As Global.System.Data.DataColumn
        Private columnINDIRIZZOPARTENZA As Global.System.Data.DataColumn
        Private columnINDIRIZZOPARTENZACAP As Global.System.Data.DataColumn
        Private columnINDIRIZZOPARTENZALOCALITA As Global.System.Data.DataColumn
        Private columnINDIRIZZOPARTENZAPROVINCIA As Global.System.Data.DataColumn
        Private columnINDIRIZZOPARTENZANAZIONE As Global.System.Data.DataColumn
        Private columnINDIRIZZOCONSEGNARAGIONE As Global.System.Data.DataColumn
        Private columnINDIRIZZOCONSEGNA As Global.System.Data.DataColumn
        Private columnINDIRIZZOCONSEGNACAP As Global.System.Data.DataColumn
        Private columnINDIRIZZOCONSEGNALOCALITA As Global.System.Data.DataColumn
        Private columnINDIRIZZOCONSEGNAPROVINCIA As Global.System.Data.DataColumn
        Private columnINDIRIZZOCONSEGNANAZIONE As Global.System.Data.DataColumn
        Private columnCODICEPRODOTTO As Global.System.Data.DataColumn
        Private columnDESCPRODOTTO As Global.System.Data.DataColumn
        Private columnUM As Global.System.Data.DataColumn
        Private columnQUANTITA As Global.System.Data.DataColumn
        Private columnPREZZO As Global.System.Data.DataColumn
        Private columnSCONTI As Global.System.Data.DataColumn
        Private columnDATACONSEGNARICHIESTA As Global.System.Data.DataColumn
        Private columnRIFERIMENTI As Global.System.Data.DataColumn
        Private columnDATARIFERIMENTI As Global.System.Data.DataColumn
        Private columnNOTARIGA As Global.System.Data.DataColumn
        Private columnRAGIONESOCIALE As Global.System.Data.DataColumn
        Private columnRECAPITO1 As Global.System.Data.DataColumn
        Private columnRECAPITO2 As Global.System.Data.DataColumn
        Private columnTELEFONO1 As Global.System.Data.DataColumn
        Private columnFAX As Global.System.Data.DataColumn
        Private columnPARTITAIVAAZIENDA As Global.System.Data.DataColumn
        Private columnCAPSOCIALE As Global.System.Data.DataColumn
        Private columnCCIAA As Global.System.Data.DataColumn
        Private columnVALUTA As Global.System.Data.DataColumn
        Private columnCODICECOMMESSA As Global.System.Data.DataColumn
        Private columnCAUSALE As Global.System.Data.DataColumn
        Private columnTESTATANOTE As Global.System.Data.DataColumn
        Private columnFONDONOTE As Global.System.Data.DataColumn
        Private columnCODCOMM As Global.System.Data.DataColumn
        Private columnINDIRIZZOPARTENZACIVICO As Global.System.Data.DataColumn
        Private columnCODINDIRIZZOPARTENZA As Global.System.Data.DataColumn
        Private columnINDALTERNATIVOELEMENTO As Global.System.Data.DataColumn
        Private columnINDIALTERNATIVOELEMRAGIONE As Global.System.Data.DataColumn
        Private columnCODINDIRIZZOALTERNATIVO As Global.System.Data.DataColumn
        Private columnDESCAZIENDA As Global.System.Data.DataColumn
        Private columnCAPAZIENDA As Global.System.Data.DataColumn
        Private columnCITTAAZIENDA As Global.System.Data.DataColumn
        Private columnNAZAZIENDA As Global.System.Data.DataColumn
        Private columnINDAZIENDA As Global.System.Data.DataColumn
        Private columnCODESENZIVA As Global.System.Data.DataColumn
        Private columnNOTAESENZIVA As Global.System.Data.DataColumn
        Private columnTIPORIGA As Global.System.Data.DataColumn
        Private columnREFPROD As Global.System.Data.DataColumn
        Private columnPREZZODADEFINIRE As Global.System.Data.DataColumn
        Private columnSCONTI2 As Global.System.Data.DataColumn
        Private columnSCONTI3 As Global.System.Data.DataColumn
        Private columnPRZSCONT As Global.System.Data.DataColumn
        Private columnCODICEREFERENZA As Global.System.Data.DataColumn
        Private columnREFERENZADESCRIZIONE As Global.System.Data.DataColumn
        Private columnREFERENZAUM As Global.System.Data.DataColumn
        Private columnREFERENZAQUANTITA As Global.System.Data.DataColumn
        Private columnSCONTI4 As Global.System.Data.DataColumn
        Private columnSCONTI5 As Global.System.Data.DataColumn
        Private columnSCONTI6 As Global.System.Data.DataColumn
        Private columnSCONTI7 As Global.System.Data.DataColumn
        Private columnSCONTI8 As Global.System.Data.DataColumn
        Private columnSCONTI9 As Global.System.Data.DataColumn
        Public Sub New()
            MyBase.New
            Me.TableName = "Dati"
            Me.BeginInit
            Me.InitClass
            Me.EndInit
        End Sub
        Public ReadOnly Property NUMEROORDINEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNUMEROORDINE
            End Get
        End Property
        Public ReadOnly Property DATAORDINEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDATAORDINE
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
        Public ReadOnly Property CODICEFISCALEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODICEFISCALE
            End Get
        End Property
        Public ReadOnly Property PARTITAIVAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPARTITAIVA
            End Get
        End Property
        Public ReadOnly Property VETTOREColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnVETTORE
            End Get
        End Property
        Public ReadOnly Property TOTALEORDINEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTOTALEORDINE
            End Get
        End Property
        Public ReadOnly Property INDIRIZZOPARTENZARAGIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINDIRIZZOPARTENZARAGIONE
            End Get
        End Property
        Public ReadOnly Property INDIRIZZOPARTENZAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINDIRIZZOPARTENZA
            End Get
        End Property
        Public ReadOnly Property INDIRIZZOPARTENZACAPColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINDIRIZZOPARTENZACAP
            End Get
        End Property
        Public ReadOnly Property INDIRIZZOPARTENZALOCALITAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINDIRIZZOPARTENZALOCALITA
            End Get
        End Property
        Public ReadOnly Property INDIRIZZOPARTENZAPROVINCIAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINDIRIZZOPARTENZAPROVINCIA
            End Get
        End Property
        Public ReadOnly Property INDIRIZZOPARTENZANAZIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINDIRIZZOPARTENZANAZIONE
            End Get
        End Property
        Public ReadOnly Property INDIRIZZOCONSEGNARAGIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINDIRIZZOCONSEGNARAGIONE
            End Get
        End Property
        Public ReadOnly Property INDIRIZZOCONSEGNAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINDIRIZZOCONSEGNA
            End Get
        End Property
        Public ReadOnly Property INDIRIZZOCONSEGNACAPColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINDIRIZZOCONSEGNACAP
            End Get
        End Property
        Public ReadOnly Property INDIRIZZOCONSEGNALOCALITAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINDIRIZZOCONSEGNALOCALITA
            End Get
        End Property
        Public ReadOnly Property INDIRIZZOCONSEGNAPROVINCIAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINDIRIZZOCONSEGNAPROVINCIA
            End Get
        End Property
        Public ReadOnly Property INDIRIZZOCONSEGNANAZIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINDIRIZZOCONSEGNANAZIONE
            End Get
        End Property
        Public ReadOnly Property CODICEPRODOTTOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODICEPRODOTTO
            End Get
        End Property
        Public ReadOnly Property DESCPRODOTTOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCPRODOTTO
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
        Public ReadOnly Property PREZZOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPREZZO
            End Get
        End Property
        Public ReadOnly Property SCONTIColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTI
            End Get
        End Property
        Public ReadOnly Property DATACONSEGNARICHIESTAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDATACONSEGNARICHIESTA
            End Get
        End Property
        Public ReadOnly Property RIFERIMENTIColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRIFERIMENTI
            End Get
        End Property
        Public ReadOnly Property DATARIFERIMENTIColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDATARIFERIMENTI
            End Get
        End Property
        Public ReadOnly Property NOTARIGAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNOTARIGA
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
        Public ReadOnly Property FAXColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnFAX
            End Get
        End Property
        Public ReadOnly Property PARTITAIVAAZIENDAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPARTITAIVAAZIENDA
            End Get
        End Property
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
End Class
