' Members of the typed DataSet FattureProforma that its other pieces call, in the shape TypedDataSetGenerator writes.
Partial Public Class FattureProforma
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
        Me.DataSetName = "FattureProforma"
        Me.Prefix = ""
        Me.Namespace = "http://tempuri.org/FattureProforma.xsd"
        Me.EnforceConstraints = true
        Me.tableDati = New DatiDataTable()
        MyBase.Tables.Add(Me.tableDati)
    End Sub
    Public Delegate Sub DatiRowChangeEventHandler(ByVal sender As Object, ByVal e As DatiRowChangeEvent)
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
        Private columnCODICEFISCALE As Global.System.Data.DataColumn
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
        Private columnTIPORIGA As Global.System.Data.DataColumn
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
        Public ReadOnly Property CODICEFISCALEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODICEFISCALE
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
        Public ReadOnly Property TIPORIGAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTIPORIGA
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
End Class
