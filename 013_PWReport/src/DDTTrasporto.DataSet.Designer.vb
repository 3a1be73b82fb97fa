' Members of the typed DataSet DDTTrasporto that its other pieces call, in the shape TypedDataSetGenerator writes.
Partial Public Class DDTTrasporto
    Inherits Global.System.Data.DataSet
    Private table_DDTTrasporto As _DDTTrasportoDataTable
    Private tableNoteTestata As NoteTestataDataTable
    Private tableNoteRiga As NoteRigaDataTable
    Public Sub New()
        MyBase.New
        Me.BeginInit
        Me.InitClass
        Me.EndInit
    End Sub
    Public ReadOnly Property _DDTTrasporto() As _DDTTrasportoDataTable
        Get
            Return Me.table_DDTTrasporto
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
        Me.DataSetName = "DDTTrasporto"
        Me.Prefix = ""
        Me.Namespace = "http://tempuri.org/DDTTrasporto.xsd"
        Me.EnforceConstraints = true
        Me.table_DDTTrasporto = New _DDTTrasportoDataTable()
        MyBase.Tables.Add(Me.table_DDTTrasporto)
        Me.tableNoteTestata = New NoteTestataDataTable()
        MyBase.Tables.Add(Me.tableNoteTestata)
        Me.tableNoteRiga = New NoteRigaDataTable()
        MyBase.Tables.Add(Me.tableNoteRiga)
    End Sub
    Public Delegate Sub _DDTTrasportoRowChangeEventHandler(ByVal sender As Object, ByVal e As _DDTTrasportoRowChangeEvent)
    Public Delegate Sub NoteTestataRowChangeEventHandler(ByVal sender As Object, ByVal e As NoteTestataRowChangeEvent)
    Public Delegate Sub NoteRigaRowChangeEventHandler(ByVal sender As Object, ByVal e As NoteRigaRowChangeEvent)
    Partial Public Class _DDTTrasportoDataTable
        Public Sub New()
            MyBase.New
            Me.TableName = " DDTTrasporto"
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
        Public ReadOnly Property RAGDESTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRAGDEST
            End Get
        End Property
        Public ReadOnly Property PARTIVADESTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPARTIVADEST
            End Get
        End Property
        Public ReadOnly Property CODFISCDESTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODFISCDEST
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
    End Class
    Public Class _DDTTrasportoRowChangeEvent
        Inherits Global.System.EventArgs
        Private eventRow As _DDTTrasportoRow
        Private eventAction As Global.System.Data.DataRowAction
        Public Sub New(ByVal row As _DDTTrasportoRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub
        Public ReadOnly Property Row() As _DDTTrasportoRow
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
