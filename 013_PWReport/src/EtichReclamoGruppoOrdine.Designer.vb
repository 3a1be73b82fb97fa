' Typed DataSet EtichReclamoGruppoOrdine (TypedDataSetGenerator shape) with the members that DBTableBuilder
' calls. The Prodotti table takes its columns from the EtichReclamoGruppoOrdine procedure when DBTableBuilder fills it.
Partial Public Class EtichReclamoGruppoOrdine
    Inherits Global.System.Data.DataSet
    Private tableProdotti As ProdottiDataTable
    Public Sub New()
        MyBase.New
        Me.DataSetName = "EtichReclamoGruppoOrdine"
        Me.Namespace = "http://tempuri.org/EtichReclamoGruppoOrdine.xsd"
        Me.tableProdotti = New ProdottiDataTable()
        MyBase.Tables.Add(Me.tableProdotti)
    End Sub
    Public ReadOnly Property Prodotti() As ProdottiDataTable
        Get
            Return Me.tableProdotti
        End Get
    End Property
    Public Class ProdottiDataTable
        Inherits Global.System.Data.TypedTableBase(Of ProdottiRow)
        Public Sub New()
            MyBase.New
            Me.TableName = "Prodotti"
        End Sub
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New ProdottiRow(builder)
        End Function
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(ProdottiRow)
        End Function
    End Class
    Public Class ProdottiRow
        Inherits Global.System.Data.DataRow
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
        End Sub
    End Class
End Class
