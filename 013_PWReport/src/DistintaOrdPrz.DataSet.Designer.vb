' Members of the typed DataSet DistintaOrdPrz that its other pieces call, in the shape TypedDataSetGenerator writes.
Partial Public Class DistintaOrdPrz
    Inherits Global.System.Data.DataSet
    Private tableImballi As ImballiDataTable
    Private tableOrdineProduzione As OrdineProduzioneDataTable
    Private tableDistintaOrdPrz As DistintaOrdPrzDataTable
    Private tableAnagraficaAzienda As AnagraficaAziendaDataTable
    Public Sub New()
        MyBase.New
        Me.BeginInit
        Me.InitClass
        Me.EndInit
    End Sub
    Public ReadOnly Property Imballi() As ImballiDataTable
        Get
            Return Me.tableImballi
        End Get
    End Property
    Public ReadOnly Property OrdineProduzione() As OrdineProduzioneDataTable
        Get
            Return Me.tableOrdineProduzione
        End Get
    End Property
    Public ReadOnly Property DistintaOrdPrz() As DistintaOrdPrzDataTable
        Get
            Return Me.tableDistintaOrdPrz
        End Get
    End Property
    Public ReadOnly Property AnagraficaAzienda() As AnagraficaAziendaDataTable
        Get
            Return Me.tableAnagraficaAzienda
        End Get
    End Property
    Private Sub InitClass()
        Me.DataSetName = "DistintaOrdPrz"
        Me.Prefix = ""
        Me.Namespace = "http://tempuri.org/DistintaOrdPrz.xsd"
        Me.EnforceConstraints = true
        Me.tableImballi = New ImballiDataTable()
        MyBase.Tables.Add(Me.tableImballi)
        Me.tableOrdineProduzione = New OrdineProduzioneDataTable()
        MyBase.Tables.Add(Me.tableOrdineProduzione)
        Me.tableDistintaOrdPrz = New DistintaOrdPrzDataTable()
        MyBase.Tables.Add(Me.tableDistintaOrdPrz)
        Me.tableAnagraficaAzienda = New AnagraficaAziendaDataTable()
        MyBase.Tables.Add(Me.tableAnagraficaAzienda)
    End Sub
    Public Delegate Sub ImballiRowChangeEventHandler(ByVal sender As Object, ByVal e As ImballiRowChangeEvent)
    Public Delegate Sub OrdineProduzioneRowChangeEventHandler(ByVal sender As Object, ByVal e As OrdineProduzioneRowChangeEvent)
    Public Delegate Sub DistintaOrdPrzRowChangeEventHandler(ByVal sender As Object, ByVal e As DistintaOrdPrzRowChangeEvent)
    Public Delegate Sub AnagraficaAziendaRowChangeEventHandler(ByVal sender As Object, ByVal e As AnagraficaAziendaRowChangeEvent)
    Partial Public Class ImballiDataTable
        Public Sub New()
            MyBase.New
            Me.TableName = "Imballi"
            Me.BeginInit
            Me.InitClass
            Me.EndInit
        End Sub
        Public ReadOnly Property CODICEGRUPPOIMBALLIColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODICEGRUPPOIMBALLI
            End Get
        End Property
        Public ReadOnly Property CODICECOMPONENTEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODICECOMPONENTE
            End Get
        End Property
        Public ReadOnly Property DESCRIZIONECOMPONENTEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCRIZIONECOMPONENTE
            End Get
        End Property
        Public ReadOnly Property DESCRIZIONEGRUPPOIMBALLIColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCRIZIONEGRUPPOIMBALLI
            End Get
        End Property
        Public ReadOnly Property MAGAZZINOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMAGAZZINO
            End Get
        End Property
        Public ReadOnly Property CAPACITAIMBALLOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCAPACITAIMBALLO
            End Get
        End Property
        Public ReadOnly Property UMColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnUM
            End Get
        End Property
        Public ReadOnly Property QUANTITAIMBALLIColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnQUANTITAIMBALLI
            End Get
        End Property
        Public ReadOnly Property QUANTITAUTILIZZATAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnQUANTITAUTILIZZATA
            End Get
        End Property
        Public ReadOnly Property QUANTITAMANCANTESUORDINEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnQUANTITAMANCANTESUORDINE
            End Get
        End Property
        Public ReadOnly Property QUANTITAMANCANTESETTIMANAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnQUANTITAMANCANTESETTIMANA
            End Get
        End Property
        Public Event ImballiRowChanging As ImballiRowChangeEventHandler
        Public Event ImballiRowChanged As ImballiRowChangeEventHandler
        Public Event ImballiRowDeleting As ImballiRowChangeEventHandler
        Public Event ImballiRowDeleted As ImballiRowChangeEventHandler
    End Class
    Public Class ImballiRowChangeEvent
        Inherits Global.System.EventArgs
        Private eventRow As ImballiRow
        Private eventAction As Global.System.Data.DataRowAction
        Public Sub New(ByVal row As ImballiRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub
        Public ReadOnly Property Row() As ImballiRow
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
    Public Class OrdineProduzioneRowChangeEvent
        Inherits Global.System.EventArgs
        Private eventRow As OrdineProduzioneRow
        Private eventAction As Global.System.Data.DataRowAction
        Public Sub New(ByVal row As OrdineProduzioneRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub
        Public ReadOnly Property Row() As OrdineProduzioneRow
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
    Public Class DistintaOrdPrzRowChangeEvent
        Inherits Global.System.EventArgs
        Private eventRow As DistintaOrdPrzRow
        Private eventAction As Global.System.Data.DataRowAction
        Public Sub New(ByVal row As DistintaOrdPrzRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub
        Public ReadOnly Property Row() As DistintaOrdPrzRow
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
    Public Class AnagraficaAziendaRowChangeEvent
        Inherits Global.System.EventArgs
        Private eventRow As AnagraficaAziendaRow
        Private eventAction As Global.System.Data.DataRowAction
        Public Sub New(ByVal row As AnagraficaAziendaRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub
        Public ReadOnly Property Row() As AnagraficaAziendaRow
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
