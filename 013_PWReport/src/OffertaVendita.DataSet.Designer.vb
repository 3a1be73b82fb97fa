' Members of the typed DataSet OffertaVendita that its other pieces call, in the shape TypedDataSetGenerator writes.
Partial Public Class OffertaVendita
    Inherits Global.System.Data.DataSet
    Public Delegate Sub OfferteVenditaRowChangeEventHandler(ByVal sender As Object, ByVal e As OfferteVenditaRowChangeEvent)
    Public Delegate Sub NoteDocRowChangeEventHandler(ByVal sender As Object, ByVal e As NoteDocRowChangeEvent)
    Public Delegate Sub NoteRigaRowChangeEventHandler(ByVal sender As Object, ByVal e As NoteRigaRowChangeEvent)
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
