' Members of the typed DataSet FattureVendita that its other pieces call, in the shape TypedDataSetGenerator writes.
Partial Public Class FattureVendita
    Inherits Global.System.Data.DataSet
    Private tableDati As DatiDataTable
    Private tableFatturaAcconto As FatturaAccontoDataTable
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
    Public ReadOnly Property FatturaAcconto() As FatturaAccontoDataTable
        Get
            Return Me.tableFatturaAcconto
        End Get
    End Property
    Private Sub InitClass()
        Me.DataSetName = "FattureVendita"
        Me.Prefix = ""
        Me.Namespace = "http://tempuri.org/FattureVendita.xsd"
        Me.EnforceConstraints = true
        Me.tableDati = New DatiDataTable()
        MyBase.Tables.Add(Me.tableDati)
        Me.tableFatturaAcconto = New FatturaAccontoDataTable()
        MyBase.Tables.Add(Me.tableFatturaAcconto)
    End Sub
    Public Delegate Sub DatiRowChangeEventHandler(ByVal sender As Object, ByVal e As DatiRowChangeEvent)
    Public Delegate Sub FatturaAccontoRowChangeEventHandler(ByVal sender As Object, ByVal e As FatturaAccontoRowChangeEvent)
    Partial Public Class DatiDataTable
        Private columnRAGIONESOCIALE As Global.System.Data.DataColumn
        Private columnRECAPITO1 As Global.System.Data.DataColumn
        Private columnRECAPITO2 As Global.System.Data.DataColumn
        Private columnTELEFONO1 As Global.System.Data.DataColumn
        Private columnFAX As Global.System.Data.DataColumn
        Private columnPARTITAIVA As Global.System.Data.DataColumn
        Private columnCAPSOCIALE As Global.System.Data.DataColumn
        Private columnCCIAA As Global.System.Data.DataColumn
        Private columnDITTA As Global.System.Data.DataColumn
        Private columnRAGCLIEFATT As Global.System.Data.DataColumn
        Private columnINDIRIZZOFATT As Global.System.Data.DataColumn
        Private columnCIVICOFATT As Global.System.Data.DataColumn
        Private columnLOCALITAFATT As Global.System.Data.DataColumn
        Private columnPROVINCIAFATT As Global.System.Data.DataColumn
        Private columnCAPFAT As Global.System.Data.DataColumn
        Private columnNUMEROFATTURA As Global.System.Data.DataColumn
        Private columnDATAFATTURA As Global.System.Data.DataColumn
        Private columnCLIENTEFATTURAZIONE As Global.System.Data.DataColumn
        Private columnPARTITAIVAFATT As Global.System.Data.DataColumn
        Private columnVALUTA As Global.System.Data.DataColumn
        Private columnMODALITACONSEGNA As Global.System.Data.DataColumn
        Private columnMODCONSDESC As Global.System.Data.DataColumn
        Private columnMODALITAPAGAMENTO As Global.System.Data.DataColumn
        Private columnMODPAGDESC As Global.System.Data.DataColumn
        Private columnAGENTE As Global.System.Data.DataColumn
        Private columnMODALITASPEDIZIONE As Global.System.Data.DataColumn
        Private columnMODSPEDDESC As Global.System.Data.DataColumn
        Private columnBANCAAPPOGGIO As Global.System.Data.DataColumn
        Private columnBANCACLIENTE As Global.System.Data.DataColumn
        Private columnDESCBANCACLIENTE As Global.System.Data.DataColumn
        Private columnDESCBANCAAPPOGGIO As Global.System.Data.DataColumn
        Private columnNOTATESTATA As Global.System.Data.DataColumn
        Private columnDESCRIZIONEARTICOLO As Global.System.Data.DataColumn
        Private columnUM As Global.System.Data.DataColumn
        Private columnQUANTITA As Global.System.Data.DataColumn
        Private columnUMVEN As Global.System.Data.DataColumn
        Private columnQTAVEN As Global.System.Data.DataColumn
        Private columnPRZVEN As Global.System.Data.DataColumn
        Private columnSCONTO1 As Global.System.Data.DataColumn
        Private columnVATOT As Global.System.Data.DataColumn
        Private columnCODICEIVA As Global.System.Data.DataColumn
        Private columnESENTECONAI As Global.System.Data.DataColumn
        Private columnDESCRIZIONECONAI As Global.System.Data.DataColumn
        Private columnCAUSALE As Global.System.Data.DataColumn
        Private columnPESONETTO As Global.System.Data.DataColumn
        Private columnPESOLORDO As Global.System.Data.DataColumn
        Private columnTOTALE As Global.System.Data.DataColumn
        Private columnNOTARIGHE As Global.System.Data.DataColumn
        Private columnAGENTEDESC As Global.System.Data.DataColumn
        Private columnNUMERODDT As Global.System.Data.DataColumn
        Private columnDATADDT As Global.System.Data.DataColumn
        Private columnNUMEROORDINE As Global.System.Data.DataColumn
        Private columnDATAORDINE As Global.System.Data.DataColumn
        Private columnNOTAFONDO As Global.System.Data.DataColumn
        Private columnSIGLAUSER As Global.System.Data.DataColumn
        Private columnSCONTOPAGAMENTO As Global.System.Data.DataColumn
        Private columnVASCONTOPAG As Global.System.Data.DataColumn
        Private columnCAUSALECODICE As Global.System.Data.DataColumn
        Private columnTOTALEIMPOSTE As Global.System.Data.DataColumn
        Private columnTIPOPAGAMENTOSCAD As Global.System.Data.DataColumn
        Private columnIMPORTOSCAD As Global.System.Data.DataColumn
        Private columnDATASCADENZASCAD As Global.System.Data.DataColumn
        Private columnCODIVARATA As Global.System.Data.DataColumn
        Private columnIMPORTORATA As Global.System.Data.DataColumn
        Private columnIMPOSTARATA As Global.System.Data.DataColumn
        Private columnCOLLI As Global.System.Data.DataColumn
        Private columnBIC As Global.System.Data.DataColumn
        Private columnIBAN As Global.System.Data.DataColumn
        Private columnCODICEFISCALEVETT As Global.System.Data.DataColumn
        Private columnCODICECLIENTE As Global.System.Data.DataColumn
        Private columnPESOCONAI As Global.System.Data.DataColumn
        Private columnVALORENETTOCONAI As Global.System.Data.DataColumn
        Private columnVALORETOTALECONAI As Global.System.Data.DataColumn
        Private columnPREZUNICONAI As Global.System.Data.DataColumn
        Private columnUNITAMISURAPESO As Global.System.Data.DataColumn
        Private columnESENIVAPROTOCOLLO As Global.System.Data.DataColumn
        Private columnESENIVADICHIARAZIONE As Global.System.Data.DataColumn
        Private columnCODICEARTICOLO As Global.System.Data.DataColumn
        Private columnINDIRIZZOSPED As Global.System.Data.DataColumn
        Private columnCIVICOSPED As Global.System.Data.DataColumn
        Private columnLOCALITASPED As Global.System.Data.DataColumn
        Private columnPROVINCIASPED As Global.System.Data.DataColumn
        Private columnDESCSPED As Global.System.Data.DataColumn
        Private columnCLIENTEFATT As Global.System.Data.DataColumn
        Private columnCLIENTESPED As Global.System.Data.DataColumn
        Private columnCAPSPED As Global.System.Data.DataColumn
        Private columnSCONTO2 As Global.System.Data.DataColumn
        Private columnSCONTO3 As Global.System.Data.DataColumn
        Private columnSCONTO4 As Global.System.Data.DataColumn
        Private columnSCONTO5 As Global.System.Data.DataColumn
        Private columnSCONTO6 As Global.System.Data.DataColumn
        Private columnSCONTO7 As Global.System.Data.DataColumn
        Private columnSCONTO8 As Global.System.Data.DataColumn
        Private columnSCONTO9 As Global.System.Data.DataColumn
        Private columnSCONTONC As Global.System.Data.DataColumn
        Private columnOMAGGIO As Global.System.Data.DataColumn
        Private columnSWIFT As Global.System.Data.DataColumn
        Private columnTIPOCAUSALE As Global.System.Data.DataColumn
        Private columnCODICEFISCALEFATT As Global.System.Data.DataColumn
        Private columnPREFATTURA As Global.System.Data.DataColumn
        Private columnNAZSPED As Global.System.Data.DataColumn
        Private columnINDISPEDDESC As Global.System.Data.DataColumn
        Private columnRAGCLIESPED As Global.System.Data.DataColumn
        Private columnNAZFATT As Global.System.Data.DataColumn
        Private columnINDIRIZZOCLIESPED As Global.System.Data.DataColumn
        Private columnINDIRIZZOSPEDTEST As Global.System.Data.DataColumn
        Private columnINDISPEDTESTDESC As Global.System.Data.DataColumn
        Private columnCIVICOSPEDTEST As Global.System.Data.DataColumn
        Private columnLOCALITASPEDTEST As Global.System.Data.DataColumn
        Private columnPROVINCIASPEDTEST As Global.System.Data.DataColumn
        Private columnCAPSPEDTEST As Global.System.Data.DataColumn
        Private columnNAZSPEDTEST As Global.System.Data.DataColumn
        Private columnRIFCLIESPED As Global.System.Data.DataColumn
        Private columnINDIRIZZORIFCLIESPED As Global.System.Data.DataColumn
        Private columnINDIRIFCLIESPEDDESC As Global.System.Data.DataColumn
        Private columnCIVICORIFCLIESPED As Global.System.Data.DataColumn
        Private columnLOCALITARIFCLIESPED As Global.System.Data.DataColumn
        Private columnPROVINCIARIFCLIESPED As Global.System.Data.DataColumn
        Private columnCAPRIFCLIESPED As Global.System.Data.DataColumn
        Private columnNAZRIFCLIESPED As Global.System.Data.DataColumn
        Private columnRAGCLIERIFSPED As Global.System.Data.DataColumn
        Private columnRIFERIMENTICLIENTE As Global.System.Data.DataColumn
        Private columnDATARIFERIMENTICLIENTE As Global.System.Data.DataColumn
        Private columnCODREFERENZA As Global.System.Data.DataColumn
        Private columnDESCLINGUAPROD As Global.System.Data.DataColumn
        Private columnESENIVA As Global.System.Data.DataColumn
        Private columnCAUSINVERTIIMPORTOIMPOSTA As Global.System.Data.DataColumn
        Private columnTIPORIGA As Global.System.Data.DataColumn
        Private columnNUMFATRIF As Global.System.Data.DataColumn
        Private columnDATAFATRIF As Global.System.Data.DataColumn
        Private columnCODDESCAGGIVARATA As Global.System.Data.DataColumn
        Private columnCAMBIO As Global.System.Data.DataColumn
        Private columnWEB As Global.System.Data.DataColumn
        Private columnMAIL1 As Global.System.Data.DataColumn
        Private columnMAIL2 As Global.System.Data.DataColumn
        Private columnINTESTATARIO As Global.System.Data.DataColumn
        Private columnNUMEROLOTTO As Global.System.Data.DataColumn
        Private columnORDINAMENTO As Global.System.Data.DataColumn
        Public Sub New()
            MyBase.New
            Me.TableName = "Dati"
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
        Public ReadOnly Property FAXColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnFAX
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
        Public ReadOnly Property DITTAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDITTA
            End Get
        End Property
        Public ReadOnly Property RAGCLIEFATTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRAGCLIEFATT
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
        Public ReadOnly Property CAPFATColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCAPFAT
            End Get
        End Property
        Public ReadOnly Property NUMEROFATTURAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNUMEROFATTURA
            End Get
        End Property
        Public ReadOnly Property DATAFATTURAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDATAFATTURA
            End Get
        End Property
        Public ReadOnly Property CLIENTEFATTURAZIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCLIENTEFATTURAZIONE
            End Get
        End Property
        Public ReadOnly Property PARTITAIVAFATTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPARTITAIVAFATT
            End Get
        End Property
        Public ReadOnly Property VALUTAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnVALUTA
            End Get
        End Property
        Public ReadOnly Property MODALITACONSEGNAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMODALITACONSEGNA
            End Get
        End Property
        Public ReadOnly Property MODCONSDESCColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMODCONSDESC
            End Get
        End Property
        Public ReadOnly Property MODALITAPAGAMENTOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMODALITAPAGAMENTO
            End Get
        End Property
        Public ReadOnly Property MODPAGDESCColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMODPAGDESC
            End Get
        End Property
        Public ReadOnly Property AGENTEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnAGENTE
            End Get
        End Property
        Public ReadOnly Property MODALITASPEDIZIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMODALITASPEDIZIONE
            End Get
        End Property
        Public ReadOnly Property MODSPEDDESCColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMODSPEDDESC
            End Get
        End Property
        Public ReadOnly Property BANCAAPPOGGIOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnBANCAAPPOGGIO
            End Get
        End Property
        Public ReadOnly Property BANCACLIENTEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnBANCACLIENTE
            End Get
        End Property
        Public ReadOnly Property DESCBANCACLIENTEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCBANCACLIENTE
            End Get
        End Property
        Public ReadOnly Property DESCBANCAAPPOGGIOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCBANCAAPPOGGIO
            End Get
        End Property
        Public ReadOnly Property NOTATESTATAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNOTATESTATA
            End Get
        End Property
        Public ReadOnly Property DESCRIZIONEARTICOLOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCRIZIONEARTICOLO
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
        Public ReadOnly Property PRZVENColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPRZVEN
            End Get
        End Property
        Public ReadOnly Property SCONTO1Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTO1
            End Get
        End Property
        Public ReadOnly Property VATOTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnVATOT
            End Get
        End Property
        Public ReadOnly Property CODICEIVAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODICEIVA
            End Get
        End Property
        Public ReadOnly Property ESENTECONAIColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnESENTECONAI
            End Get
        End Property
        Public ReadOnly Property DESCRIZIONECONAIColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCRIZIONECONAI
            End Get
        End Property
        Public ReadOnly Property CAUSALEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCAUSALE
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
        Public ReadOnly Property TOTALEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTOTALE
            End Get
        End Property
        Public ReadOnly Property NOTARIGHEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNOTARIGHE
            End Get
        End Property
        Public ReadOnly Property AGENTEDESCColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnAGENTEDESC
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
        Public ReadOnly Property NOTAFONDOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNOTAFONDO
            End Get
        End Property
        Public ReadOnly Property SIGLAUSERColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnSIGLAUSER
            End Get
        End Property
        Public ReadOnly Property SCONTOPAGAMENTOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTOPAGAMENTO
            End Get
        End Property
        Public ReadOnly Property VASCONTOPAGColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnVASCONTOPAG
            End Get
        End Property
        Public ReadOnly Property CAUSALECODICEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCAUSALECODICE
            End Get
        End Property
        Public ReadOnly Property TOTALEIMPOSTEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTOTALEIMPOSTE
            End Get
        End Property
        Public ReadOnly Property TIPOPAGAMENTOSCADColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTIPOPAGAMENTOSCAD
            End Get
        End Property
        Public ReadOnly Property IMPORTOSCADColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnIMPORTOSCAD
            End Get
        End Property
        Public ReadOnly Property DATASCADENZASCADColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDATASCADENZASCAD
            End Get
        End Property
        Public ReadOnly Property CODIVARATAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODIVARATA
            End Get
        End Property
        Public ReadOnly Property IMPORTORATAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnIMPORTORATA
            End Get
        End Property
        Public ReadOnly Property IMPOSTARATAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnIMPOSTARATA
            End Get
        End Property
        Public ReadOnly Property COLLIColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCOLLI
            End Get
        End Property
        Public ReadOnly Property BICColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnBIC
            End Get
        End Property
        Public ReadOnly Property IBANColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnIBAN
            End Get
        End Property
        Public ReadOnly Property CODICEFISCALEVETTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODICEFISCALEVETT
            End Get
        End Property
        Public ReadOnly Property CODICECLIENTEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODICECLIENTE
            End Get
        End Property
        Public ReadOnly Property PESOCONAIColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPESOCONAI
            End Get
        End Property
        Public ReadOnly Property VALORENETTOCONAIColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnVALORENETTOCONAI
            End Get
        End Property
        Public ReadOnly Property VALORETOTALECONAIColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnVALORETOTALECONAI
            End Get
        End Property
        Public ReadOnly Property PREZUNICONAIColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPREZUNICONAI
            End Get
        End Property
        Public ReadOnly Property UNITAMISURAPESOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnUNITAMISURAPESO
            End Get
        End Property
        Public ReadOnly Property ESENIVAPROTOCOLLOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnESENIVAPROTOCOLLO
            End Get
        End Property
        Public ReadOnly Property ESENIVADICHIARAZIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnESENIVADICHIARAZIONE
            End Get
        End Property
        Public ReadOnly Property CODICEARTICOLOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODICEARTICOLO
            End Get
        End Property
        Public ReadOnly Property INDIRIZZOSPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINDIRIZZOSPED
            End Get
        End Property
        Public ReadOnly Property CIVICOSPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCIVICOSPED
            End Get
        End Property
        Public ReadOnly Property LOCALITASPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLOCALITASPED
            End Get
        End Property
        Public ReadOnly Property PROVINCIASPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPROVINCIASPED
            End Get
        End Property
        Public ReadOnly Property DESCSPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCSPED
            End Get
        End Property
        Public ReadOnly Property CLIENTEFATTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCLIENTEFATT
            End Get
        End Property
        Public ReadOnly Property CLIENTESPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCLIENTESPED
            End Get
        End Property
        Public ReadOnly Property CAPSPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCAPSPED
            End Get
        End Property
        Public ReadOnly Property SCONTO2Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTO2
            End Get
        End Property
        Public ReadOnly Property SCONTO3Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTO3
            End Get
        End Property
        Public ReadOnly Property SCONTO4Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTO4
            End Get
        End Property
        Public ReadOnly Property SCONTO5Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTO5
            End Get
        End Property
        Public ReadOnly Property SCONTO6Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTO6
            End Get
        End Property
        Public ReadOnly Property SCONTO7Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTO7
            End Get
        End Property
        Public ReadOnly Property SCONTO8Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTO8
            End Get
        End Property
        Public ReadOnly Property SCONTO9Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTO9
            End Get
        End Property
        Public ReadOnly Property SCONTONCColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTONC
            End Get
        End Property
        Public ReadOnly Property OMAGGIOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnOMAGGIO
            End Get
        End Property
        Public ReadOnly Property SWIFTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnSWIFT
            End Get
        End Property
        Public ReadOnly Property TIPOCAUSALEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTIPOCAUSALE
            End Get
        End Property
        Public ReadOnly Property CODICEFISCALEFATTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODICEFISCALEFATT
            End Get
        End Property
        Public ReadOnly Property PREFATTURAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPREFATTURA
            End Get
        End Property
        Public ReadOnly Property NAZSPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNAZSPED
            End Get
        End Property
        Public ReadOnly Property INDISPEDDESCColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINDISPEDDESC
            End Get
        End Property
        Public ReadOnly Property RAGCLIESPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRAGCLIESPED
            End Get
        End Property
        Public ReadOnly Property NAZFATTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNAZFATT
            End Get
        End Property
        Public ReadOnly Property INDIRIZZOCLIESPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINDIRIZZOCLIESPED
            End Get
        End Property
        Public ReadOnly Property INDIRIZZOSPEDTESTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINDIRIZZOSPEDTEST
            End Get
        End Property
        Public ReadOnly Property INDISPEDTESTDESCColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINDISPEDTESTDESC
            End Get
        End Property
        Public ReadOnly Property CIVICOSPEDTESTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCIVICOSPEDTEST
            End Get
        End Property
        Public ReadOnly Property LOCALITASPEDTESTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLOCALITASPEDTEST
            End Get
        End Property
        Public ReadOnly Property PROVINCIASPEDTESTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPROVINCIASPEDTEST
            End Get
        End Property
        Public ReadOnly Property CAPSPEDTESTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCAPSPEDTEST
            End Get
        End Property
        Public ReadOnly Property NAZSPEDTESTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNAZSPEDTEST
            End Get
        End Property
        Public ReadOnly Property RIFCLIESPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRIFCLIESPED
            End Get
        End Property
        Public ReadOnly Property INDIRIZZORIFCLIESPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINDIRIZZORIFCLIESPED
            End Get
        End Property
        Public ReadOnly Property INDIRIFCLIESPEDDESCColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINDIRIFCLIESPEDDESC
            End Get
        End Property
        Public ReadOnly Property CIVICORIFCLIESPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCIVICORIFCLIESPED
            End Get
        End Property
        Public ReadOnly Property LOCALITARIFCLIESPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLOCALITARIFCLIESPED
            End Get
        End Property
        Public ReadOnly Property PROVINCIARIFCLIESPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPROVINCIARIFCLIESPED
            End Get
        End Property
        Public ReadOnly Property CAPRIFCLIESPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCAPRIFCLIESPED
            End Get
        End Property
        Public ReadOnly Property NAZRIFCLIESPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNAZRIFCLIESPED
            End Get
        End Property
        Public ReadOnly Property RAGCLIERIFSPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRAGCLIERIFSPED
            End Get
        End Property
        Public ReadOnly Property RIFERIMENTICLIENTEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRIFERIMENTICLIENTE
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
    Public Class FatturaAccontoRow
        Inherits Global.System.Data.DataRow
        Private tableFatturaAcconto As FatturaAccontoDataTable
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableFatturaAcconto = CType(Me.Table,FatturaAccontoDataTable)
        End Sub
    End Class
    Public Class FatturaAccontoRowChangeEvent
        Inherits Global.System.EventArgs
        Private eventRow As FatturaAccontoRow
        Private eventAction As Global.System.Data.DataRowAction
        Public Sub New(ByVal row As FatturaAccontoRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub
        Public ReadOnly Property Row() As FatturaAccontoRow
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
