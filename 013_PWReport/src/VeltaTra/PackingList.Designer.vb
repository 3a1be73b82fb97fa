Imports PWReport
Namespace Global.VeltaTra
'''<summary>
'''Represents a strongly typed in-memory cache of data.
'''</summary>
<Global.System.Serializable(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.ComponentModel.ToolboxItem(true),  _
 Global.System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedDataSetSchema"),  _
 Global.System.Xml.Serialization.XmlRootAttribute("PackingList"),  _
 Global.System.ComponentModel.Design.HelpKeywordAttribute("vs.data.DataSet")>  _
Public Class PackingList
    Inherits Global.System.Data.DataSet
    
    Private tablePklistDettRows As PklistDettRowsDataTable
    
    Private _schemaSerializationMode As Global.System.Data.SchemaSerializationMode = Global.System.Data.SchemaSerializationMode.IncludeSchema
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
    Public Sub New()
        MyBase.New
        Me.BeginInit
        Me.InitClass
        Dim schemaChangedHandler As Global.System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
        AddHandler MyBase.Tables.CollectionChanged, schemaChangedHandler
        AddHandler MyBase.Relations.CollectionChanged, schemaChangedHandler
        Me.EndInit
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
    Protected Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context, false)
        If (Me.IsBinarySerialized(info, context) = true) Then
            Me.InitVars(false)
            Dim schemaChangedHandler1 As Global.System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
            AddHandler Me.Tables.CollectionChanged, schemaChangedHandler1
            AddHandler Me.Relations.CollectionChanged, schemaChangedHandler1
            Return
        End If
        Dim strSchema As String = CType(info.GetValue("XmlSchema", GetType(String)),String)
        If (Me.DetermineSchemaSerializationMode(info, context) = Global.System.Data.SchemaSerializationMode.IncludeSchema) Then
            Dim ds As Global.System.Data.DataSet = New Global.System.Data.DataSet()
            ds.ReadXmlSchema(New Global.System.Xml.XmlTextReader(New Global.System.IO.StringReader(strSchema)))
            If (Not (ds.Tables("PklistDettRows")) Is Nothing) Then
                MyBase.Tables.Add(New PklistDettRowsDataTable(ds.Tables("PklistDettRows")))
            End If
            Me.DataSetName = ds.DataSetName
            Me.Prefix = ds.Prefix
            Me.Namespace = ds.Namespace
            Me.Locale = ds.Locale
            Me.CaseSensitive = ds.CaseSensitive
            Me.EnforceConstraints = ds.EnforceConstraints
            Me.Merge(ds, false, Global.System.Data.MissingSchemaAction.Add)
            Me.InitVars
        Else
            Me.ReadXmlSchema(New Global.System.Xml.XmlTextReader(New Global.System.IO.StringReader(strSchema)))
        End If
        Me.GetSerializationData(info, context)
        Dim schemaChangedHandler As Global.System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
        AddHandler MyBase.Tables.CollectionChanged, schemaChangedHandler
        AddHandler Me.Relations.CollectionChanged, schemaChangedHandler
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"),  _
     Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property PklistDettRows() As PklistDettRowsDataTable
        Get
            Return Me.tablePklistDettRows
        End Get
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"),  _
     Global.System.ComponentModel.BrowsableAttribute(true),  _
     Global.System.ComponentModel.DesignerSerializationVisibilityAttribute(Global.System.ComponentModel.DesignerSerializationVisibility.Visible)>  _
    Public Overrides Property SchemaSerializationMode() As Global.System.Data.SchemaSerializationMode
        Get
            Return Me._schemaSerializationMode
        End Get
        Set
            Me._schemaSerializationMode = value
        End Set
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"),  _
     Global.System.ComponentModel.DesignerSerializationVisibilityAttribute(Global.System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Shadows ReadOnly Property Tables() As Global.System.Data.DataTableCollection
        Get
            Return MyBase.Tables
        End Get
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"),  _
     Global.System.ComponentModel.DesignerSerializationVisibilityAttribute(Global.System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Shadows ReadOnly Property Relations() As Global.System.Data.DataRelationCollection
        Get
            Return MyBase.Relations
        End Get
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
    Protected Overrides Sub InitializeDerivedDataSet()
        Me.BeginInit
        Me.InitClass
        Me.EndInit
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
    Public Overrides Function Clone() As Global.System.Data.DataSet
        Dim cln As PackingList = CType(MyBase.Clone,PackingList)
        cln.InitVars
        cln.SchemaSerializationMode = Me.SchemaSerializationMode
        Return cln
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
    Protected Overrides Function ShouldSerializeTables() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
    Protected Overrides Function ShouldSerializeRelations() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
    Protected Overrides Sub ReadXmlSerializable(ByVal reader As Global.System.Xml.XmlReader)
        If (Me.DetermineSchemaSerializationMode(reader) = Global.System.Data.SchemaSerializationMode.IncludeSchema) Then
            Me.Reset
            Dim ds As Global.System.Data.DataSet = New Global.System.Data.DataSet()
            ds.ReadXml(reader)
            If (Not (ds.Tables("PklistDettRows")) Is Nothing) Then
                MyBase.Tables.Add(New PklistDettRowsDataTable(ds.Tables("PklistDettRows")))
            End If
            Me.DataSetName = ds.DataSetName
            Me.Prefix = ds.Prefix
            Me.Namespace = ds.Namespace
            Me.Locale = ds.Locale
            Me.CaseSensitive = ds.CaseSensitive
            Me.EnforceConstraints = ds.EnforceConstraints
            Me.Merge(ds, false, Global.System.Data.MissingSchemaAction.Add)
            Me.InitVars
        Else
            Me.ReadXml(reader)
            Me.InitVars
        End If
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
    Protected Overrides Function GetSchemaSerializable() As Global.System.Xml.Schema.XmlSchema
        Dim stream As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
        Me.WriteXmlSchema(New Global.System.Xml.XmlTextWriter(stream, Nothing))
        stream.Position = 0
        Return Global.System.Xml.Schema.XmlSchema.Read(New Global.System.Xml.XmlTextReader(stream), Nothing)
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
    Friend Overloads Sub InitVars()
        Me.InitVars(true)
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
    Friend Overloads Sub InitVars(ByVal initTable As Boolean)
        Me.tablePklistDettRows = CType(MyBase.Tables("PklistDettRows"),PklistDettRowsDataTable)
        If (initTable = true) Then
            If (Not (Me.tablePklistDettRows) Is Nothing) Then
                Me.tablePklistDettRows.InitVars
            End If
        End If
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
    Private Sub InitClass()
        Me.DataSetName = "PackingList"
        Me.Prefix = ""
        Me.Namespace = "http://tempuri.org/PackingList.xsd"
        Me.EnforceConstraints = true
        Me.SchemaSerializationMode = Global.System.Data.SchemaSerializationMode.IncludeSchema
        Me.tablePklistDettRows = New PklistDettRowsDataTable()
        MyBase.Tables.Add(Me.tablePklistDettRows)
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
    Private Function ShouldSerializePklistDettRows() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
    Private Sub SchemaChanged(ByVal sender As Object, ByVal e As Global.System.ComponentModel.CollectionChangeEventArgs)
        If (e.Action = Global.System.ComponentModel.CollectionChangeAction.Remove) Then
            Me.InitVars
        End If
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
    Public Shared Function GetTypedDataSetSchema(ByVal xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
        Dim ds As PackingList = New PackingList()
        Dim type As Global.System.Xml.Schema.XmlSchemaComplexType = New Global.System.Xml.Schema.XmlSchemaComplexType()
        Dim sequence As Global.System.Xml.Schema.XmlSchemaSequence = New Global.System.Xml.Schema.XmlSchemaSequence()
        Dim any As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
        any.Namespace = ds.Namespace
        sequence.Items.Add(any)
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
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
    Public Delegate Sub PklistDettRowsRowChangeEventHandler(ByVal sender As Object, ByVal e As PklistDettRowsRowChangeEvent)
    
    '''<summary>
    '''Represents the strongly named DataTable class.
    '''</summary>
    <Global.System.Serializable(),  _
     Global.System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedTableSchema")>  _
    Public Class PklistDettRowsDataTable
        Inherits Global.System.Data.TypedTableBase(Of PklistDettRowsRow)
        
        Private columnTOTALECOLLI As Global.System.Data.DataColumn
        
        Private columnTOTALEPESONETTO As Global.System.Data.DataColumn
        
        Private columnTOTALEPESOLORDO As Global.System.Data.DataColumn
        
        Private columnTOTALEPALLET As Global.System.Data.DataColumn
        
        Private columnTOTALEPESOPALLET As Global.System.Data.DataColumn
        
        Private columnTOTALEVOLUME As Global.System.Data.DataColumn
        
        Private columnTOTALEVOLUMETEORICO As Global.System.Data.DataColumn
        
        Private columnCHIAVERIGA As Global.System.Data.DataColumn
        
        Private columnCHIAVEPACKINGLIST As Global.System.Data.DataColumn
        
        Private columnCHIAVEALLESTIMENTO As Global.System.Data.DataColumn
        
        Private columnCHIAVEDDT As Global.System.Data.DataColumn
        
        Private columnCHIAVERIGADDT As Global.System.Data.DataColumn
        
        Private columnCODICEPRODOTTO As Global.System.Data.DataColumn
        
        Private columnDESCRIZIONEPRODOTTO As Global.System.Data.DataColumn
        
        Private columnQUANTITAORIGINE As Global.System.Data.DataColumn
        
        Private columnTIPOPALLET As Global.System.Data.DataColumn
        
        Private columnNUMPALLETDA As Global.System.Data.DataColumn
        
        Private columnNUMPALLETA As Global.System.Data.DataColumn
        
        Private columnCHIAVEIMBALLO As Global.System.Data.DataColumn
        
        Private columnGRUPPOIMBALLO As Global.System.Data.DataColumn
        
        Private columnCOMPONENTEIMBALLO As Global.System.Data.DataColumn
        
        Private columnCAPACITAIMBALLO As Global.System.Data.DataColumn
        
        Private columnNUMIMBALLODA As Global.System.Data.DataColumn
        
        Private columnNUMIMBALLOA As Global.System.Data.DataColumn
        
        Private columnQUANTITAASSOCIATA As Global.System.Data.DataColumn
        
        Private columnUMPESO As Global.System.Data.DataColumn
        
        Private columnPESONETTO As Global.System.Data.DataColumn
        
        Private columnPESOLORDO As Global.System.Data.DataColumn
        
        Private columnDIMLUNIMBALLO As Global.System.Data.DataColumn
        
        Private columnDIMLARIMBALLO As Global.System.Data.DataColumn
        
        Private columnDIMALTIMBALLO As Global.System.Data.DataColumn
        
        Private columnDIMENSIONIIMBALLO As Global.System.Data.DataColumn
        
        Private columnVOLUMEIMBALLO As Global.System.Data.DataColumn
        
        Private columnDIMLUNPALLET As Global.System.Data.DataColumn
        
        Private columnDIMLARPALLET As Global.System.Data.DataColumn
        
        Private columnDIMALTPALLET As Global.System.Data.DataColumn
        
        Private columnDIMENSIONIPALLET As Global.System.Data.DataColumn
        
        Private columnVOLUMEPALLET As Global.System.Data.DataColumn
        
        Private columnPESOPALLET As Global.System.Data.DataColumn
        
        Private columnCODINDICONS As Global.System.Data.DataColumn
        
        Private columnNUMERODDT As Global.System.Data.DataColumn
        
        Private columnDATADDT As Global.System.Data.DataColumn
        
        Private columnNUMEROALLESTIMENTO As Global.System.Data.DataColumn
        
        Private columnDATAALLESTIMENTO As Global.System.Data.DataColumn
        
        Private columnDESCRIZIONEPALLET As Global.System.Data.DataColumn
        
        Private columnDESCRIZIONECOMPONENTEIMBALLO As Global.System.Data.DataColumn
        
        Private columnINTESTATARIO As Global.System.Data.DataColumn
        
        Private columnCLIENTEFATTURAZIONE As Global.System.Data.DataColumn
        
        Private columnINDIRIZZOALTERNATIVO As Global.System.Data.DataColumn
        
        Private columnRAGIONEINTESTATARIO As Global.System.Data.DataColumn
        
        Private columnINDIRIZZO As Global.System.Data.DataColumn
        
        Private columnCIVICO As Global.System.Data.DataColumn
        
        Private columnLOCALITA As Global.System.Data.DataColumn
        
        Private columnPROVINCIA As Global.System.Data.DataColumn
        
        Private columnTELEFONO As Global.System.Data.DataColumn
        
        Private columnCAP As Global.System.Data.DataColumn
        
        Private columnRAGIONECLIEFATT As Global.System.Data.DataColumn
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub New()
            MyBase.New
            Me.TableName = "PklistDettRows"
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
        Public ReadOnly Property TOTALECOLLIColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTOTALECOLLI
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property TOTALEPESONETTOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTOTALEPESONETTO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property TOTALEPESOLORDOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTOTALEPESOLORDO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property TOTALEPALLETColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTOTALEPALLET
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property TOTALEPESOPALLETColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTOTALEPESOPALLET
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property TOTALEVOLUMEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTOTALEVOLUME
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property TOTALEVOLUMETEORICOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTOTALEVOLUMETEORICO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CHIAVERIGAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCHIAVERIGA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CHIAVEPACKINGLISTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCHIAVEPACKINGLIST
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CHIAVEALLESTIMENTOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCHIAVEALLESTIMENTO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CHIAVEDDTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCHIAVEDDT
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CHIAVERIGADDTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCHIAVERIGADDT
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
        Public ReadOnly Property DESCRIZIONEPRODOTTOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCRIZIONEPRODOTTO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property QUANTITAORIGINEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnQUANTITAORIGINE
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property TIPOPALLETColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTIPOPALLET
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property NUMPALLETDAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNUMPALLETDA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property NUMPALLETAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNUMPALLETA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CHIAVEIMBALLOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCHIAVEIMBALLO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property GRUPPOIMBALLOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnGRUPPOIMBALLO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property COMPONENTEIMBALLOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCOMPONENTEIMBALLO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CAPACITAIMBALLOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCAPACITAIMBALLO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property NUMIMBALLODAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNUMIMBALLODA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property NUMIMBALLOAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNUMIMBALLOA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property QUANTITAASSOCIATAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnQUANTITAASSOCIATA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property UMPESOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnUMPESO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property PESONETTOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPESONETTO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property PESOLORDOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPESOLORDO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DIMLUNIMBALLOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDIMLUNIMBALLO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DIMLARIMBALLOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDIMLARIMBALLO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DIMALTIMBALLOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDIMALTIMBALLO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DIMENSIONIIMBALLOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDIMENSIONIIMBALLO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property VOLUMEIMBALLOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnVOLUMEIMBALLO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DIMLUNPALLETColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDIMLUNPALLET
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DIMLARPALLETColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDIMLARPALLET
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DIMALTPALLETColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDIMALTPALLET
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DIMENSIONIPALLETColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDIMENSIONIPALLET
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property VOLUMEPALLETColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnVOLUMEPALLET
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property PESOPALLETColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPESOPALLET
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CODINDICONSColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODINDICONS
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property NUMERODDTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNUMERODDT
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DATADDTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDATADDT
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property NUMEROALLESTIMENTOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNUMEROALLESTIMENTO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DATAALLESTIMENTOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDATAALLESTIMENTO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DESCRIZIONEPALLETColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCRIZIONEPALLET
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DESCRIZIONECOMPONENTEIMBALLOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCRIZIONECOMPONENTEIMBALLO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property INTESTATARIOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINTESTATARIO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CLIENTEFATTURAZIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCLIENTEFATTURAZIONE
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property INDIRIZZOALTERNATIVOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINDIRIZZOALTERNATIVO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property RAGIONEINTESTATARIOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRAGIONEINTESTATARIO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property INDIRIZZOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINDIRIZZO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CIVICOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCIVICO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property LOCALITAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLOCALITA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property PROVINCIAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPROVINCIA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property TELEFONOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTELEFONO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CAPColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCAP
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property RAGIONECLIEFATTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRAGIONECLIEFATT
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
        Public Default ReadOnly Property Item(ByVal index As Integer) As PklistDettRowsRow
            Get
                Return CType(Me.Rows(index),PklistDettRowsRow)
            End Get
        End Property
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event PklistDettRowsRowChanging As PklistDettRowsRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event PklistDettRowsRowChanged As PklistDettRowsRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event PklistDettRowsRowDeleting As PklistDettRowsRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event PklistDettRowsRowDeleted As PklistDettRowsRowChangeEventHandler
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overloads Sub AddPklistDettRowsRow(ByVal row As PklistDettRowsRow)
            Me.Rows.Add(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overloads Function AddPklistDettRowsRow(ByVal TOTALECOLLI As Integer, ByVal TOTALEPESONETTO As Decimal, ByVal TOTALEPESOLORDO As Decimal, ByVal TOTALEPALLET As Integer, ByVal TOTALEPESOPALLET As Decimal, ByVal TOTALEVOLUME As Decimal, ByVal TOTALEVOLUMETEORICO As Decimal, ByVal CHIAVERIGA As Integer, ByVal CHIAVEPACKINGLIST As Integer, ByVal CHIAVEALLESTIMENTO As Integer, ByVal CHIAVEDDT As Integer, ByVal CHIAVERIGADDT As Integer, ByVal CODICEPRODOTTO As String, ByVal DESCRIZIONEPRODOTTO As String, ByVal QUANTITAORIGINE As Decimal, ByVal TIPOPALLET As String, ByVal NUMPALLETDA As Integer, ByVal NUMPALLETA As Integer, ByVal CHIAVEIMBALLO As Integer, ByVal GRUPPOIMBALLO As String, ByVal COMPONENTEIMBALLO As String, ByVal CAPACITAIMBALLO As Decimal, ByVal NUMIMBALLODA As Integer, ByVal NUMIMBALLOA As Integer, ByVal QUANTITAASSOCIATA As Decimal, ByVal UMPESO As String, ByVal PESONETTO As Decimal, ByVal PESOLORDO As Decimal, ByVal DIMLUNIMBALLO As Decimal, ByVal DIMLARIMBALLO As Decimal, ByVal DIMALTIMBALLO As Decimal, ByVal DIMENSIONIIMBALLO As String, ByVal VOLUMEIMBALLO As Decimal, ByVal DIMLUNPALLET As Decimal, ByVal DIMLARPALLET As Decimal, ByVal DIMALTPALLET As Decimal, ByVal DIMENSIONIPALLET As String, ByVal VOLUMEPALLET As Decimal, ByVal PESOPALLET As Decimal, ByVal CODINDICONS As String, ByVal NUMERODDT As String, ByVal DATADDT As Integer, ByVal NUMEROALLESTIMENTO As String, ByVal DATAALLESTIMENTO As Integer, ByVal DESCRIZIONEPALLET As String, ByVal DESCRIZIONECOMPONENTEIMBALLO As String, ByVal INTESTATARIO As String, ByVal CLIENTEFATTURAZIONE As String, ByVal INDIRIZZOALTERNATIVO As String, ByVal RAGIONEINTESTATARIO As String, ByVal INDIRIZZO As String, ByVal CIVICO As String, ByVal LOCALITA As String, ByVal PROVINCIA As String, ByVal TELEFONO As String, ByVal CAP As String, ByVal RAGIONECLIEFATT As String) As PklistDettRowsRow
            Dim rowPklistDettRowsRow As PklistDettRowsRow = CType(Me.NewRow,PklistDettRowsRow)
            Dim columnValuesArray() As Object = New Object() {TOTALECOLLI, TOTALEPESONETTO, TOTALEPESOLORDO, TOTALEPALLET, TOTALEPESOPALLET, TOTALEVOLUME, TOTALEVOLUMETEORICO, CHIAVERIGA, CHIAVEPACKINGLIST, CHIAVEALLESTIMENTO, CHIAVEDDT, CHIAVERIGADDT, CODICEPRODOTTO, DESCRIZIONEPRODOTTO, QUANTITAORIGINE, TIPOPALLET, NUMPALLETDA, NUMPALLETA, CHIAVEIMBALLO, GRUPPOIMBALLO, COMPONENTEIMBALLO, CAPACITAIMBALLO, NUMIMBALLODA, NUMIMBALLOA, QUANTITAASSOCIATA, UMPESO, PESONETTO, PESOLORDO, DIMLUNIMBALLO, DIMLARIMBALLO, DIMALTIMBALLO, DIMENSIONIIMBALLO, VOLUMEIMBALLO, DIMLUNPALLET, DIMLARPALLET, DIMALTPALLET, DIMENSIONIPALLET, VOLUMEPALLET, PESOPALLET, CODINDICONS, NUMERODDT, DATADDT, NUMEROALLESTIMENTO, DATAALLESTIMENTO, DESCRIZIONEPALLET, DESCRIZIONECOMPONENTEIMBALLO, INTESTATARIO, CLIENTEFATTURAZIONE, INDIRIZZOALTERNATIVO, RAGIONEINTESTATARIO, INDIRIZZO, CIVICO, LOCALITA, PROVINCIA, TELEFONO, CAP, RAGIONECLIEFATT}
            rowPklistDettRowsRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowPklistDettRowsRow)
            Return rowPklistDettRowsRow
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overrides Function Clone() As Global.System.Data.DataTable
            Dim cln As PklistDettRowsDataTable = CType(MyBase.Clone,PklistDettRowsDataTable)
            cln.InitVars
            Return cln
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New PklistDettRowsDataTable()
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub InitVars()
            Me.columnTOTALECOLLI = MyBase.Columns("TOTALECOLLI")
            Me.columnTOTALEPESONETTO = MyBase.Columns("TOTALEPESONETTO")
            Me.columnTOTALEPESOLORDO = MyBase.Columns("TOTALEPESOLORDO")
            Me.columnTOTALEPALLET = MyBase.Columns("TOTALEPALLET")
            Me.columnTOTALEPESOPALLET = MyBase.Columns("TOTALEPESOPALLET")
            Me.columnTOTALEVOLUME = MyBase.Columns("TOTALEVOLUME")
            Me.columnTOTALEVOLUMETEORICO = MyBase.Columns("TOTALEVOLUMETEORICO")
            Me.columnCHIAVERIGA = MyBase.Columns("CHIAVERIGA")
            Me.columnCHIAVEPACKINGLIST = MyBase.Columns("CHIAVEPACKINGLIST")
            Me.columnCHIAVEALLESTIMENTO = MyBase.Columns("CHIAVEALLESTIMENTO")
            Me.columnCHIAVEDDT = MyBase.Columns("CHIAVEDDT")
            Me.columnCHIAVERIGADDT = MyBase.Columns("CHIAVERIGADDT")
            Me.columnCODICEPRODOTTO = MyBase.Columns("CODICEPRODOTTO")
            Me.columnDESCRIZIONEPRODOTTO = MyBase.Columns("DESCRIZIONEPRODOTTO")
            Me.columnQUANTITAORIGINE = MyBase.Columns("QUANTITAORIGINE")
            Me.columnTIPOPALLET = MyBase.Columns("TIPOPALLET")
            Me.columnNUMPALLETDA = MyBase.Columns("NUMPALLETDA")
            Me.columnNUMPALLETA = MyBase.Columns("NUMPALLETA")
            Me.columnCHIAVEIMBALLO = MyBase.Columns("CHIAVEIMBALLO")
            Me.columnGRUPPOIMBALLO = MyBase.Columns("GRUPPOIMBALLO")
            Me.columnCOMPONENTEIMBALLO = MyBase.Columns("COMPONENTEIMBALLO")
            Me.columnCAPACITAIMBALLO = MyBase.Columns("CAPACITAIMBALLO")
            Me.columnNUMIMBALLODA = MyBase.Columns("NUMIMBALLODA")
            Me.columnNUMIMBALLOA = MyBase.Columns("NUMIMBALLOA")
            Me.columnQUANTITAASSOCIATA = MyBase.Columns("QUANTITAASSOCIATA")
            Me.columnUMPESO = MyBase.Columns("UMPESO")
            Me.columnPESONETTO = MyBase.Columns("PESONETTO")
            Me.columnPESOLORDO = MyBase.Columns("PESOLORDO")
            Me.columnDIMLUNIMBALLO = MyBase.Columns("DIMLUNIMBALLO")
            Me.columnDIMLARIMBALLO = MyBase.Columns("DIMLARIMBALLO")
            Me.columnDIMALTIMBALLO = MyBase.Columns("DIMALTIMBALLO")
            Me.columnDIMENSIONIIMBALLO = MyBase.Columns("DIMENSIONIIMBALLO")
            Me.columnVOLUMEIMBALLO = MyBase.Columns("VOLUMEIMBALLO")
            Me.columnDIMLUNPALLET = MyBase.Columns("DIMLUNPALLET")
            Me.columnDIMLARPALLET = MyBase.Columns("DIMLARPALLET")
            Me.columnDIMALTPALLET = MyBase.Columns("DIMALTPALLET")
            Me.columnDIMENSIONIPALLET = MyBase.Columns("DIMENSIONIPALLET")
            Me.columnVOLUMEPALLET = MyBase.Columns("VOLUMEPALLET")
            Me.columnPESOPALLET = MyBase.Columns("PESOPALLET")
            Me.columnCODINDICONS = MyBase.Columns("CODINDICONS")
            Me.columnNUMERODDT = MyBase.Columns("NUMERODDT")
            Me.columnDATADDT = MyBase.Columns("DATADDT")
            Me.columnNUMEROALLESTIMENTO = MyBase.Columns("NUMEROALLESTIMENTO")
            Me.columnDATAALLESTIMENTO = MyBase.Columns("DATAALLESTIMENTO")
            Me.columnDESCRIZIONEPALLET = MyBase.Columns("DESCRIZIONEPALLET")
            Me.columnDESCRIZIONECOMPONENTEIMBALLO = MyBase.Columns("DESCRIZIONECOMPONENTEIMBALLO")
            Me.columnINTESTATARIO = MyBase.Columns("INTESTATARIO")
            Me.columnCLIENTEFATTURAZIONE = MyBase.Columns("CLIENTEFATTURAZIONE")
            Me.columnINDIRIZZOALTERNATIVO = MyBase.Columns("INDIRIZZOALTERNATIVO")
            Me.columnRAGIONEINTESTATARIO = MyBase.Columns("RAGIONEINTESTATARIO")
            Me.columnINDIRIZZO = MyBase.Columns("INDIRIZZO")
            Me.columnCIVICO = MyBase.Columns("CIVICO")
            Me.columnLOCALITA = MyBase.Columns("LOCALITA")
            Me.columnPROVINCIA = MyBase.Columns("PROVINCIA")
            Me.columnTELEFONO = MyBase.Columns("TELEFONO")
            Me.columnCAP = MyBase.Columns("CAP")
            Me.columnRAGIONECLIEFATT = MyBase.Columns("RAGIONECLIEFATT")
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Private Sub InitClass()
            Me.columnTOTALECOLLI = New Global.System.Data.DataColumn("TOTALECOLLI", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTOTALECOLLI)
            Me.columnTOTALEPESONETTO = New Global.System.Data.DataColumn("TOTALEPESONETTO", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTOTALEPESONETTO)
            Me.columnTOTALEPESOLORDO = New Global.System.Data.DataColumn("TOTALEPESOLORDO", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTOTALEPESOLORDO)
            Me.columnTOTALEPALLET = New Global.System.Data.DataColumn("TOTALEPALLET", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTOTALEPALLET)
            Me.columnTOTALEPESOPALLET = New Global.System.Data.DataColumn("TOTALEPESOPALLET", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTOTALEPESOPALLET)
            Me.columnTOTALEVOLUME = New Global.System.Data.DataColumn("TOTALEVOLUME", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTOTALEVOLUME)
            Me.columnTOTALEVOLUMETEORICO = New Global.System.Data.DataColumn("TOTALEVOLUMETEORICO", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTOTALEVOLUMETEORICO)
            Me.columnCHIAVERIGA = New Global.System.Data.DataColumn("CHIAVERIGA", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCHIAVERIGA)
            Me.columnCHIAVEPACKINGLIST = New Global.System.Data.DataColumn("CHIAVEPACKINGLIST", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCHIAVEPACKINGLIST)
            Me.columnCHIAVEALLESTIMENTO = New Global.System.Data.DataColumn("CHIAVEALLESTIMENTO", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCHIAVEALLESTIMENTO)
            Me.columnCHIAVEDDT = New Global.System.Data.DataColumn("CHIAVEDDT", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCHIAVEDDT)
            Me.columnCHIAVERIGADDT = New Global.System.Data.DataColumn("CHIAVERIGADDT", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCHIAVERIGADDT)
            Me.columnCODICEPRODOTTO = New Global.System.Data.DataColumn("CODICEPRODOTTO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCODICEPRODOTTO)
            Me.columnDESCRIZIONEPRODOTTO = New Global.System.Data.DataColumn("DESCRIZIONEPRODOTTO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDESCRIZIONEPRODOTTO)
            Me.columnQUANTITAORIGINE = New Global.System.Data.DataColumn("QUANTITAORIGINE", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnQUANTITAORIGINE)
            Me.columnTIPOPALLET = New Global.System.Data.DataColumn("TIPOPALLET", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTIPOPALLET)
            Me.columnNUMPALLETDA = New Global.System.Data.DataColumn("NUMPALLETDA", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNUMPALLETDA)
            Me.columnNUMPALLETA = New Global.System.Data.DataColumn("NUMPALLETA", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNUMPALLETA)
            Me.columnCHIAVEIMBALLO = New Global.System.Data.DataColumn("CHIAVEIMBALLO", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCHIAVEIMBALLO)
            Me.columnGRUPPOIMBALLO = New Global.System.Data.DataColumn("GRUPPOIMBALLO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnGRUPPOIMBALLO)
            Me.columnCOMPONENTEIMBALLO = New Global.System.Data.DataColumn("COMPONENTEIMBALLO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCOMPONENTEIMBALLO)
            Me.columnCAPACITAIMBALLO = New Global.System.Data.DataColumn("CAPACITAIMBALLO", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCAPACITAIMBALLO)
            Me.columnNUMIMBALLODA = New Global.System.Data.DataColumn("NUMIMBALLODA", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNUMIMBALLODA)
            Me.columnNUMIMBALLOA = New Global.System.Data.DataColumn("NUMIMBALLOA", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNUMIMBALLOA)
            Me.columnQUANTITAASSOCIATA = New Global.System.Data.DataColumn("QUANTITAASSOCIATA", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnQUANTITAASSOCIATA)
            Me.columnUMPESO = New Global.System.Data.DataColumn("UMPESO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnUMPESO)
            Me.columnPESONETTO = New Global.System.Data.DataColumn("PESONETTO", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPESONETTO)
            Me.columnPESOLORDO = New Global.System.Data.DataColumn("PESOLORDO", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPESOLORDO)
            Me.columnDIMLUNIMBALLO = New Global.System.Data.DataColumn("DIMLUNIMBALLO", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDIMLUNIMBALLO)
            Me.columnDIMLARIMBALLO = New Global.System.Data.DataColumn("DIMLARIMBALLO", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDIMLARIMBALLO)
            Me.columnDIMALTIMBALLO = New Global.System.Data.DataColumn("DIMALTIMBALLO", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDIMALTIMBALLO)
            Me.columnDIMENSIONIIMBALLO = New Global.System.Data.DataColumn("DIMENSIONIIMBALLO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDIMENSIONIIMBALLO)
            Me.columnVOLUMEIMBALLO = New Global.System.Data.DataColumn("VOLUMEIMBALLO", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnVOLUMEIMBALLO)
            Me.columnDIMLUNPALLET = New Global.System.Data.DataColumn("DIMLUNPALLET", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDIMLUNPALLET)
            Me.columnDIMLARPALLET = New Global.System.Data.DataColumn("DIMLARPALLET", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDIMLARPALLET)
            Me.columnDIMALTPALLET = New Global.System.Data.DataColumn("DIMALTPALLET", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDIMALTPALLET)
            Me.columnDIMENSIONIPALLET = New Global.System.Data.DataColumn("DIMENSIONIPALLET", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDIMENSIONIPALLET)
            Me.columnVOLUMEPALLET = New Global.System.Data.DataColumn("VOLUMEPALLET", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnVOLUMEPALLET)
            Me.columnPESOPALLET = New Global.System.Data.DataColumn("PESOPALLET", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPESOPALLET)
            Me.columnCODINDICONS = New Global.System.Data.DataColumn("CODINDICONS", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCODINDICONS)
            Me.columnNUMERODDT = New Global.System.Data.DataColumn("NUMERODDT", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNUMERODDT)
            Me.columnDATADDT = New Global.System.Data.DataColumn("DATADDT", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDATADDT)
            Me.columnNUMEROALLESTIMENTO = New Global.System.Data.DataColumn("NUMEROALLESTIMENTO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNUMEROALLESTIMENTO)
            Me.columnDATAALLESTIMENTO = New Global.System.Data.DataColumn("DATAALLESTIMENTO", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDATAALLESTIMENTO)
            Me.columnDESCRIZIONEPALLET = New Global.System.Data.DataColumn("DESCRIZIONEPALLET", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDESCRIZIONEPALLET)
            Me.columnDESCRIZIONECOMPONENTEIMBALLO = New Global.System.Data.DataColumn("DESCRIZIONECOMPONENTEIMBALLO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDESCRIZIONECOMPONENTEIMBALLO)
            Me.columnINTESTATARIO = New Global.System.Data.DataColumn("INTESTATARIO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnINTESTATARIO)
            Me.columnCLIENTEFATTURAZIONE = New Global.System.Data.DataColumn("CLIENTEFATTURAZIONE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCLIENTEFATTURAZIONE)
            Me.columnINDIRIZZOALTERNATIVO = New Global.System.Data.DataColumn("INDIRIZZOALTERNATIVO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnINDIRIZZOALTERNATIVO)
            Me.columnRAGIONEINTESTATARIO = New Global.System.Data.DataColumn("RAGIONEINTESTATARIO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRAGIONEINTESTATARIO)
            Me.columnINDIRIZZO = New Global.System.Data.DataColumn("INDIRIZZO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnINDIRIZZO)
            Me.columnCIVICO = New Global.System.Data.DataColumn("CIVICO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCIVICO)
            Me.columnLOCALITA = New Global.System.Data.DataColumn("LOCALITA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLOCALITA)
            Me.columnPROVINCIA = New Global.System.Data.DataColumn("PROVINCIA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPROVINCIA)
            Me.columnTELEFONO = New Global.System.Data.DataColumn("TELEFONO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTELEFONO)
            Me.columnCAP = New Global.System.Data.DataColumn("CAP", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCAP)
            Me.columnRAGIONECLIEFATT = New Global.System.Data.DataColumn("RAGIONECLIEFATT", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRAGIONECLIEFATT)
            Me.columnCHIAVERIGA.AllowDBNull = false
            Me.columnCHIAVERIGA.Caption = "CHIAVE"
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function NewPklistDettRowsRow() As PklistDettRowsRow
            Return CType(Me.NewRow,PklistDettRowsRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New PklistDettRowsRow(builder)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(PklistDettRowsRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            RaiseEvent PklistDettRowsRowChanged(Me, New PklistDettRowsRowChangeEvent(CType(e.Row,PklistDettRowsRow), e.Action))
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            RaiseEvent PklistDettRowsRowChanging(Me, New PklistDettRowsRowChangeEvent(CType(e.Row,PklistDettRowsRow), e.Action))
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            RaiseEvent PklistDettRowsRowDeleted(Me, New PklistDettRowsRowChangeEvent(CType(e.Row,PklistDettRowsRow), e.Action))
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            RaiseEvent PklistDettRowsRowDeleting(Me, New PklistDettRowsRowChangeEvent(CType(e.Row,PklistDettRowsRow), e.Action))
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub RemovePklistDettRowsRow(ByVal row As PklistDettRowsRow)
            Me.Rows.Remove(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Shared Function GetTypedTableSchema(ByVal xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
            Dim type As Global.System.Xml.Schema.XmlSchemaComplexType = New Global.System.Xml.Schema.XmlSchemaComplexType()
            Dim sequence As Global.System.Xml.Schema.XmlSchemaSequence = New Global.System.Xml.Schema.XmlSchemaSequence()
            Dim ds As PackingList = New PackingList()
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
            attribute2.FixedValue = "PklistDettRowsDataTable"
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
    '''Represents strongly named DataRow class.
    '''</summary>
    Public Class PklistDettRowsRow
        Inherits Global.System.Data.DataRow
        
        Private tablePklistDettRows As PklistDettRowsDataTable
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tablePklistDettRows = CType(Me.Table,PklistDettRowsDataTable)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TOTALECOLLI() As Integer
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.TOTALECOLLIColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'TOTALECOLLI' nella tabella 'PklistDettRows' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.TOTALECOLLIColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TOTALEPESONETTO() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.TOTALEPESONETTOColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'TOTALEPESONETTO' nella tabella 'PklistDettRows' è DB"& _ 
                            "Null.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.TOTALEPESONETTOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TOTALEPESOLORDO() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.TOTALEPESOLORDOColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'TOTALEPESOLORDO' nella tabella 'PklistDettRows' è DBN"& _ 
                            "ull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.TOTALEPESOLORDOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TOTALEPALLET() As Integer
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.TOTALEPALLETColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'TOTALEPALLET' nella tabella 'PklistDettRows' è DBNull."& _ 
                            "", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.TOTALEPALLETColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TOTALEPESOPALLET() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.TOTALEPESOPALLETColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'TOTALEPESOPALLET' nella tabella 'PklistDettRows' è DB"& _ 
                            "Null.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.TOTALEPESOPALLETColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TOTALEVOLUME() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.TOTALEVOLUMEColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'TOTALEVOLUME' nella tabella 'PklistDettRows' è DBNull"& _ 
                            ".", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.TOTALEVOLUMEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TOTALEVOLUMETEORICO() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.TOTALEVOLUMETEORICOColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'TOTALEVOLUMETEORICO' nella tabella 'PklistDettRows' è "& _ 
                            "DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.TOTALEVOLUMETEORICOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CHIAVERIGA() As Integer
            Get
                Return CType(Me(Me.tablePklistDettRows.CHIAVERIGAColumn),Integer)
            End Get
            Set
                Me(Me.tablePklistDettRows.CHIAVERIGAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CHIAVEPACKINGLIST() As Integer
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.CHIAVEPACKINGLISTColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CHIAVEPACKINGLIST' nella tabella 'PklistDettRows' è DB"& _ 
                            "Null.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.CHIAVEPACKINGLISTColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CHIAVEALLESTIMENTO() As Integer
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.CHIAVEALLESTIMENTOColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CHIAVEALLESTIMENTO' nella tabella 'PklistDettRows' è D"& _ 
                            "BNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.CHIAVEALLESTIMENTOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CHIAVEDDT() As Integer
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.CHIAVEDDTColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CHIAVEDDT' nella tabella 'PklistDettRows' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.CHIAVEDDTColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CHIAVERIGADDT() As Integer
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.CHIAVERIGADDTColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CHIAVERIGADDT' nella tabella 'PklistDettRows' è DBNull"& _ 
                            ".", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.CHIAVERIGADDTColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CODICEPRODOTTO() As String
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.CODICEPRODOTTOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CODICEPRODOTTO' nella tabella 'PklistDettRows' è DBNu"& _ 
                            "ll.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.CODICEPRODOTTOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DESCRIZIONEPRODOTTO() As String
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.DESCRIZIONEPRODOTTOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DESCRIZIONEPRODOTTO' nella tabella 'PklistDettRows' è D"& _ 
                            "BNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.DESCRIZIONEPRODOTTOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property QUANTITAORIGINE() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.QUANTITAORIGINEColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'QUANTITAORIGINE' nella tabella 'PklistDettRows' è DBN"& _ 
                            "ull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.QUANTITAORIGINEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TIPOPALLET() As String
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.TIPOPALLETColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'TIPOPALLET' nella tabella 'PklistDettRows' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.TIPOPALLETColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NUMPALLETDA() As Integer
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.NUMPALLETDAColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'NUMPALLETDA' nella tabella 'PklistDettRows' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.NUMPALLETDAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NUMPALLETA() As Integer
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.NUMPALLETAColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'NUMPALLETA' nella tabella 'PklistDettRows' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.NUMPALLETAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CHIAVEIMBALLO() As Integer
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.CHIAVEIMBALLOColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CHIAVEIMBALLO' nella tabella 'PklistDettRows' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.CHIAVEIMBALLOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property GRUPPOIMBALLO() As String
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.GRUPPOIMBALLOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'GRUPPOIMBALLO' nella tabella 'PklistDettRows' è DBNull"& _ 
                            ".", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.GRUPPOIMBALLOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property COMPONENTEIMBALLO() As String
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.COMPONENTEIMBALLOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'COMPONENTEIMBALLO' nella tabella 'PklistDettRows' è DB"& _ 
                            "Null.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.COMPONENTEIMBALLOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CAPACITAIMBALLO() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.CAPACITAIMBALLOColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CAPACITAIMBALLO' nella tabella 'PklistDettRows' è DBN"& _ 
                            "ull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.CAPACITAIMBALLOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NUMIMBALLODA() As Integer
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.NUMIMBALLODAColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'NUMIMBALLODA' nella tabella 'PklistDettRows' è DBNull"& _ 
                            ".", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.NUMIMBALLODAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NUMIMBALLOA() As Integer
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.NUMIMBALLOAColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'NUMIMBALLOA' nella tabella 'PklistDettRows' è DBNull"& _ 
                            ".", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.NUMIMBALLOAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property QUANTITAASSOCIATA() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.QUANTITAASSOCIATAColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'QUANTITAASSOCIATA' nella tabella 'PklistDettRows' è DB"& _ 
                            "Null.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.QUANTITAASSOCIATAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property UMPESO() As String
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.UMPESOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'UMPESO' nella tabella 'PklistDettRows' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.UMPESOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PESONETTO() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.PESONETTOColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'PESONETTO' nella tabella 'PklistDettRows' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.PESONETTOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PESOLORDO() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.PESOLORDOColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'PESOLORDO' nella tabella 'PklistDettRows' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.PESOLORDOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DIMLUNIMBALLO() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.DIMLUNIMBALLOColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DIMLUNIMBALLO' nella tabella 'PklistDettRows' è DBNull"& _ 
                            ".", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.DIMLUNIMBALLOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DIMLARIMBALLO() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.DIMLARIMBALLOColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DIMLARIMBALLO' nella tabella 'PklistDettRows' è DBNull"& _ 
                            ".", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.DIMLARIMBALLOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DIMALTIMBALLO() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.DIMALTIMBALLOColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DIMALTIMBALLO' nella tabella 'PklistDettRows' è DBNull"& _ 
                            ".", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.DIMALTIMBALLOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DIMENSIONIIMBALLO() As String
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.DIMENSIONIIMBALLOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DIMENSIONIIMBALLO' nella tabella 'PklistDettRows' è DB"& _ 
                            "Null.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.DIMENSIONIIMBALLOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property VOLUMEIMBALLO() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.VOLUMEIMBALLOColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'VOLUMEIMBALLO' nella tabella 'PklistDettRows' è DBNull"& _ 
                            ".", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.VOLUMEIMBALLOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DIMLUNPALLET() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.DIMLUNPALLETColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DIMLUNPALLET' nella tabella 'PklistDettRows' è DBNull"& _ 
                            ".", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.DIMLUNPALLETColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DIMLARPALLET() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.DIMLARPALLETColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DIMLARPALLET' nella tabella 'PklistDettRows' è DBNull"& _ 
                            ".", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.DIMLARPALLETColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DIMALTPALLET() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.DIMALTPALLETColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DIMALTPALLET' nella tabella 'PklistDettRows' è DBNull"& _ 
                            ".", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.DIMALTPALLETColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DIMENSIONIPALLET() As String
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.DIMENSIONIPALLETColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DIMENSIONIPALLET' nella tabella 'PklistDettRows' è DBN"& _ 
                            "ull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.DIMENSIONIPALLETColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property VOLUMEPALLET() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.VOLUMEPALLETColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'VOLUMEPALLET' nella tabella 'PklistDettRows' è DBNull"& _ 
                            ".", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.VOLUMEPALLETColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PESOPALLET() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.PESOPALLETColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'PESOPALLET' nella tabella 'PklistDettRows' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.PESOPALLETColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CODINDICONS() As String
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.CODINDICONSColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CODINDICONS' nella tabella 'PklistDettRows' è DBNull"& _ 
                            ".", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.CODINDICONSColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NUMERODDT() As String
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.NUMERODDTColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'NUMERODDT' nella tabella 'PklistDettRows' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.NUMERODDTColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DATADDT() As Integer
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.DATADDTColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DATADDT' nella tabella 'PklistDettRows' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.DATADDTColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NUMEROALLESTIMENTO() As String
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.NUMEROALLESTIMENTOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'NUMEROALLESTIMENTO' nella tabella 'PklistDettRows' è D"& _ 
                            "BNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.NUMEROALLESTIMENTOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DATAALLESTIMENTO() As Integer
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.DATAALLESTIMENTOColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DATAALLESTIMENTO' nella tabella 'PklistDettRows' è DBN"& _ 
                            "ull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.DATAALLESTIMENTOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DESCRIZIONEPALLET() As String
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.DESCRIZIONEPALLETColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DESCRIZIONEPALLET' nella tabella 'PklistDettRows' è DBN"& _ 
                            "ull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.DESCRIZIONEPALLETColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DESCRIZIONECOMPONENTEIMBALLO() As String
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.DESCRIZIONECOMPONENTEIMBALLOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DESCRIZIONECOMPONENTEIMBALLO' nella tabella 'PklistDett"& _
                            "Rows' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.DESCRIZIONECOMPONENTEIMBALLOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property INTESTATARIO() As String
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.INTESTATARIOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'INTESTATARIO' nella tabella 'PklistDettRows' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.INTESTATARIOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CLIENTEFATTURAZIONE() As String
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.CLIENTEFATTURAZIONEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CLIENTEFATTURAZIONE' nella tabella 'PklistDettRows' è D"& _ 
                            "BNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.CLIENTEFATTURAZIONEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property INDIRIZZOALTERNATIVO() As String
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.INDIRIZZOALTERNATIVOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'INDIRIZZOALTERNATIVO' nella tabella 'PklistDettRows' è D"& _ 
                            "BNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.INDIRIZZOALTERNATIVOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property RAGIONEINTESTATARIO() As String
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.RAGIONEINTESTATARIOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'RAGIONEINTESTATARIO' nella tabella 'PklistDettRows' è DB"& _ 
                            "Null.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.RAGIONEINTESTATARIOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property INDIRIZZO() As String
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.INDIRIZZOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'INDIRIZZO' nella tabella 'PklistDettRows' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.INDIRIZZOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CIVICO() As String
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.CIVICOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CIVICO' nella tabella 'PklistDettRows' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.CIVICOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property LOCALITA() As String
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.LOCALITAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'LOCALITA' nella tabella 'PklistDettRows' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.LOCALITAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PROVINCIA() As String
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.PROVINCIAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'PROVINCIA' nella tabella 'PklistDettRows' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.PROVINCIAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TELEFONO() As String
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.TELEFONOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'TELEFONO' nella tabella 'PklistDettRows' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.TELEFONOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CAP() As String
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.CAPColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CAP' nella tabella 'PklistDettRows' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.CAPColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property RAGIONECLIEFATT() As String
            Get
                Try 
                    Return CType(Me(Me.tablePklistDettRows.RAGIONECLIEFATTColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'RAGIONECLIEFATT' nella tabella 'PklistDettRows' è DBNu"& _ 
                            "ll.", e)
                End Try
            End Get
            Set
                Me(Me.tablePklistDettRows.RAGIONECLIEFATTColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsTOTALECOLLINull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.TOTALECOLLIColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetTOTALECOLLINull()
            Me(Me.tablePklistDettRows.TOTALECOLLIColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsTOTALEPESONETTONull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.TOTALEPESONETTOColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetTOTALEPESONETTONull()
            Me(Me.tablePklistDettRows.TOTALEPESONETTOColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsTOTALEPESOLORDONull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.TOTALEPESOLORDOColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetTOTALEPESOLORDONull()
            Me(Me.tablePklistDettRows.TOTALEPESOLORDOColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsTOTALEPALLETNull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.TOTALEPALLETColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetTOTALEPALLETNull()
            Me(Me.tablePklistDettRows.TOTALEPALLETColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsTOTALEPESOPALLETNull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.TOTALEPESOPALLETColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetTOTALEPESOPALLETNull()
            Me(Me.tablePklistDettRows.TOTALEPESOPALLETColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsTOTALEVOLUMENull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.TOTALEVOLUMEColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetTOTALEVOLUMENull()
            Me(Me.tablePklistDettRows.TOTALEVOLUMEColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsTOTALEVOLUMETEORICONull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.TOTALEVOLUMETEORICOColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetTOTALEVOLUMETEORICONull()
            Me(Me.tablePklistDettRows.TOTALEVOLUMETEORICOColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsCHIAVEPACKINGLISTNull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.CHIAVEPACKINGLISTColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetCHIAVEPACKINGLISTNull()
            Me(Me.tablePklistDettRows.CHIAVEPACKINGLISTColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsCHIAVEALLESTIMENTONull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.CHIAVEALLESTIMENTOColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetCHIAVEALLESTIMENTONull()
            Me(Me.tablePklistDettRows.CHIAVEALLESTIMENTOColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsCHIAVEDDTNull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.CHIAVEDDTColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetCHIAVEDDTNull()
            Me(Me.tablePklistDettRows.CHIAVEDDTColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsCHIAVERIGADDTNull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.CHIAVERIGADDTColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetCHIAVERIGADDTNull()
            Me(Me.tablePklistDettRows.CHIAVERIGADDTColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsCODICEPRODOTTONull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.CODICEPRODOTTOColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetCODICEPRODOTTONull()
            Me(Me.tablePklistDettRows.CODICEPRODOTTOColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsDESCRIZIONEPRODOTTONull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.DESCRIZIONEPRODOTTOColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetDESCRIZIONEPRODOTTONull()
            Me(Me.tablePklistDettRows.DESCRIZIONEPRODOTTOColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsQUANTITAORIGINENull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.QUANTITAORIGINEColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetQUANTITAORIGINENull()
            Me(Me.tablePklistDettRows.QUANTITAORIGINEColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsTIPOPALLETNull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.TIPOPALLETColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetTIPOPALLETNull()
            Me(Me.tablePklistDettRows.TIPOPALLETColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsNUMPALLETDANull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.NUMPALLETDAColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetNUMPALLETDANull()
            Me(Me.tablePklistDettRows.NUMPALLETDAColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsNUMPALLETANull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.NUMPALLETAColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetNUMPALLETANull()
            Me(Me.tablePklistDettRows.NUMPALLETAColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsCHIAVEIMBALLONull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.CHIAVEIMBALLOColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetCHIAVEIMBALLONull()
            Me(Me.tablePklistDettRows.CHIAVEIMBALLOColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsGRUPPOIMBALLONull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.GRUPPOIMBALLOColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetGRUPPOIMBALLONull()
            Me(Me.tablePklistDettRows.GRUPPOIMBALLOColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsCOMPONENTEIMBALLONull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.COMPONENTEIMBALLOColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetCOMPONENTEIMBALLONull()
            Me(Me.tablePklistDettRows.COMPONENTEIMBALLOColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsCAPACITAIMBALLONull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.CAPACITAIMBALLOColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetCAPACITAIMBALLONull()
            Me(Me.tablePklistDettRows.CAPACITAIMBALLOColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsNUMIMBALLODANull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.NUMIMBALLODAColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetNUMIMBALLODANull()
            Me(Me.tablePklistDettRows.NUMIMBALLODAColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsNUMIMBALLOANull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.NUMIMBALLOAColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetNUMIMBALLOANull()
            Me(Me.tablePklistDettRows.NUMIMBALLOAColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsQUANTITAASSOCIATANull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.QUANTITAASSOCIATAColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetQUANTITAASSOCIATANull()
            Me(Me.tablePklistDettRows.QUANTITAASSOCIATAColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsUMPESONull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.UMPESOColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetUMPESONull()
            Me(Me.tablePklistDettRows.UMPESOColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsPESONETTONull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.PESONETTOColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetPESONETTONull()
            Me(Me.tablePklistDettRows.PESONETTOColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsPESOLORDONull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.PESOLORDOColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetPESOLORDONull()
            Me(Me.tablePklistDettRows.PESOLORDOColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsDIMLUNIMBALLONull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.DIMLUNIMBALLOColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetDIMLUNIMBALLONull()
            Me(Me.tablePklistDettRows.DIMLUNIMBALLOColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsDIMLARIMBALLONull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.DIMLARIMBALLOColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetDIMLARIMBALLONull()
            Me(Me.tablePklistDettRows.DIMLARIMBALLOColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsDIMALTIMBALLONull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.DIMALTIMBALLOColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetDIMALTIMBALLONull()
            Me(Me.tablePklistDettRows.DIMALTIMBALLOColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsDIMENSIONIIMBALLONull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.DIMENSIONIIMBALLOColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetDIMENSIONIIMBALLONull()
            Me(Me.tablePklistDettRows.DIMENSIONIIMBALLOColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsVOLUMEIMBALLONull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.VOLUMEIMBALLOColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetVOLUMEIMBALLONull()
            Me(Me.tablePklistDettRows.VOLUMEIMBALLOColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsDIMLUNPALLETNull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.DIMLUNPALLETColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetDIMLUNPALLETNull()
            Me(Me.tablePklistDettRows.DIMLUNPALLETColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsDIMLARPALLETNull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.DIMLARPALLETColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetDIMLARPALLETNull()
            Me(Me.tablePklistDettRows.DIMLARPALLETColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsDIMALTPALLETNull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.DIMALTPALLETColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetDIMALTPALLETNull()
            Me(Me.tablePklistDettRows.DIMALTPALLETColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsDIMENSIONIPALLETNull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.DIMENSIONIPALLETColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetDIMENSIONIPALLETNull()
            Me(Me.tablePklistDettRows.DIMENSIONIPALLETColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsVOLUMEPALLETNull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.VOLUMEPALLETColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetVOLUMEPALLETNull()
            Me(Me.tablePklistDettRows.VOLUMEPALLETColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsPESOPALLETNull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.PESOPALLETColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetPESOPALLETNull()
            Me(Me.tablePklistDettRows.PESOPALLETColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsCODINDICONSNull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.CODINDICONSColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetCODINDICONSNull()
            Me(Me.tablePklistDettRows.CODINDICONSColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsNUMERODDTNull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.NUMERODDTColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetNUMERODDTNull()
            Me(Me.tablePklistDettRows.NUMERODDTColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsDATADDTNull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.DATADDTColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetDATADDTNull()
            Me(Me.tablePklistDettRows.DATADDTColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsNUMEROALLESTIMENTONull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.NUMEROALLESTIMENTOColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetNUMEROALLESTIMENTONull()
            Me(Me.tablePklistDettRows.NUMEROALLESTIMENTOColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsDATAALLESTIMENTONull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.DATAALLESTIMENTOColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetDATAALLESTIMENTONull()
            Me(Me.tablePklistDettRows.DATAALLESTIMENTOColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsDESCRIZIONEPALLETNull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.DESCRIZIONEPALLETColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetDESCRIZIONEPALLETNull()
            Me(Me.tablePklistDettRows.DESCRIZIONEPALLETColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsDESCRIZIONECOMPONENTEIMBALLONull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.DESCRIZIONECOMPONENTEIMBALLOColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetDESCRIZIONECOMPONENTEIMBALLONull()
            Me(Me.tablePklistDettRows.DESCRIZIONECOMPONENTEIMBALLOColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsINTESTATARIONull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.INTESTATARIOColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetINTESTATARIONull()
            Me(Me.tablePklistDettRows.INTESTATARIOColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsCLIENTEFATTURAZIONENull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.CLIENTEFATTURAZIONEColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetCLIENTEFATTURAZIONENull()
            Me(Me.tablePklistDettRows.CLIENTEFATTURAZIONEColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsINDIRIZZOALTERNATIVONull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.INDIRIZZOALTERNATIVOColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetINDIRIZZOALTERNATIVONull()
            Me(Me.tablePklistDettRows.INDIRIZZOALTERNATIVOColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsRAGIONEINTESTATARIONull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.RAGIONEINTESTATARIOColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetRAGIONEINTESTATARIONull()
            Me(Me.tablePklistDettRows.RAGIONEINTESTATARIOColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsINDIRIZZONull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.INDIRIZZOColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetINDIRIZZONull()
            Me(Me.tablePklistDettRows.INDIRIZZOColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsCIVICONull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.CIVICOColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetCIVICONull()
            Me(Me.tablePklistDettRows.CIVICOColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsLOCALITANull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.LOCALITAColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetLOCALITANull()
            Me(Me.tablePklistDettRows.LOCALITAColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsPROVINCIANull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.PROVINCIAColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetPROVINCIANull()
            Me(Me.tablePklistDettRows.PROVINCIAColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsTELEFONONull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.TELEFONOColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetTELEFONONull()
            Me(Me.tablePklistDettRows.TELEFONOColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsCAPNull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.CAPColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetCAPNull()
            Me(Me.tablePklistDettRows.CAPColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsRAGIONECLIEFATTNull() As Boolean
            Return Me.IsNull(Me.tablePklistDettRows.RAGIONECLIEFATTColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetRAGIONECLIEFATTNull()
            Me(Me.tablePklistDettRows.RAGIONECLIEFATTColumn) = Global.System.Convert.DBNull
        End Sub
    End Class
    
    '''<summary>
    '''Row event argument class
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
    Public Class PklistDettRowsRowChangeEvent
        Inherits Global.System.EventArgs
        
        Private eventRow As PklistDettRowsRow
        
        Private eventAction As Global.System.Data.DataRowAction
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub New(ByVal row As PklistDettRowsRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property Row() As PklistDettRowsRow
            Get
                Return Me.eventRow
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class
End Class
End Namespace
