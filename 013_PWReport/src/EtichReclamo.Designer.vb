' Typed DataSet EtichReclamo (TypedDataSetGenerator shape) with the members that Stampe.StampaEtichettaReso
' and PWReport's complaint label call. One row per label copy: quantity, QR image (Base64) and serial (progressive number).
Partial Public Class EtichReclamo
    Inherits Global.System.Data.DataSet
    Private tableInfoEtichette As InfoEtichetteDataTable
    Public Sub New()
        MyBase.New
        Me.DataSetName = "EtichReclamo"
        Me.Namespace = "http://tempuri.org/EtichReclamo.xsd"
        Me.tableInfoEtichette = New InfoEtichetteDataTable()
        MyBase.Tables.Add(Me.tableInfoEtichette)
    End Sub
    Public ReadOnly Property InfoEtichette() As InfoEtichetteDataTable
        Get
            Return Me.tableInfoEtichette
        End Get
    End Property
    Public Class InfoEtichetteDataTable
        Inherits Global.System.Data.TypedTableBase(Of InfoEtichetteRow)
        Private columnQuantita As Global.System.Data.DataColumn
        Private columnQR As Global.System.Data.DataColumn
        Private columnSeriale As Global.System.Data.DataColumn
        Public Sub New()
            MyBase.New
            Me.TableName = "InfoEtichette"
            Me.columnQuantita = MyBase.Columns.Add("Quantita", GetType(Decimal))
            Me.columnQR = MyBase.Columns.Add("QR", GetType(String))
            Me.columnSeriale = MyBase.Columns.Add("Seriale", GetType(Integer))
        End Sub
        Public ReadOnly Property QuantitaColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnQuantita
            End Get
        End Property
        Public ReadOnly Property QRColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnQR
            End Get
        End Property
        Public ReadOnly Property SerialeColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnSeriale
            End Get
        End Property
        Public Overloads Function AddInfoEtichetteRow(ByVal Quantita As Decimal, ByVal QR As String, ByVal Seriale As Integer) As InfoEtichetteRow
            Dim rowInfoEtichetteRow As InfoEtichetteRow = CType(Me.NewRow,InfoEtichetteRow)
            rowInfoEtichetteRow.ItemArray = New Object() {Quantita, QR, Seriale}
            Me.Rows.Add(rowInfoEtichetteRow)
            Return rowInfoEtichetteRow
        End Function
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New InfoEtichetteRow(builder)
        End Function
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(InfoEtichetteRow)
        End Function
    End Class
    Public Class InfoEtichetteRow
        Inherits Global.System.Data.DataRow
        Private tableInfoEtichette As InfoEtichetteDataTable
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableInfoEtichette = CType(Me.Table,InfoEtichetteDataTable)
        End Sub
        Public Property Quantita() As Decimal
            Get
                Return CType(Me(Me.tableInfoEtichette.QuantitaColumn),Decimal)
            End Get
            Set
                Me(Me.tableInfoEtichette.QuantitaColumn) = value
            End Set
        End Property
        Public Property QR() As String
            Get
                Return If(Me.IsNull(Me.tableInfoEtichette.QRColumn), "", CType(Me(Me.tableInfoEtichette.QRColumn),String))
            End Get
            Set
                Me(Me.tableInfoEtichette.QRColumn) = value
            End Set
        End Property
        Public Property Seriale() As Integer
            Get
                Return CType(Me(Me.tableInfoEtichette.SerialeColumn),Integer)
            End Get
            Set
                Me(Me.tableInfoEtichette.SerialeColumn) = value
            End Set
        End Property
    End Class
End Class
