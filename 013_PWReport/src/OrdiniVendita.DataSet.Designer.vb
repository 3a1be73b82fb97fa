' Members of the typed DataSet OrdiniVendita that its other pieces call, in the shape TypedDataSetGenerator writes.
Partial Public Class OrdiniVendita
    Inherits Global.System.Data.DataSet
    Private tableOrdiniVendita As OrdiniVenditaDataTable
    Private tableNoteDoc As NoteDocDataTable
    Private tableNoteRiga As NoteRigaDataTable
    Public Sub New()
        MyBase.New
        Me.BeginInit
        Me.InitClass
        Me.EndInit
    End Sub
    Public ReadOnly Property OrdiniVendita() As OrdiniVenditaDataTable
        Get
            Return Me.tableOrdiniVendita
        End Get
    End Property
    Public ReadOnly Property NoteDoc() As NoteDocDataTable
        Get
            Return Me.tableNoteDoc
        End Get
    End Property
    Public ReadOnly Property NoteRiga() As NoteRigaDataTable
        Get
            Return Me.tableNoteRiga
        End Get
    End Property
    Private Sub InitClass()
        Me.DataSetName = "OrdiniVendita"
        Me.Prefix = ""
        Me.Namespace = "http://tempuri.org/OrdiniVendita.xsd"
        Me.EnforceConstraints = true
        Me.tableOrdiniVendita = New OrdiniVenditaDataTable()
        MyBase.Tables.Add(Me.tableOrdiniVendita)
        Me.tableNoteDoc = New NoteDocDataTable()
        MyBase.Tables.Add(Me.tableNoteDoc)
        Me.tableNoteRiga = New NoteRigaDataTable()
        MyBase.Tables.Add(Me.tableNoteRiga)
    End Sub
    Public Delegate Sub OrdiniVenditaRowChangeEventHandler(ByVal sender As Object, ByVal e As OrdiniVenditaRowChangeEvent)
    Public Delegate Sub NoteDocRowChangeEventHandler(ByVal sender As Object, ByVal e As NoteDocRowChangeEvent)
    Public Delegate Sub NoteRigaRowChangeEventHandler(ByVal sender As Object, ByVal e As NoteRigaRowChangeEvent)
    Partial Public Class OrdiniVenditaDataTable
        Private columnRAGIONESOCIALE As Global.System.Data.DataColumn
        Private columnRECAPITO1 As Global.System.Data.DataColumn
        Private columnRECAPITO2 As Global.System.Data.DataColumn
        Private columnTELEFONO1 As Global.System.Data.DataColumn
        Private columnTELEFONO2 As Global.System.Data.DataColumn
        Private columnPARTITAIVA As Global.System.Data.DataColumn
        Private columnCAPSOCIALE As Global.System.Data.DataColumn
        Private columnCCIAA As Global.System.Data.DataColumn
        Private columnRAGCLIEFAT As Global.System.Data.DataColumn
        Private columnCODCLIEFAT As Global.System.Data.DataColumn
        Private columnPIVACLIEFAT As Global.System.Data.DataColumn
        Private columnINDICLIEFAT As Global.System.Data.DataColumn
        Private columnCAPCLIEFAT As Global.System.Data.DataColumn
        Private columnLOCCLIEFAT As Global.System.Data.DataColumn
        Private columnPROVCLIEFAT As Global.System.Data.DataColumn
        Private columnNAZCLIEFAT As Global.System.Data.DataColumn
        Private columnRAGCLIESPED As Global.System.Data.DataColumn
        Private columnCODCLIESPED As Global.System.Data.DataColumn
        Private columnPIVACLIESPED As Global.System.Data.DataColumn
        Private columnCIVICOCLIESPED As Global.System.Data.DataColumn
        Private columnINDICLIESPED As Global.System.Data.DataColumn
        Private columnCAPCLIESPED As Global.System.Data.DataColumn
        Private columnLOCCLIESPED As Global.System.Data.DataColumn
        Private columnPROVCLIESPED As Global.System.Data.DataColumn
        Private columnNAZCLIESPED As Global.System.Data.DataColumn
        Private columnNUMORD As Global.System.Data.DataColumn
        Private columnDATORD As Global.System.Data.DataColumn
        Private columnDESCMPAG As Global.System.Data.DataColumn
        Private columnSCPAG As Global.System.Data.DataColumn
        Private columnDESCCAUSALE As Global.System.Data.DataColumn
        Private columnDESCVALUTA As Global.System.Data.DataColumn
        Private columnDESCMCONS As Global.System.Data.DataColumn
        Private columnDESCMSPED As Global.System.Data.DataColumn
        Private columnTESTATANOTE As Global.System.Data.DataColumn
        Private columnFONDONOTE As Global.System.Data.DataColumn
        Private columnRIGHENOTE As Global.System.Data.DataColumn
        Private columnRIFCLIE As Global.System.Data.DataColumn
        Private columnCODART As Global.System.Data.DataColumn
        Private columnDESCRIGHE As Global.System.Data.DataColumn
        Private columnDATACONS As Global.System.Data.DataColumn
        Private columnUM As Global.System.Data.DataColumn
        Private columnQTRIGHE As Global.System.Data.DataColumn
        Private columnPREZZORIGHE As Global.System.Data.DataColumn
        Private columnSCONTORIGHE1 As Global.System.Data.DataColumn
        Private columnSCONTORIGHE2 As Global.System.Data.DataColumn
        Private columnSCONTORIGHE3 As Global.System.Data.DataColumn
        Private columnSCONTORIGHE4 As Global.System.Data.DataColumn
        Private columnSCONTORIGHE5 As Global.System.Data.DataColumn
        Private columnSCONTORIGHE6 As Global.System.Data.DataColumn
        Private columnSCONTORIGHE7 As Global.System.Data.DataColumn
        Private columnSCONTORIGHE8 As Global.System.Data.DataColumn
        Private columnSCONTORIGHE9 As Global.System.Data.DataColumn
        Private columnSCONTONCRIGHE As Global.System.Data.DataColumn
        Private columnIMPORTORIGHE As Global.System.Data.DataColumn
        Private columnVALORD As Global.System.Data.DataColumn
        Private columnOMAGGIO As Global.System.Data.DataColumn
        Private columnIMPORTOCALC As Global.System.Data.DataColumn
        Private columnALIQUOTA As Global.System.Data.DataColumn
        Private columnTOTORD As Global.System.Data.DataColumn
        Private columnUSERCREAZIONE As Global.System.Data.DataColumn
        Private columnVASCONTOPAG As Global.System.Data.DataColumn
        Private columnCHIAVEORDINE As Global.System.Data.DataColumn
        Private columnCHIAVERIGA As Global.System.Data.DataColumn
        Private columnDATARIFCLIE As Global.System.Data.DataColumn
        Private columnCIVICOCLIEFAT As Global.System.Data.DataColumn
        Private columnEAN13 As Global.System.Data.DataColumn
        Private columnALTEZZA As Global.System.Data.DataColumn
        Private columnLUNGHEZZA As Global.System.Data.DataColumn
        Private columnLARGHEZZA As Global.System.Data.DataColumn
        Private columnDIMENSIONI As Global.System.Data.DataColumn
        Private columnVOLUME As Global.System.Data.DataColumn
        Private columnTIPORIGA As Global.System.Data.DataColumn
        Private columnORDINAMENTO As Global.System.Data.DataColumn
        Private columnCODREFERENZA As Global.System.Data.DataColumn
        Private columnIMPORTORIGHECLASSICHE As Global.System.Data.DataColumn
        Private columnIMPORTORIGHESETRASPORTO As Global.System.Data.DataColumn
        Private columnAGENTE As Global.System.Data.DataColumn
        Private columnAGENTEDESC As Global.System.Data.DataColumn
        Private columnGROUPRIFERIMENTICLIENTE As Global.System.Data.DataColumn
        Private columnGROUPAGENTI As Global.System.Data.DataColumn
        Private columnLINEATO As Global.System.Data.DataColumn
        Private columnCODMCONS As Global.System.Data.DataColumn
        Private columnCODMSPED As Global.System.Data.DataColumn
        Private columnMAIL1 As Global.System.Data.DataColumn
        Private columnMAIL2 As Global.System.Data.DataColumn
        Private columnWEB As Global.System.Data.DataColumn
        Private columnREA As Global.System.Data.DataColumn
        Private columnREGISTROIMP As Global.System.Data.DataColumn
        Private columnBANCAAPPOGGIO As Global.System.Data.DataColumn
        Private columnDESCBANCAAPPOGGIO As Global.System.Data.DataColumn
        Public Sub New()
            MyBase.New
            Me.TableName = "OrdiniVendita"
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
        Public ReadOnly Property RAGCLIEFATColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRAGCLIEFAT
            End Get
        End Property
        Public ReadOnly Property CODCLIEFATColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODCLIEFAT
            End Get
        End Property
        Public ReadOnly Property PIVACLIEFATColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPIVACLIEFAT
            End Get
        End Property
        Public ReadOnly Property INDICLIEFATColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINDICLIEFAT
            End Get
        End Property
        Public ReadOnly Property CAPCLIEFATColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCAPCLIEFAT
            End Get
        End Property
        Public ReadOnly Property LOCCLIEFATColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLOCCLIEFAT
            End Get
        End Property
        Public ReadOnly Property PROVCLIEFATColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPROVCLIEFAT
            End Get
        End Property
        Public ReadOnly Property NAZCLIEFATColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNAZCLIEFAT
            End Get
        End Property
        Public ReadOnly Property RAGCLIESPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRAGCLIESPED
            End Get
        End Property
        Public ReadOnly Property CODCLIESPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODCLIESPED
            End Get
        End Property
        Public ReadOnly Property PIVACLIESPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPIVACLIESPED
            End Get
        End Property
        Public ReadOnly Property CIVICOCLIESPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCIVICOCLIESPED
            End Get
        End Property
        Public ReadOnly Property INDICLIESPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINDICLIESPED
            End Get
        End Property
        Public ReadOnly Property CAPCLIESPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCAPCLIESPED
            End Get
        End Property
        Public ReadOnly Property LOCCLIESPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLOCCLIESPED
            End Get
        End Property
        Public ReadOnly Property PROVCLIESPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPROVCLIESPED
            End Get
        End Property
        Public ReadOnly Property NAZCLIESPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNAZCLIESPED
            End Get
        End Property
        Public ReadOnly Property NUMORDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNUMORD
            End Get
        End Property
        Public ReadOnly Property DATORDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDATORD
            End Get
        End Property
        Public ReadOnly Property DESCMPAGColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCMPAG
            End Get
        End Property
        Public ReadOnly Property SCPAGColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCPAG
            End Get
        End Property
        Public ReadOnly Property DESCCAUSALEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCCAUSALE
            End Get
        End Property
        Public ReadOnly Property DESCVALUTAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCVALUTA
            End Get
        End Property
        Public ReadOnly Property DESCMCONSColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCMCONS
            End Get
        End Property
        Public ReadOnly Property DESCMSPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCMSPED
            End Get
        End Property
        Public ReadOnly Property TESTATANOTEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTESTATANOTE
            End Get
        End Property
        Public ReadOnly Property FONDONOTEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnFONDONOTE
            End Get
        End Property
        Public ReadOnly Property RIGHENOTEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRIGHENOTE
            End Get
        End Property
        Public ReadOnly Property RIFCLIEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRIFCLIE
            End Get
        End Property
        Public ReadOnly Property CODARTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODART
            End Get
        End Property
        Public ReadOnly Property DESCRIGHEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCRIGHE
            End Get
        End Property
        Public ReadOnly Property DATACONSColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDATACONS
            End Get
        End Property
        Public ReadOnly Property UMColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnUM
            End Get
        End Property
        Public ReadOnly Property QTRIGHEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnQTRIGHE
            End Get
        End Property
        Public ReadOnly Property PREZZORIGHEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPREZZORIGHE
            End Get
        End Property
        Public ReadOnly Property SCONTORIGHE1Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTORIGHE1
            End Get
        End Property
        Public ReadOnly Property SCONTORIGHE2Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTORIGHE2
            End Get
        End Property
        Public ReadOnly Property SCONTORIGHE3Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTORIGHE3
            End Get
        End Property
        Public ReadOnly Property SCONTORIGHE4Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTORIGHE4
            End Get
        End Property
        Public ReadOnly Property SCONTORIGHE5Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTORIGHE5
            End Get
        End Property
        Public ReadOnly Property SCONTORIGHE6Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTORIGHE6
            End Get
        End Property
        Public ReadOnly Property SCONTORIGHE7Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTORIGHE7
            End Get
        End Property
        Public ReadOnly Property SCONTORIGHE8Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTORIGHE8
            End Get
        End Property
        Public ReadOnly Property SCONTORIGHE9Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTORIGHE9
            End Get
        End Property
        Public ReadOnly Property SCONTONCRIGHEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTONCRIGHE
            End Get
        End Property
        Public ReadOnly Property IMPORTORIGHEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnIMPORTORIGHE
            End Get
        End Property
        Public ReadOnly Property VALORDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnVALORD
            End Get
        End Property
        Public ReadOnly Property OMAGGIOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnOMAGGIO
            End Get
        End Property
        Public ReadOnly Property IMPORTOCALCColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnIMPORTOCALC
            End Get
        End Property
        Public ReadOnly Property ALIQUOTAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnALIQUOTA
            End Get
        End Property
        Public ReadOnly Property TOTORDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTOTORD
            End Get
        End Property
        Public ReadOnly Property USERCREAZIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnUSERCREAZIONE
            End Get
        End Property
        Public ReadOnly Property VASCONTOPAGColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnVASCONTOPAG
            End Get
        End Property
        Public ReadOnly Property CHIAVEORDINEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCHIAVEORDINE
            End Get
        End Property
        Public ReadOnly Property CHIAVERIGAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCHIAVERIGA
            End Get
        End Property
        Public ReadOnly Property DATARIFCLIEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDATARIFCLIE
            End Get
        End Property
        Public ReadOnly Property CIVICOCLIEFATColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCIVICOCLIEFAT
            End Get
        End Property
        Public ReadOnly Property EAN13Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnEAN13
            End Get
        End Property
        Public ReadOnly Property ALTEZZAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnALTEZZA
            End Get
        End Property
        Public ReadOnly Property LUNGHEZZAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLUNGHEZZA
            End Get
        End Property
        Public ReadOnly Property LARGHEZZAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLARGHEZZA
            End Get
        End Property
        Public ReadOnly Property DIMENSIONIColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDIMENSIONI
            End Get
        End Property
        Public ReadOnly Property VOLUMEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnVOLUME
            End Get
        End Property
        Public ReadOnly Property TIPORIGAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTIPORIGA
            End Get
        End Property
        Public ReadOnly Property ORDINAMENTOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnORDINAMENTO
            End Get
        End Property
        Public ReadOnly Property CODREFERENZAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODREFERENZA
            End Get
        End Property
        Public ReadOnly Property IMPORTORIGHECLASSICHEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnIMPORTORIGHECLASSICHE
            End Get
        End Property
        Public ReadOnly Property IMPORTORIGHESETRASPORTOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnIMPORTORIGHESETRASPORTO
            End Get
        End Property
        Public ReadOnly Property AGENTEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnAGENTE
            End Get
        End Property
        Public ReadOnly Property AGENTEDESCColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnAGENTEDESC
            End Get
        End Property
        Public ReadOnly Property GROUPRIFERIMENTICLIENTEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnGROUPRIFERIMENTICLIENTE
            End Get
        End Property
        Public ReadOnly Property GROUPAGENTIColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnGROUPAGENTI
            End Get
        End Property
        Public ReadOnly Property LINEATOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLINEATO
            End Get
        End Property
        Public ReadOnly Property CODMCONSColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODMCONS
            End Get
        End Property
        Public Event OrdiniVenditaRowChanging As OrdiniVenditaRowChangeEventHandler
        Public Event OrdiniVenditaRowChanged As OrdiniVenditaRowChangeEventHandler
        Public Event OrdiniVenditaRowDeleting As OrdiniVenditaRowChangeEventHandler
        Public Event OrdiniVenditaRowDeleted As OrdiniVenditaRowChangeEventHandler
    End Class
    Public Class OrdiniVenditaRowChangeEvent
        Inherits Global.System.EventArgs
        Private eventRow As OrdiniVenditaRow
        Private eventAction As Global.System.Data.DataRowAction
        Public Sub New(ByVal row As OrdiniVenditaRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub
        Public ReadOnly Property Row() As OrdiniVenditaRow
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
    Public Class NoteDocRow
        Inherits Global.System.Data.DataRow
        Private tableNoteDoc As NoteDocDataTable
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableNoteDoc = CType(Me.Table,NoteDocDataTable)
        End Sub
    End Class
    Public Class NoteDocRowChangeEvent
        Inherits Global.System.EventArgs
        Private eventRow As NoteDocRow
        Private eventAction As Global.System.Data.DataRowAction
        Public Sub New(ByVal row As NoteDocRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub
        Public ReadOnly Property Row() As NoteDocRow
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
