Option Strict Off
Option Explicit On

Partial Public Class DistintaOrdPrz
    Inherits Global.System.Data.DataSet
    
    Partial Public Class ImballiDataTable
        Inherits Global.System.Data.TypedTableBase(Of ImballiRow)
        
        Private columnCODICEGRUPPOIMBALLI As Global.System.Data.DataColumn
        
        Private columnCODICECOMPONENTE As Global.System.Data.DataColumn
        
        Private columnDESCRIZIONECOMPONENTE As Global.System.Data.DataColumn
        
        Private columnDESCRIZIONEGRUPPOIMBALLI As Global.System.Data.DataColumn
        
        Private columnMAGAZZINO As Global.System.Data.DataColumn
        
        Private columnCAPACITAIMBALLO As Global.System.Data.DataColumn
        
        Private columnUM As Global.System.Data.DataColumn
        
        Private columnQUANTITAIMBALLI As Global.System.Data.DataColumn
        
        Private columnQUANTITAUTILIZZATA As Global.System.Data.DataColumn
        
        Private columnQUANTITAMANCANTESUORDINE As Global.System.Data.DataColumn
        
        Private columnQUANTITAMANCANTESETTIMANA As Global.System.Data.DataColumn
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overloads Sub AddImballiRow(ByVal row As ImballiRow)
            Me.Rows.Add(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overloads Function AddImballiRow( _
                    ByVal CODICEGRUPPOIMBALLI As String,  _
                    ByVal CODICECOMPONENTE As String,  _
                    ByVal DESCRIZIONECOMPONENTE As String,  _
                    ByVal DESCRIZIONEGRUPPOIMBALLI As String,  _
                    ByVal MAGAZZINO As String,  _
                    ByVal CAPACITAIMBALLO As Decimal,  _
                    ByVal UM As String,  _
                    ByVal QUANTITAIMBALLI As Decimal,  _
                    ByVal QUANTITAUTILIZZATA As Decimal,  _
                    ByVal QUANTITAMANCANTESUORDINE As Decimal,  _
                    ByVal QUANTITAMANCANTESETTIMANA As String) As ImballiRow
            Dim rowImballiRow As ImballiRow = CType(Me.NewRow,ImballiRow)
            Dim columnValuesArray() As Object = New Object() {CODICEGRUPPOIMBALLI, CODICECOMPONENTE, DESCRIZIONECOMPONENTE, DESCRIZIONEGRUPPOIMBALLI, MAGAZZINO, CAPACITAIMBALLO, UM, QUANTITAIMBALLI, QUANTITAUTILIZZATA, QUANTITAMANCANTESUORDINE, QUANTITAMANCANTESETTIMANA}
            rowImballiRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowImballiRow)
            Return rowImballiRow
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overrides Function Clone() As Global.System.Data.DataTable
            Dim cln As ImballiDataTable = CType(MyBase.Clone,ImballiDataTable)
            cln.InitVars
            Return cln
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New ImballiDataTable()
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub InitVars()
            Me.columnCODICEGRUPPOIMBALLI = MyBase.Columns("CODICEGRUPPOIMBALLI")
            Me.columnCODICECOMPONENTE = MyBase.Columns("CODICECOMPONENTE")
            Me.columnDESCRIZIONECOMPONENTE = MyBase.Columns("DESCRIZIONECOMPONENTE")
            Me.columnDESCRIZIONEGRUPPOIMBALLI = MyBase.Columns("DESCRIZIONEGRUPPOIMBALLI")
            Me.columnMAGAZZINO = MyBase.Columns("MAGAZZINO")
            Me.columnCAPACITAIMBALLO = MyBase.Columns("CAPACITAIMBALLO")
            Me.columnUM = MyBase.Columns("UM")
            Me.columnQUANTITAIMBALLI = MyBase.Columns("QUANTITAIMBALLI")
            Me.columnQUANTITAUTILIZZATA = MyBase.Columns("QUANTITAUTILIZZATA")
            Me.columnQUANTITAMANCANTESUORDINE = MyBase.Columns("QUANTITAMANCANTESUORDINE")
            Me.columnQUANTITAMANCANTESETTIMANA = MyBase.Columns("QUANTITAMANCANTESETTIMANA")
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Private Sub InitClass()
            Me.columnCODICEGRUPPOIMBALLI = New Global.System.Data.DataColumn("CODICEGRUPPOIMBALLI", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCODICEGRUPPOIMBALLI)
            Me.columnCODICECOMPONENTE = New Global.System.Data.DataColumn("CODICECOMPONENTE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCODICECOMPONENTE)
            Me.columnDESCRIZIONECOMPONENTE = New Global.System.Data.DataColumn("DESCRIZIONECOMPONENTE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDESCRIZIONECOMPONENTE)
            Me.columnDESCRIZIONEGRUPPOIMBALLI = New Global.System.Data.DataColumn("DESCRIZIONEGRUPPOIMBALLI", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDESCRIZIONEGRUPPOIMBALLI)
            Me.columnMAGAZZINO = New Global.System.Data.DataColumn("MAGAZZINO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMAGAZZINO)
            Me.columnCAPACITAIMBALLO = New Global.System.Data.DataColumn("CAPACITAIMBALLO", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCAPACITAIMBALLO)
            Me.columnUM = New Global.System.Data.DataColumn("UM", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnUM)
            Me.columnQUANTITAIMBALLI = New Global.System.Data.DataColumn("QUANTITAIMBALLI", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnQUANTITAIMBALLI)
            Me.columnQUANTITAUTILIZZATA = New Global.System.Data.DataColumn("QUANTITAUTILIZZATA", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnQUANTITAUTILIZZATA)
            Me.columnQUANTITAMANCANTESUORDINE = New Global.System.Data.DataColumn("QUANTITAMANCANTESUORDINE", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnQUANTITAMANCANTESUORDINE)
            Me.columnQUANTITAMANCANTESETTIMANA = New Global.System.Data.DataColumn("QUANTITAMANCANTESETTIMANA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnQUANTITAMANCANTESETTIMANA)
            Me.columnCODICEGRUPPOIMBALLI.MaxLength = 50
            Me.columnCODICECOMPONENTE.MaxLength = 50
            Me.columnDESCRIZIONECOMPONENTE.MaxLength = 1024
            Me.columnDESCRIZIONEGRUPPOIMBALLI.MaxLength = 255
            Me.columnMAGAZZINO.MaxLength = 20
            Me.columnUM.MaxLength = 20
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function NewImballiRow() As ImballiRow
            Return CType(Me.NewRow,ImballiRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New ImballiRow(builder)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(ImballiRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            RaiseEvent ImballiRowChanged(Me, New ImballiRowChangeEvent(CType(e.Row,ImballiRow), e.Action))
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            RaiseEvent ImballiRowChanging(Me, New ImballiRowChangeEvent(CType(e.Row,ImballiRow), e.Action))
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            RaiseEvent ImballiRowDeleted(Me, New ImballiRowChangeEvent(CType(e.Row,ImballiRow), e.Action))
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            RaiseEvent ImballiRowDeleting(Me, New ImballiRowChangeEvent(CType(e.Row,ImballiRow), e.Action))
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub RemoveImballiRow(ByVal row As ImballiRow)
            Me.Rows.Remove(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Shared Function GetTypedTableSchema(ByVal xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
            Dim type As Global.System.Xml.Schema.XmlSchemaComplexType = New Global.System.Xml.Schema.XmlSchemaComplexType()
            Dim sequence As Global.System.Xml.Schema.XmlSchemaSequence = New Global.System.Xml.Schema.XmlSchemaSequence()
            Dim ds As DistintaOrdPrz = New DistintaOrdPrz()
            Dim any1 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
            any1.Namespace = "http://www.w3.org/2001/XMLSchema"
            any1.MinOccurs = New Decimal(0)
            any1.MaxOccurs = Decimal.MaxValue
            any1.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any1)
            Dim any2 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
            any2.Namespace = "urn:schemas-microsoft-com:xml-diffgram-v1"
            any2.MinOccurs = New Decimal(1)
            any2.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any2)
            Dim attribute1 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute()
            attribute1.Name = "namespace"
            attribute1.FixedValue = ds.Namespace
            type.Attributes.Add(attribute1)
            Dim attribute2 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute()
            attribute2.Name = "tableTypeName"
            attribute2.FixedValue = "ImballiDataTable"
            type.Attributes.Add(attribute2)
            type.Particle = sequence
            Dim dsSchema As Global.System.Xml.Schema.XmlSchema = ds.GetSchemaSerializable
            If xs.Contains(dsSchema.TargetNamespace) Then
                Dim s1 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
                Dim s2 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
                Try 
                    Dim schema As Global.System.Xml.Schema.XmlSchema = Nothing
                    dsSchema.Write(s1)
                    Dim schemas As Global.System.Collections.IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator
                    Do While schemas.MoveNext
                        schema = CType(schemas.Current,Global.System.Xml.Schema.XmlSchema)
                        s2.SetLength(0)
                        schema.Write(s2)
                        If (s1.Length = s2.Length) Then
                            s1.Position = 0
                            s2.Position = 0
                            
                            Do While ((s1.Position <> s1.Length)  _
                                        AndAlso (s1.ReadByte = s2.ReadByte))
                                
                                
                            Loop
                            If (s1.Position = s1.Length) Then
                                Return type
                            End If
                        End If
                        
                    Loop
                Finally
                    If (Not (s1) Is Nothing) Then
                        s1.Close
                    End If
                    If (Not (s2) Is Nothing) Then
                        s2.Close
                    End If
                End Try
            End If
            xs.Add(dsSchema)
            Return type
        End Function
    End Class
    
    '''<summary>
    '''Represents the strongly named DataTable class.
    '''</summary>
    <Global.System.Serializable(),  _
     Global.System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedTableSchema")>  _
    Partial Public Class OrdineProduzioneDataTable
        Inherits Global.System.Data.TypedTableBase(Of OrdineProduzioneRow)
        
        Private columnNUMEROORDINE As Global.System.Data.DataColumn
        
        Private columnDATAORDINE As Global.System.Data.DataColumn
        
        Private columnCODICEPRODOTTO As Global.System.Data.DataColumn
        
        Private columnDESCPROD As Global.System.Data.DataColumn
        
        Private columnLINEAPRODUZIONE As Global.System.Data.DataColumn
        
        Private columnDESCLINEAPRODUZIONE As Global.System.Data.DataColumn
        
        Private columnMAGAZZINO As Global.System.Data.DataColumn
        
        Private columnDATAINIZIO As Global.System.Data.DataColumn
        
        Private columnDATAFINE As Global.System.Data.DataColumn
        
        Private columnQUANTITA As Global.System.Data.DataColumn
        
        Private columnQUANTITAVERSATA As Global.System.Data.DataColumn
        
        Private columnCOMMESSA As Global.System.Data.DataColumn
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub New()
            MyBase.New
            Me.TableName = "OrdineProduzione"
            Me.BeginInit
            Me.InitClass
            Me.EndInit
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub New(ByVal table As Global.System.Data.DataTable)
            MyBase.New
            Me.TableName = table.TableName
            If (table.CaseSensitive <> table.DataSet.CaseSensitive) Then
                Me.CaseSensitive = table.CaseSensitive
            End If
            If (table.Locale.ToString <> table.DataSet.Locale.ToString) Then
                Me.Locale = table.Locale
            End If
            If (table.Namespace <> table.DataSet.Namespace) Then
                Me.Namespace = table.Namespace
            End If
            Me.Prefix = table.Prefix
            Me.MinimumCapacity = table.MinimumCapacity
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            Me.InitVars
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property NUMEROORDINEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNUMEROORDINE
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DATAORDINEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDATAORDINE
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CODICEPRODOTTOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODICEPRODOTTO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DESCPRODColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCPROD
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property LINEAPRODUZIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLINEAPRODUZIONE
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DESCLINEAPRODUZIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCLINEAPRODUZIONE
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property MAGAZZINOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMAGAZZINO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DATAINIZIOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDATAINIZIO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DATAFINEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDATAFINE
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property QUANTITAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnQUANTITA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property QUANTITAVERSATAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnQUANTITAVERSATA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property COMMESSAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCOMMESSA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"),  _
         Global.System.ComponentModel.Browsable(false)>  _
        Public ReadOnly Property Count() As Integer
            Get
                Return Me.Rows.Count
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Default ReadOnly Property Item(ByVal index As Integer) As OrdineProduzioneRow
            Get
                Return CType(Me.Rows(index),OrdineProduzioneRow)
            End Get
        End Property
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event OrdineProduzioneRowChanging As OrdineProduzioneRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event OrdineProduzioneRowChanged As OrdineProduzioneRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event OrdineProduzioneRowDeleting As OrdineProduzioneRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event OrdineProduzioneRowDeleted As OrdineProduzioneRowChangeEventHandler
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overloads Sub AddOrdineProduzioneRow(ByVal row As OrdineProduzioneRow)
            Me.Rows.Add(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overloads Function AddOrdineProduzioneRow( _
                    ByVal NUMEROORDINE As String,  _
                    ByVal DATAORDINE As Integer,  _
                    ByVal CODICEPRODOTTO As String,  _
                    ByVal DESCPROD As String,  _
                    ByVal LINEAPRODUZIONE As String,  _
                    ByVal DESCLINEAPRODUZIONE As String,  _
                    ByVal MAGAZZINO As String,  _
                    ByVal DATAINIZIO As Integer,  _
                    ByVal DATAFINE As Integer,  _
                    ByVal QUANTITA As String,  _
                    ByVal QUANTITAVERSATA As String,  _
                    ByVal COMMESSA As String) As OrdineProduzioneRow
            Dim rowOrdineProduzioneRow As OrdineProduzioneRow = CType(Me.NewRow,OrdineProduzioneRow)
            Dim columnValuesArray() As Object = New Object() {NUMEROORDINE, DATAORDINE, CODICEPRODOTTO, DESCPROD, LINEAPRODUZIONE, DESCLINEAPRODUZIONE, MAGAZZINO, DATAINIZIO, DATAFINE, QUANTITA, QUANTITAVERSATA, COMMESSA}
            rowOrdineProduzioneRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowOrdineProduzioneRow)
            Return rowOrdineProduzioneRow
        End Function
        
    End Class
    
End Class
