' Members of the typed DataSet OfferteVendita that its other pieces call, in the shape TypedDataSetGenerator writes.
Partial Public Class OfferteVendita
    Inherits Global.System.Data.DataSet
    Private tableOfferteVendita As OfferteVenditaDataTable
    Private tableNoteDoc As NoteDocDataTable
    Private tableNoteRiga As NoteRigaDataTable
    Public Sub New()
        MyBase.New
        Me.BeginInit
        Me.InitClass
        Me.EndInit
    End Sub
    Public ReadOnly Property OfferteVendita() As OfferteVenditaDataTable
        Get
            Return Me.tableOfferteVendita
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
        Me.DataSetName = "OfferteVendita"
        Me.Prefix = ""
        Me.Namespace = "http://tempuri.org/OfferteVendita.xsd"
        Me.EnforceConstraints = true
        Me.tableOfferteVendita = New OfferteVenditaDataTable()
        MyBase.Tables.Add(Me.tableOfferteVendita)
        Me.tableNoteDoc = New NoteDocDataTable()
        MyBase.Tables.Add(Me.tableNoteDoc)
        Me.tableNoteRiga = New NoteRigaDataTable()
        MyBase.Tables.Add(Me.tableNoteRiga)
    End Sub
    Public Delegate Sub OfferteVenditaRowChangeEventHandler(ByVal sender As Object, ByVal e As OfferteVenditaRowChangeEvent)
    Public Delegate Sub NoteDocRowChangeEventHandler(ByVal sender As Object, ByVal e As NoteDocRowChangeEvent)
    Public Delegate Sub NoteRigaRowChangeEventHandler(ByVal sender As Object, ByVal e As NoteRigaRowChangeEvent)
    Partial Public Class OfferteVenditaDataTable
        Public Sub New()
            MyBase.New
            Me.TableName = "OfferteVendita"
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
        Public ReadOnly Property NUMOFFColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNUMOFF
            End Get
        End Property
        Public ReadOnly Property DATOFFColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDATOFF
            End Get
        End Property
        Public ReadOnly Property DESCMPAGColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCMPAG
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
    End Class
    Public Class OfferteVenditaRowChangeEvent
        Inherits Global.System.EventArgs
        Private eventRow As OfferteVenditaRow
        Private eventAction As Global.System.Data.DataRowAction
        Public Sub New(ByVal row As OfferteVenditaRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub
        Public ReadOnly Property Row() As OfferteVenditaRow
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
