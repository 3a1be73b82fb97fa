'''<summary>
'''Represents a strongly typed in-memory cache of data.
'''</summary>
<Global.System.Serializable(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.ComponentModel.ToolboxItem(true),  _
 Global.System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedDataSetSchema"),  _
 Global.System.Xml.Serialization.XmlRootAttribute("AnalisiSpedizioni"),  _
 Global.System.ComponentModel.Design.HelpKeywordAttribute("vs.data.DataSet")>  _
Public Class AnalisiSpedizioni
    Inherits Global.System.Data.DataSet
    
    ''' <summary>
    ''' The typed DataSet holds a single table, "AnalisiSpedizioni", of open order lines. This field
    ''' is the typed handle to it and is kept in step with Tables by InitVars.
    ''' </summary>
    Private tableAnalisiSpedizioni As AnalisiSpedizioniDataTable
    
    ''' <summary>
    ''' IncludeSchema is the default, so serialized output carries the schema. The receiving side
    ''' then rebuilds columns from it rather than relying on its own InitClass.
    ''' </summary>
    Private _schemaSerializationMode As Global.System.Data.SchemaSerializationMode = Global.System.Data.SchemaSerializationMode.IncludeSchema
    
    ''' <summary>
    ''' The parameterless constructor builds the whole typed schema in place. InitClass creates the
    ''' table, and the table's own constructor adds all 32 columns, so on return
    ''' tableAnalisiSpedizioni and every column field are bound and the table holds no rows.
    ''' GetTypedDataSetSchema and GetTypedTableSchema each build a throwaway instance this way, so
    ''' any change to InitClass also changes the schemas they publish.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
    Public Sub New()
        ' Tables are added between BeginInit and EndInit, so the schema is completed as one step.
        MyBase.New
        ' BeginInit is paired with EndInit at the end of the constructor. If InitClass throws in
        ' between, the exception leaves the constructor and no instance reaches the caller.
        Me.BeginInit
        ' InitClass sets DataSetName, Namespace, EnforceConstraints and the serialization mode
        ' before it adds the table. The table therefore joins a DataSet that already carries its
        ' final namespace, and it takes that namespace unless it sets its own.
        Me.InitClass
        ' One handler serves both Tables and Relations. It reacts only to removals.
        Dim schemaChangedHandler As Global.System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
        ' The handlers are attached after InitClass, so adding the table during construction never
        ' reaches SchemaChanged.
        AddHandler MyBase.Tables.CollectionChanged, schemaChangedHandler
        ' InitClass defines no relations, so on a fresh instance this handler acts only if other
        ' code later adds and then removes a relation. That removal runs InitVars, which rebinds
        ' by name and leaves the field unchanged while the table is still present.
        AddHandler MyBase.Relations.CollectionChanged, schemaChangedHandler
        ' EndInit closes the window opened by BeginInit. The constructor returns with one empty
        ' typed table, no relations, and the handler attached to both collections.
        Me.EndInit
    End Sub
    
    ''' <summary>
    ''' The runtime calls this constructor when a serialized AnalisiSpedizioni is read back, and it
    ''' takes one of three paths. The binary path rebinds and returns early. The IncludeSchema path
    ''' rebuilds the typed table from the embedded schema. Any other mode reads the schema string
    ''' straight into this instance. Only the last two reach GetSerializationData, and all three
    ''' finish with SchemaChanged attached to Tables and Relations.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
    Protected Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
        ' The false argument stops the base class from building the schema itself. This
        ' constructor reads the schema from info and must do so before any row data is loaded.
        MyBase.New(info, context, false)
        ' In the binary format the base constructor has already rebuilt the tables. The typed
        ' table's own deserialization constructor has already bound its column fields, so
        ' InitVars(false) only rebinds the table field and skips the column rebinding.
        If (Me.IsBinarySerialized(info, context) = true) Then
            ' This runs before any handler is attached, so nothing else can have touched the
            ' collections yet. If the binary stream held no table of this name, the field is
            ' simply Nothing.
            Me.InitVars(false)
            ' The binary path leaves through the Return below and never reaches the shared tail of
            ' the constructor, so it attaches its own copy of the handler here.
            Dim schemaChangedHandler1 As Global.System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
            AddHandler Me.Tables.CollectionChanged, schemaChangedHandler1
            AddHandler Me.Relations.CollectionChanged, schemaChangedHandler1
            ' Returning here skips reading the schema string and skips GetSerializationData, both
            ' of which the other two paths need. In the binary format the base constructor has
            ' already restored the tables those steps would rebuild.
            Return
        End If
        ' The "XmlSchema" entry holds the schema as a string. It is read on both branches below,
        ' so it must be present whatever the serialization mode.
        Dim strSchema As String = CType(info.GetValue("XmlSchema", GetType(String)),String)
        ' With IncludeSchema the schema is parsed into a plain DataSet first. Its table is then
        ' wrapped in the typed table and merged in, so the rows later come back as
        ' AnalisiSpedizioniRow and not as plain DataRow.
        If (Me.DetermineSchemaSerializationMode(info, context) = Global.System.Data.SchemaSerializationMode.IncludeSchema) Then
            ' ds is a scratch DataSet. It is used only to parse the schema and to carry it into
            ' Merge, and nothing keeps it after the constructor ends.
            Dim ds As Global.System.Data.DataSet = New Global.System.Data.DataSet
            ' ReadXmlSchema builds plain DataTable objects inside ds from the string. A schema
            ' string that is not well-formed XML makes the reader throw here, so the constructor
            ' fails before any row is read.
            ds.ReadXmlSchema(New Global.System.Xml.XmlTextReader(New Global.System.IO.StringReader(strSchema)))
            ' If the incoming schema has no "AnalisiSpedizioni" table, no typed table is added.
            ' The field then stays Nothing after InitVars, and _AnalisiSpedizioni returns Nothing.
            If (Not (ds.Tables("AnalisiSpedizioni")) Is Nothing) Then
                ' The wrapping constructor copies only table-level settings. The columns arrive
                ' through the Merge call below, which adds them to this empty typed table.
                MyBase.Tables.Add(New AnalisiSpedizioniDataTable(ds.Tables("AnalisiSpedizioni")))
            End If
            ' From here up to Merge, every DataSet-level setting is taken from ds, overwriting
            ' what the base constructor left. The typed table added just above takes its namespace
            ' and locale from this DataSet wherever it does not override them.
            Me.DataSetName = ds.DataSetName
            Me.Prefix = ds.Prefix
            Me.Namespace = ds.Namespace
            ' Locale and CaseSensitive decide how string values are compared in the tables.
            ' Copying them before Merge means the merged rows are compared under the sender's
            ' rules from the first row on.
            Me.Locale = ds.Locale
            Me.CaseSensitive = ds.CaseSensitive
            ' These settings are copied from the parsed schema before Merge, so this instance
            ' takes on the sender's name, namespace, locale, case rule and constraint setting, not
            ' the ones set by InitClass.
            Me.EnforceConstraints = ds.EnforceConstraints
            ' preserveChanges False with MissingSchemaAction.Add creates every column and table
            ' missing here from the parsed DataSet. This is how the typed table gets its columns.
            Me.Merge(ds, false, Global.System.Data.MissingSchemaAction.Add)
            ' This must run after Merge. Until then the typed table's column fields are Nothing,
            ' because the wrapping constructor never calls InitClass or InitVars.
            Me.InitVars
        Else
            ' Here the schema is read straight into this instance, with no scratch DataSet and no
            ' wrapping into the typed table. The next step then loads the rows into whatever
            ' tables this read created.
            Me.ReadXmlSchema(New Global.System.Xml.XmlTextReader(New Global.System.IO.StringReader(strSchema)))
        End If
        ' The row data is loaded only after the schema exists. Loading it earlier would find no
        ' columns to hold the values.
        Me.GetSerializationData(info, context)
        ' The handlers are attached last so that the tables added while rebuilding the schema do
        ' not reach SchemaChanged.
        Dim schemaChangedHandler As Global.System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
        AddHandler MyBase.Tables.CollectionChanged, schemaChangedHandler
        ' Me.Relations and MyBase.Relations reach the same collection, because the shadowing
        ' Relations property only returns MyBase.Relations. Mixing Me and MyBase here therefore
        ' changes nothing.
        AddHandler Me.Relations.CollectionChanged, schemaChangedHandler
    End Sub
    
    ''' <summary>
    ''' The property returns the cached field and does no lookup of its own, so it is only as
    ''' current as the last InitVars call. A table added to Tables later under the same name stays
    ''' unseen until a removal, Clone, ReadXmlSerializable or deserialization runs InitVars.
    ''' Browsable(false) keeps the property out of property grids, while Content visibility lets a
    ''' designer persist the table's contents.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"),  _
     Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property _AnalisiSpedizioni() As AnalisiSpedizioniDataTable
        Get
            ' This can be Nothing after deserialization or ReadXml when the incoming schema lacked
            ' the table. Check it before use.
            Return Me.tableAnalisiSpedizioni
        End Get
    End Property
    
    ''' <summary>
    ''' The override keeps the mode in a private field instead of the base storage. Writing an
    ''' instance consults this property. The two read paths in this class, however, decide the mode
    ''' from the incoming data through DetermineSchemaSerializationMode and not from this property.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"),  _
     Global.System.ComponentModel.BrowsableAttribute(true),  _
     Global.System.ComponentModel.DesignerSerializationVisibilityAttribute(Global.System.ComponentModel.DesignerSerializationVisibility.Visible)>  _
    Public Overrides Property SchemaSerializationMode() As Global.System.Data.SchemaSerializationMode
        Get
            Return Me._schemaSerializationMode
        End Get
        Set
            ' Any SchemaSerializationMode value is stored without a check. InitClass sets
            ' IncludeSchema, and Clone copies the current value onto the clone.
            Me._schemaSerializationMode = value
        End Set
    End Property
    
    ''' <summary>
    ''' Shadows replaces the base property only for callers that hold the object typed as
    ''' AnalisiSpedizioni, and Hidden stops designers from persisting the collection. Both routes
    ''' return the same base collection, so adding or removing through either one raises
    ''' CollectionChanged and reaches SchemaChanged.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"),  _
     Global.System.ComponentModel.DesignerSerializationVisibilityAttribute(Global.System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Shadows ReadOnly Property Tables() As Global.System.Data.DataTableCollection
        Get
            Return MyBase.Tables
        End Get
    End Property
    
    ''' <summary>
    ''' Like Tables, this returns the base collection unchanged, and Hidden only stops designer
    ''' serialization. A relation removed through it still triggers SchemaChanged and so InitVars.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"),  _
     Global.System.ComponentModel.DesignerSerializationVisibilityAttribute(Global.System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Shadows ReadOnly Property Relations() As Global.System.Data.DataRelationCollection
        Get
            Return MyBase.Relations
        End Get
    End Property
    
    ''' <summary>
    ''' The base DataSet calls this override when it needs the typed schema built in place rather
    ''' than read from data. It repeats the middle of the parameterless constructor, running
    ''' InitClass between BeginInit and EndInit. It attaches no SchemaChanged handlers, so whether
    ''' they exist depends on the path that led here.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
    Protected Overrides Sub InitializeDerivedDataSet()
        Me.BeginInit
        Me.InitClass
        Me.EndInit
    End Sub
    
    ''' <summary>
    ''' Clone copies the schema and the DataSet settings into a new instance of this class but
    ''' copies no rows, so the clone's typed table starts empty.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
    Public Overrides Function Clone() As Global.System.Data.DataSet
        ' The base Clone copies the schema into a new instance of this class. InitVars then points
        ' the clone's fields at the clone's own table and columns, not at this instance's.
        Dim cln As AnalisiSpedizioni = CType(MyBase.Clone,AnalisiSpedizioni)
        ' The no-argument InitVars also rebinds the column fields of the clone's typed table. The
        ' clone's column properties then point at its own columns, not at this instance's.
        cln.InitVars
        ' The field is private to this class, so the base Clone cannot carry it and it is copied
        ' explicitly.
        cln.SchemaSerializationMode = Me.SchemaSerializationMode
        ' The clone is returned as DataSet to match the base signature. Callers cast it back to
        ' AnalisiSpedizioni to reach _AnalisiSpedizioni.
        Return cln
    End Function
    
    ''' <summary>
    ''' This method and ShouldSerializeRelations both return False, so a designer writes neither
    ''' collection. ShouldSerialize_AnalisiSpedizioni also returns False, so the table is not
    ''' persisted through the typed property either.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
    Protected Overrides Function ShouldSerializeTables() As Boolean
        ' Returning False keeps the designer from writing Tables out as separate content; the
        ' schema comes from InitClass.
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
    Protected Overrides Function ShouldSerializeRelations() As Boolean
        ' Returning False keeps the designer from writing Relations out as separate content.
        Return false
    End Function
    
    ''' <summary>
    ''' The base class calls this when an instance is read as XML through its IXmlSerializable
    ''' support, and the mode is decided from the reader's content. With an inline schema, the whole
    ''' instance is rebuilt the same way as the IncludeSchema deserialization path. Without one, the
    ''' XML is read into the schema already present.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
    Protected Overrides Sub ReadXmlSerializable(ByVal reader As Global.System.Xml.XmlReader)
        ' When the XML carries its own schema, Reset discards every current table, including the
        ' typed one, before rebuilding. Any reference to the old table or its rows held elsewhere
        ' is then detached from this DataSet.
        If (Me.DetermineSchemaSerializationMode(reader) = Global.System.Data.SchemaSerializationMode.IncludeSchema) Then
            ' Reset removes the table, which raises a Remove on Tables. SchemaChanged then calls
            ' InitVars, so the table field is Nothing until the rebuild below sets it again.
            Me.Reset
            ' Here ds receives both the schema and the rows from the reader. In the
            ' deserialization constructor, ds receives only the schema.
            Dim ds As Global.System.Data.DataSet = New Global.System.Data.DataSet
            ' The schema and the data are read together into a plain DataSet, then wrapped and
            ' merged the same way as in the deserialization constructor.
            ds.ReadXml(reader)
            ' When the XML has no table of this name, nothing typed is added and InitVars below
            ' leaves the field Nothing. Any other tables in the XML still arrive through Merge, as
            ' plain DataTable objects.
            If (Not (ds.Tables("AnalisiSpedizioni")) Is Nothing) Then
                MyBase.Tables.Add(New AnalisiSpedizioniDataTable(ds.Tables("AnalisiSpedizioni")))
            End If
            ' These six settings are copied in the same order as in the deserialization
            ' constructor. They replace the values this instance held before the read.
            Me.DataSetName = ds.DataSetName
            Me.Prefix = ds.Prefix
            Me.Namespace = ds.Namespace
            Me.Locale = ds.Locale
            Me.CaseSensitive = ds.CaseSensitive
            ' EnforceConstraints is taken from ds before Merge, so the sender's constraint setting
            ' is already in force while the merged rows arrive, and it stays in force afterwards.
            Me.EnforceConstraints = ds.EnforceConstraints
            ' The rows from ds land in the typed table, which builds each one through
            ' NewRowFromBuilder, so they come back as AnalisiSpedizioniRow.
            ' MissingSchemaAction.Add also supplies the typed table's columns, which it gets from
            ' nowhere else on this path.
            Me.Merge(ds, false, Global.System.Data.MissingSchemaAction.Add)
            ' This is the no-argument overload, so both the table field and all 32 column fields
            ' are rebound now that Merge has created the columns.
            Me.InitVars
        Else
            ' Without an inline schema the XML is read into the existing schema built by
            ' InitClass. Elements that match no column are not given new columns here.
            Me.ReadXml(reader)
            ' InitVars follows ReadXml so that the fields point at whatever tables and columns
            ' exist after the read.
            Me.InitVars
        End If
    End Sub
    
    ''' <summary>
    ''' Both schema providers call this on a throwaway instance, so the schema they publish is the
    ''' one InitClass builds. The round trip through a MemoryStream turns the schema the DataSet
    ''' writes into an XmlSchema object that an XmlSchemaSet can hold.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
    Protected Overrides Function GetSchemaSerializable() As Global.System.Xml.Schema.XmlSchema
        ' The schema is written to memory and parsed back into an XmlSchema object, so callers get
        ' a schema built from the current tables.
        Dim stream As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream
        ' A Nothing encoding makes XmlTextWriter write UTF-8. The writer is not closed, and its
        ' stream is read back straight afterwards.
        Me.WriteXmlSchema(New Global.System.Xml.XmlTextWriter(stream, Nothing))
        ' The stream must be rewound after writing, otherwise XmlSchema.Read would start at the
        ' end and find nothing to read.
        stream.Position = 0
        ' No validation handler is passed, so XmlSchema.Read throws on a schema error instead of
        ' reporting it. A problem in the written schema therefore surfaces as an exception from
        ' this call.
        Return Global.System.Xml.Schema.XmlSchema.Read(New Global.System.Xml.XmlTextReader(stream), Nothing)
    End Function
    
    ''' <summary>
    ''' Callers that need every field bound use this overload: Clone, ReadXmlSerializable, the
    ''' IncludeSchema deserialization path and SchemaChanged all go through it.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
    Friend Overloads Sub InitVars()
        ' Passing True makes the table rebind its column fields as well. Only the binary
        ' deserialization path calls the Boolean overload directly, and it passes False.
        Me.InitVars(true)
    End Sub
    
    ''' <summary>
    ''' Binding works on two levels. This method finds the table by name and, when asked, has the
    ''' table find its own columns by name. Nothing is created here, so on an instance without the
    ''' table the method just leaves the field Nothing.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
    Friend Overloads Sub InitVars(ByVal initTable As Boolean)
        ' The lookup is by name. If no table has that name the field becomes Nothing. If a plain
        ' DataTable holds the name, the CType throws InvalidCastException.
        Me.tableAnalisiSpedizioni = CType(MyBase.Tables("AnalisiSpedizioni"),AnalisiSpedizioniDataTable)
        ' initTable False skips rebinding the column fields. The binary deserialization path uses
        ' it because the typed table has already done its own binding.
        If (initTable = true) Then
            ' The column fields are rebound only when the table exists, so a DataSet without this
            ' table does not fail here.
            If (Not (Me.tableAnalisiSpedizioni) Is Nothing) Then
                ' This calls the table's Friend InitVars, which looks up all 32 columns by name. A
                ' column missing from the table leaves its field Nothing without raising an error.
                Me.tableAnalisiSpedizioni.InitVars
            End If
        End If
    End Sub
    
    ''' <summary>
    ''' InitClass is the only place the DataSet-level schema is defined, and it is called from the
    ''' parameterless constructor and from InitializeDerivedDataSet. It adds exactly one table and
    ''' no relations.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
    Private Sub InitClass()
        ' This name must match the XmlRootAttribute on the class, so the XML root and the DataSet
        ' name agree.
        Me.DataSetName = "AnalisiSpedizioni"
        Me.Prefix = ""
        ' The namespace is reused as the xs:any namespace in GetTypedDataSetSchema and as the
        ' fixed "namespace" attribute in GetTypedTableSchema. Changing it changes both schemas.
        Me.Namespace = "http://tempuri.org/AnalisiSpedizioni.xsd"
        ' Constraints are enforced, but the columns built in InitClass define no keys or unique
        ' rules, so only column types and the DITTA length limit are checked.
        Me.EnforceConstraints = true
        ' The assignment goes through the overriding property, so it lands in
        ' _schemaSerializationMode, which already holds IncludeSchema from its initializer.
        Me.SchemaSerializationMode = Global.System.Data.SchemaSerializationMode.IncludeSchema
        ' The table is created before it is added, so the field and the collection hold the same
        ' object from the start.
        Me.tableAnalisiSpedizioni = New AnalisiSpedizioniDataTable
        ' Adding raises CollectionChanged with Add. SchemaChanged ignores additions and is not yet
        ' attached here, so it is the assignment just above that keeps the field and the
        ' collection in step.
        MyBase.Tables.Add(Me.tableAnalisiSpedizioni)
    End Sub
    
    ''' <summary>
    ''' Designers find a method named ShouldSerialize followed by a property name through
    ''' reflection, which is why it can stay Private. Returning False means _AnalisiSpedizioni is
    ''' never persisted as a property value.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
    Private Function ShouldSerialize_AnalisiSpedizioni() As Boolean
        Return false
    End Function
    
    ''' <summary>
    ''' Because it is attached to both Tables and Relations, this handler receives every change to
    ''' either collection and uses the Action check below to act only on removals.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
    Private Sub SchemaChanged(ByVal sender As Object, ByVal e As Global.System.ComponentModel.CollectionChangeEventArgs)
        ' Only removals are handled: they would leave the field pointing at a table no longer in
        ' the collection. An addition does not rebind the field by itself.
        If (e.Action = Global.System.ComponentModel.CollectionChangeAction.Remove) Then
            ' InitVars rebinds by name. After a table removal the field becomes Nothing unless
            ' another table of the same name remains, and after a relation removal the field ends
            ' up where it was.
            Me.InitVars
        End If
    End Sub
    
    ''' <summary>
    ''' XmlSerializer finds this method through the XmlSchemaProviderAttribute on the class. It
    ''' returns a complex type whose content is a single xs:any in this DataSet's namespace. It also
    ''' makes sure the full DataSet schema is in xs, adding it only when no identical copy is
    ''' already there.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
    Public Shared Function GetTypedDataSetSchema(ByVal xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
        ' Building a fresh instance runs InitClass, so both the namespace used below and the
        ' schema from GetSchemaSerializable come from the fixed definition and not from any live
        ' instance.
        Dim ds As AnalisiSpedizioni = New AnalisiSpedizioni
        Dim type As Global.System.Xml.Schema.XmlSchemaComplexType = New Global.System.Xml.Schema.XmlSchemaComplexType
        Dim sequence As Global.System.Xml.Schema.XmlSchemaSequence = New Global.System.Xml.Schema.XmlSchemaSequence
        Dim any As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny
        ' The wildcard accepts any element in the InitClass namespace. Those elements are
        ' described by the DataSet schema that ends up in xs, not by this type.
        any.Namespace = ds.Namespace
        sequence.Items.Add(any)
        ' The type is complete at this point and is returned unchanged on every path below. The
        ' rest of the method only decides whether xs gains the schema.
        type.Particle = sequence
        ' A throwaway instance is created only to read its namespace and schema, so the result
        ' always reflects InitClass and never a live instance's changes.
        Dim dsSchema As Global.System.Xml.Schema.XmlSchema = ds.GetSchemaSerializable
        ' The schema is added to xs only if no schema with the same target namespace already there
        ' reads the same. This stops repeated calls from adding a second copy of the same schema
        ' to the set.
        If xs.Contains(dsSchema.TargetNamespace) Then
            ' s1 will hold the bytes of the schema just built, and s2 the bytes of each candidate
            ' already in xs. Two schemas count as the same only when their written forms match
            ' byte for byte.
            Dim s1 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream
            Dim s2 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream
            ' The Try starts after both streams exist, so the Nothing checks in the Finally are
            ' always true on this path.
            Try 
                Dim schema As Global.System.Xml.Schema.XmlSchema = Nothing
                ' s1 is written once and reused for every candidate. s2 is cleared and rewritten
                ' for each schema found under the same namespace.
                dsSchema.Write(s1)
                ' Given a namespace, xs.Schemas returns only the schemas that target it, so
                ' unrelated schemas in the set are never written out or compared.
                Dim schemas As Global.System.Collections.IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator
                Do While schemas.MoveNext
                    schema = CType(schemas.Current,Global.System.Xml.Schema.XmlSchema)
                    ' SetLength(0) drops the previous candidate's bytes. Otherwise a shorter
                    ' schema would be compared against leftover bytes from a longer one.
                    s2.SetLength(0)
                    ' Write emits the candidate as XML text. Two schemas therefore match only if
                    ' they write out identical bytes, and a candidate that differs in any written
                    ' byte does not count as a match.
                    schema.Write(s2)
                    ' Comparing lengths first skips the byte loop for most candidates. For
                    ' example, lengths of 1200 and 1198 fail at once without reading a single
                    ' byte.
                    If (s1.Length = s2.Length) Then
                        ' Both Write calls leave their stream at the end, so the two streams must
                        ' be rewound before reading.
                        s1.Position = 0
                        s2.Position = 0
                        
                        ' Each ReadByte advances its stream. The loop stops at the first pair of
                        ' bytes that differ or when s1 runs out; the body is empty on purpose.
                        Do While ((s1.Position <> s1.Length)  _
                                    AndAlso (s1.ReadByte = s2.ReadByte))
                            
                            
                        Loop
                        ' Reaching the end of s1 is treated as a match. The existing schema is
                        ' reused and the complex type is returned without adding anything to xs.
                        If (s1.Position = s1.Length) Then
                            ' Only a run through all of s1 reaches here. For example, two
                            ' 1200-byte streams equal throughout leave s1.Position at 1200, equal
                            ' to s1.Length, so the type is returned and xs is left exactly as the
                            ' caller passed it.
                            Return type
                        End If
                    End If
                    
                Loop
            Finally
                ' The Finally block closes both streams on every path, including the early Return
                ' inside the loop.
                If (Not (s1) Is Nothing) Then
                    ' Closing releases the two memory streams. Neither stream's contents is used
                    ' after the comparison loop.
                    s1.Close
                End If
                If (Not (s2) Is Nothing) Then
                    s2.Close
                End If
            End Try
        End If
        ' This is reached when the namespace is absent from xs or when no candidate matched. In
        ' both cases the schema is added.
        xs.Add(dsSchema)
        ' The same complex type is returned whether or not the schema was added, so the result
        ' does not tell the caller which case occurred.
        Return type
    End Function
    
    ''' <summary>
    ''' Handler type for the four typed row events. The row in the arguments is already cast to
    ''' AnalisiSpedizioniRow.
    ''' </summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
    Public Delegate Sub AnalisiSpedizioniRowChangeEventHandler(ByVal sender As Object, ByVal e As AnalisiSpedizioniRowChangeEvent)
    
    '''<summary>
    '''Represents the strongly named DataTable class.
    '''</summary>
    <Global.System.Serializable(),  _
     Global.System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedTableSchema")>  _
    Public Class AnalisiSpedizioniDataTable
        Inherits Global.System.Data.TypedTableBase(Of AnalisiSpedizioniRow)
        
        ''' <summary>
        ''' The column fields are set in InitClass and rebound by name in InitVars. The order in
        ''' which InitClass adds columns is the order used by ItemArray in AddAnalisiSpedizioniRow.
        ''' </summary>
        Private columnDITTA As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' STATO is ordinal 1, a String with no length limit. The row's STATO property reads it and
        ''' IsSTATONull tests it.
        ''' </summary>
        Private columnSTATO As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' TIPOORDINE is ordinal 2, a String column that allows DBNull.
        ''' </summary>
        Private columnTIPOORDINE As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' CHIAVERIGA is ordinal 3 and the first Integer column. Its row getter throws on DBNull
        ''' rather than returning 0.
        ''' </summary>
        Private columnCHIAVERIGA As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' CHIAVEORDINE is ordinal 4, an Integer column.
        ''' </summary>
        Private columnCHIAVEORDINE As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' NUMEROORDINE is ordinal 5 and is typed String, so its values are stored and compared as
        ''' text, not as numbers.
        ''' </summary>
        Private columnNUMEROORDINE As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' DATAORDINE is ordinal 6, an Integer column and the first of the date-like columns kept
        ''' as numbers.
        ''' </summary>
        Private columnDATAORDINE As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' CODICECLIENTE is ordinal 7, a String column.
        ''' </summary>
        Private columnCODICECLIENTE As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' MAGAZZINO is ordinal 8, a String column.
        ''' </summary>
        Private columnMAGAZZINO As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' CODICEPRODOTTO is ordinal 9, a String column.
        ''' </summary>
        Private columnCODICEPRODOTTO As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' DESCRIZIONEPRODOTTO is ordinal 10, a String with no MaxLength, unlike DITTA.
        ''' </summary>
        Private columnDESCRIZIONEPRODOTTO As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' DATACONSEGNA is ordinal 11, an Integer column.
        ''' </summary>
        Private columnDATACONSEGNA As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' DATACONSEGNARICHIESTA is ordinal 12, an Integer column.
        ''' </summary>
        Private columnDATACONSEGNARICHIESTA As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' DATACONSEGNACONFERMATA is ordinal 13, an Integer column.
        ''' </summary>
        Private columnDATACONSEGNACONFERMATA As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' UM is ordinal 14, a String column.
        ''' </summary>
        Private columnUM As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' QUANTITAORDINATA is ordinal 15, the first of three adjacent Decimal columns.
        ''' </summary>
        Private columnQUANTITAORDINATA As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' QUANTITARESIDUA is ordinal 16, a Decimal column.
        ''' </summary>
        Private columnQUANTITARESIDUA As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' QTADISP is ordinal 17, the last of the three adjacent Decimal columns.
        ''' </summary>
        Private columnQTADISP As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' DATASPEDIZIONE is ordinal 18, an Integer column.
        ''' </summary>
        Private columnDATASPEDIZIONE As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' TIPORIGA is ordinal 19, a String column.
        ''' </summary>
        Private columnTIPORIGA As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' MODALITAPAGAMENTO is ordinal 20, a String column.
        ''' </summary>
        Private columnMODALITAPAGAMENTO As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' MODALITACONSEGNA is ordinal 21, a String column.
        ''' </summary>
        Private columnMODALITACONSEGNA As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' MODALITASPEDIZIONE is ordinal 22, a String column.
        ''' </summary>
        Private columnMODALITASPEDIZIONE As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' NAZIONE is ordinal 23 and is typed Integer, not String, so it holds only whole numbers.
        ''' </summary>
        Private columnNAZIONE As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' STATORITARDO is ordinal 24, a String column.
        ''' </summary>
        Private columnSTATORITARDO As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' RAGIONE is ordinal 25, a String column.
        ''' </summary>
        Private columnRAGIONE As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' GGPRIMASPED is ordinal 26, an Integer column.
        ''' </summary>
        Private columnGGPRIMASPED As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' WEEK is ordinal 27, an Integer column.
        ''' </summary>
        Private columnWEEK As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' YEAR is ordinal 28, an Integer column.
        ''' </summary>
        Private columnYEAR As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' VALORERESIDUO is ordinal 29 and the only Decimal column outside the 15 to 17 run.
        ''' </summary>
        Private columnVALORERESIDUO As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' DATARIFERIMENTICLIENTE is ordinal 30, an Integer column.
        ''' </summary>
        Private columnDATARIFERIMENTICLIENTE As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' RIFERIMENTICLIENTE is ordinal 31, the last column, and the last value in the ItemArray
        ''' built by AddAnalisiSpedizioniRow.
        ''' </summary>
        Private columnRIFERIMENTICLIENTE As Global.System.Data.DataColumn
        
        ''' <summary>
        ''' The DataSet's InitClass and this table's CreateInstance use this constructor. It leaves
        ''' every column field bound, unlike the wrapping constructor below, which leaves them
        ''' Nothing until InitVars runs.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub New()
            MyBase.New
            ' TableName is set before InitClass, so the columns are added to a table that already
            ' carries its final name.
            Me.TableName = "AnalisiSpedizioni"
            ' The table brackets its column setup with BeginInit and EndInit, the same way the
            ' DataSet brackets its own schema setup.
            Me.BeginInit
            Me.InitClass
            Me.EndInit
        End Sub
        
        ''' <summary>
        ''' The DataSet's IncludeSchema paths use this constructor to turn a plain table parsed from
        ''' a schema into the typed table, before Merge fills it with columns and rows.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub New(ByVal table As Global.System.Data.DataTable)
            ' The source table must belong to a DataSet, since its CaseSensitive, Locale and
            ' Namespace are read. A table with no DataSet makes these reads throw
            ' NullReferenceException.
            MyBase.New
            ' The name is copied first because the DataSet's InitVars finds the table, and binds
            ' its field, by this name.
            Me.TableName = table.TableName
            ' A setting is copied only where the source table overrides its DataSet. Otherwise the
            ' typed table inherits the value from the DataSet it joins.
            If (table.CaseSensitive <> table.DataSet.CaseSensitive) Then
                ' For example, a source table with CaseSensitive True inside a DataSet set to
                ' False has its own value copied. If both are False, nothing is set and the typed
                ' table follows whatever DataSet it joins.
                Me.CaseSensitive = table.CaseSensitive
            End If
            ' Locales are compared by culture name. For example, "it-IT" against "it-IT" copies
            ' nothing, while "it-IT" against "en-US" copies the table's locale.
            If (table.Locale.ToString <> table.DataSet.Locale.ToString) Then
                Me.Locale = table.Locale
            End If
            If (table.Namespace <> table.DataSet.Namespace) Then
                ' Namespaces are compared as plain strings, so two values that differ only in
                ' letter case count as different and the table's own namespace is copied.
                Me.Namespace = table.Namespace
            End If
            ' No columns or rows are copied. They arrive later through Merge, and the column
            ' fields stay Nothing until InitVars runs.
            Me.Prefix = table.Prefix
            ' MinimumCapacity only presizes the row storage. It puts no upper limit on how many
            ' rows the table can hold.
            Me.MinimumCapacity = table.MinimumCapacity
        End Sub
        
        ''' <summary>
        ''' Because this constructor binds the columns itself, the DataSet's binary deserialization
        ''' path can call InitVars(false) and skip rebinding them.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
            ' The base constructor restores the columns and rows. InitVars is still needed to bind
            ' the column fields, which the base class knows nothing about.
            MyBase.New(info, context)
            ' This is the table's own InitVars, which binds the 32 column fields by name to the
            ' columns the base constructor restored.
            Me.InitVars
        End Sub
        
        ''' <summary>
        ''' The column properties return fields set by InitClass or InitVars and do no lookup of
        ''' their own. On a table built by the wrapping constructor they return Nothing until
        ''' InitVars runs. Every row property indexes through them, and indexing a row with a
        ''' Nothing column throws.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DITTAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDITTA
            End Get
        End Property
        
        ''' <summary>
        ''' STATO, IsSTATONull and SetSTATONull on each row use this column object, so they index by
        ''' column object rather than by name.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property STATOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnSTATO
            End Get
        End Property
        
        ''' <summary>
        ''' This is the column object behind TIPOORDINE on each row. Outside the row class it can be
        ''' used to filter or sort by this String column.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property TIPOORDINEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTIPOORDINE
            End Get
        End Property
        
        ''' <summary>
        ''' This is an Integer column, so a Select expression or DataView sort on it compares
        ''' numerically. For example, 10 sorts after 9.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CHIAVERIGAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCHIAVERIGA
            End Get
        End Property
        
        ''' <summary>
        ''' This is the Integer column object that the row's CHIAVEORDINE, IsCHIAVEORDINENull and
        ''' SetCHIAVEORDINENull use.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CHIAVEORDINEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCHIAVEORDINE
            End Get
        End Property
        
        ''' <summary>
        ''' This is a String column, so a sort on it is textual. For example, "10" sorts before "9".
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property NUMEROORDINEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNUMEROORDINE
            End Get
        End Property
        
        ''' <summary>
        ''' This is an Integer column, so sorting on it orders rows by the stored number.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DATAORDINEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDATAORDINE
            End Get
        End Property
        
        ''' <summary>
        ''' This is a String column. Comparisons on it follow the table's CaseSensitive and Locale,
        ''' which the IncludeSchema paths may take from the sender.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CODICECLIENTEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODICECLIENTE
            End Get
        End Property
        
        ''' <summary>
        ''' This is the String column object that the row's MAGAZZINO property reads and writes.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property MAGAZZINOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMAGAZZINO
            End Get
        End Property
        
        ''' <summary>
        ''' This is the String column object behind CODICEPRODOTTO and its two null helpers.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CODICEPRODOTTOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODICEPRODOTTO
            End Get
        End Property
        
        ''' <summary>
        ''' This is a String column with no MaxLength, so text of any length is accepted, unlike
        ''' DITTA.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DESCRIZIONEPRODOTTOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCRIZIONEPRODOTTO
            End Get
        End Property
        
        ''' <summary>
        ''' This is the Integer column object behind DATACONSEGNA on each row.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DATACONSEGNAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDATACONSEGNA
            End Get
        End Property
        
        ''' <summary>
        ''' This is the Integer column object behind DATACONSEGNARICHIESTA on each row.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DATACONSEGNARICHIESTAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDATACONSEGNARICHIESTA
            End Get
        End Property
        
        ''' <summary>
        ''' This is the Integer column object behind DATACONSEGNACONFERMATA on each row.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DATACONSEGNACONFERMATAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDATACONSEGNACONFERMATA
            End Get
        End Property
        
        ''' <summary>
        ''' This is the String column object behind the row's UM property.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property UMColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnUM
            End Get
        End Property
        
        ''' <summary>
        ''' This is a Decimal column. A stored value keeps its scale, so 2.50 reads back as 2.50.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property QUANTITAORDINATAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnQUANTITAORDINATA
            End Get
        End Property
        
        ''' <summary>
        ''' This is the Decimal column object behind QUANTITARESIDUA on each row.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property QUANTITARESIDUAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnQUANTITARESIDUA
            End Get
        End Property
        
        ''' <summary>
        ''' This is the Decimal column object behind QTADISP on each row.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property QTADISPColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnQTADISP
            End Get
        End Property
        
        ''' <summary>
        ''' This is the Integer column object behind DATASPEDIZIONE on each row.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DATASPEDIZIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDATASPEDIZIONE
            End Get
        End Property
        
        ''' <summary>
        ''' This is the String column object behind TIPORIGA on each row.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property TIPORIGAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTIPORIGA
            End Get
        End Property
        
        ''' <summary>
        ''' This is the String column object behind MODALITAPAGAMENTO on each row.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property MODALITAPAGAMENTOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMODALITAPAGAMENTO
            End Get
        End Property
        
        ''' <summary>
        ''' This is the String column object behind MODALITACONSEGNA on each row.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property MODALITACONSEGNAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMODALITACONSEGNA
            End Get
        End Property
        
        ''' <summary>
        ''' This is the String column object behind MODALITASPEDIZIONE on each row.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property MODALITASPEDIZIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMODALITASPEDIZIONE
            End Get
        End Property
        
        ''' <summary>
        ''' This is an Integer column, so a filter on it must compare against a number, not quoted
        ''' text.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property NAZIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNAZIONE
            End Get
        End Property
        
        ''' <summary>
        ''' This is the String column object behind STATORITARDO on each row.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property STATORITARDOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnSTATORITARDO
            End Get
        End Property
        
        ''' <summary>
        ''' This is the String column object behind RAGIONE on each row.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property RAGIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRAGIONE
            End Get
        End Property
        
        ''' <summary>
        ''' This is the Integer column object behind GGPRIMASPED on each row.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property GGPRIMASPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnGGPRIMASPED
            End Get
        End Property
        
        ''' <summary>
        ''' This is the Integer column object behind WEEK on each row.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property WEEKColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnWEEK
            End Get
        End Property
        
        ''' <summary>
        ''' This is the Integer column object behind YEAR on each row.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property YEARColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnYEAR
            End Get
        End Property
        
        ''' <summary>
        ''' This is a Decimal column, so an aggregate such as a Compute Sum over it returns a
        ''' Decimal and keeps exact decimal digits.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property VALORERESIDUOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnVALORERESIDUO
            End Get
        End Property
        
        ''' <summary>
        ''' This is the Integer column object behind DATARIFERIMENTICLIENTE on each row.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DATARIFERIMENTICLIENTEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDATARIFERIMENTICLIENTE
            End Get
        End Property
        
        ''' <summary>
        ''' This is the String column object for the last ordinal, 31, behind RIFERIMENTICLIENTE on
        ''' each row.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property RIFERIMENTICLIENTEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRIFERIMENTICLIENTE
            End Get
        End Property
        
        ''' <summary>
        ''' Count returns the same number as Rows.Count, so a table with no rows gives 0.
        ''' Browsable(false) hides it from property grids.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"),  _
         Global.System.ComponentModel.Browsable(false)>  _
        Public ReadOnly Property Count() As Integer
            Get
                ' Rows.Count includes rows marked Deleted until AcceptChanges, so this count can
                ' be higher than the number of live order lines.
                Return Me.Rows.Count
            End Get
        End Property
        
        ''' <summary>
        ''' Item is the default property, so table(0) returns the first row already typed. The cast
        ''' holds because every row of this table is built by NewRowFromBuilder.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Default ReadOnly Property Item(ByVal index As Integer) As AnalisiSpedizioniRow
            Get
                ' The index is passed straight to Rows, so an index from 0 to Count - 1 is
                ' required. Anything outside that range throws IndexOutOfRangeException.
                Return CType(Me.Rows(index),AnalisiSpedizioniRow)
            End Get
        End Property
        
        ''' <summary>
        ''' OnRowChanging raises this before a change is committed. The action is, for example, Add
        ''' when AddAnalisiSpedizioniRow puts a row in, or Change when a value is set on an attached
        ''' row.
        ''' </summary>
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event AnalisiSpedizioniRowChanging As AnalisiSpedizioniRowChangeEventHandler
        
        ''' <summary>
        ''' OnRowChanged raises this after the change is in place, so a handler sees the new values
        ''' through e.Row.
        ''' </summary>
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event AnalisiSpedizioniRowChanged As AnalisiSpedizioniRowChangeEventHandler
        
        ''' <summary>
        ''' OnRowDeleting raises this before a row is deleted, whether by row.Delete or by
        ''' RemoveAnalisiSpedizioniRow.
        ''' </summary>
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event AnalisiSpedizioniRowDeleting As AnalisiSpedizioniRowChangeEventHandler
        
        ''' <summary>
        ''' OnRowDeleted raises this after the deletion. A row left in Deleted state has no current
        ''' version, so its typed properties throw when a handler reads them.
        ''' </summary>
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event AnalisiSpedizioniRowDeleted As AnalisiSpedizioniRowChangeEventHandler
        
        ''' <summary>
        ''' Adding raises RowChanging and RowChanged with Action Add, and with them the two typed
        ''' change events.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overloads Sub AddAnalisiSpedizioniRow(ByVal row As AnalisiSpedizioniRow)
            ' The row must come from this table's NewAnalisiSpedizioniRow. A row that belongs to
            ' another table, or one already added, is rejected with ArgumentException.
            Me.Rows.Add(row)
        End Sub
        
        ''' <summary>
        ''' This builds, fills and adds a row in one call and returns it attached. Each value goes
        ''' where it is passed and none is derived from another. For example, QUANTITAORDINATA 10
        ''' and QUANTITARESIDUA 4 land unchanged at ordinals 15 and 16.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overloads Function AddAnalisiSpedizioniRow( _
                    ByVal DITTA As String,  _
                    ByVal STATO As String,  _
                    ByVal TIPOORDINE As String,  _
                    ByVal CHIAVERIGA As Integer,  _
                    ByVal CHIAVEORDINE As Integer,  _
                    ByVal NUMEROORDINE As String,  _
                    ByVal DATAORDINE As Integer,  _
                    ByVal CODICECLIENTE As String,  _
                    ByVal MAGAZZINO As String,  _
                    ByVal CODICEPRODOTTO As String,  _
                    ByVal DESCRIZIONEPRODOTTO As String,  _
                    ByVal DATACONSEGNA As Integer,  _
                    ByVal DATACONSEGNARICHIESTA As Integer,  _
                    ByVal DATACONSEGNACONFERMATA As Integer,  _
                    ByVal UM As String,  _
                    ByVal QUANTITAORDINATA As Decimal,  _
                    ByVal QUANTITARESIDUA As Decimal,  _
                    ByVal QTADISP As Decimal,  _
                    ByVal DATASPEDIZIONE As Integer,  _
                    ByVal TIPORIGA As String,  _
                    ByVal MODALITAPAGAMENTO As String,  _
                    ByVal MODALITACONSEGNA As String,  _
                    ByVal MODALITASPEDIZIONE As String,  _
                    ByVal NAZIONE As Integer,  _
                    ByVal STATORITARDO As String,  _
                    ByVal RAGIONE As String,  _
                    ByVal GGPRIMASPED As Integer,  _
                    ByVal WEEK As Integer,  _
                    ByVal YEAR As Integer,  _
                    ByVal VALORERESIDUO As Decimal,  _
                    ByVal DATARIFERIMENTICLIENTE As Integer,  _
                    ByVal RIFERIMENTICLIENTE As String) As AnalisiSpedizioniRow
            ' NewRow goes through NewRowFromBuilder, so the row is an AnalisiSpedizioniRow and the
            ' cast cannot fail.
            Dim rowAnalisiSpedizioniRow As AnalisiSpedizioniRow = CType(Me.NewRow,AnalisiSpedizioniRow)
            ' The values are assigned by position, so this order must match the column order in
            ' InitClass: 32 values for 32 columns. For example, position 15 (from 0) is
            ' QUANTITAORDINATA and position 29 is VALORERESIDUO.
            Dim columnValuesArray() As Object = New Object() {DITTA, STATO, TIPOORDINE, CHIAVERIGA, CHIAVEORDINE, NUMEROORDINE, DATAORDINE, CODICECLIENTE, MAGAZZINO, CODICEPRODOTTO, DESCRIZIONEPRODOTTO, DATACONSEGNA, DATACONSEGNARICHIESTA, DATACONSEGNACONFERMATA, UM, QUANTITAORDINATA, QUANTITARESIDUA, QTADISP, DATASPEDIZIONE, TIPORIGA, MODALITAPAGAMENTO, MODALITACONSEGNA, MODALITASPEDIZIONE, NAZIONE, STATORITARDO, RAGIONE, GGPRIMASPED, WEEK, YEAR, VALORERESIDUO, DATARIFERIMENTICLIENTE, RIFERIMENTICLIENTE}
            ' The Integer and Decimal parameters are value types, so this overload cannot leave
            ' those columns DBNull. Use NewAnalisiSpedizioniRow and the Set...Null methods for
            ' that.
            rowAnalisiSpedizioniRow.ItemArray = columnValuesArray
            ' Adding runs the column checks. A DITTA longer than 50 characters makes the add fail
            ' with ArgumentException.
            Me.Rows.Add(rowAnalisiSpedizioniRow)
            ' The returned row is the same object now held in Rows, so later edits through it
            ' change the table and raise its events.
            Return rowAnalisiSpedizioniRow
        End Function
        
        ''' <summary>
        ''' Clone copies the columns but no rows, and the clone belongs to no DataSet until someone
        ''' adds it to one.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overrides Function Clone() As Global.System.Data.DataTable
            ' The base Clone copies the columns through CreateInstance. InitVars then binds the
            ' clone's fields to its own columns.
            Dim cln As AnalisiSpedizioniDataTable = CType(MyBase.Clone,AnalisiSpedizioniDataTable)
            cln.InitVars
            Return cln
        End Function
        
        ''' <summary>
        ''' The base class calls this whenever it needs a new table of the same type, for example
        ''' during Clone, so the copies stay AnalisiSpedizioniDataTable.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            ' The base class uses this to make copies of the table. Returning the typed table
            ' keeps clones typed.
            Return New AnalisiSpedizioniDataTable
        End Function
        
        ''' <summary>
        ''' The DataSet's InitVars, this table's Clone and its deserialization constructor call this
        ''' method. A name lookup in DataColumnCollection falls back to a case-insensitive match
        ''' when no exact name exists, so a column named ditta would still bind to the DITTA field.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub InitVars()
            ' Each lookup is by name and yields Nothing when the column is absent. A renamed
            ' column in InitClass must be renamed here as well, or its property will fail.
            Me.columnDITTA = MyBase.Columns("DITTA")
            Me.columnSTATO = MyBase.Columns("STATO")
            Me.columnTIPOORDINE = MyBase.Columns("TIPOORDINE")
            Me.columnCHIAVERIGA = MyBase.Columns("CHIAVERIGA")
            Me.columnCHIAVEORDINE = MyBase.Columns("CHIAVEORDINE")
            Me.columnNUMEROORDINE = MyBase.Columns("NUMEROORDINE")
            Me.columnDATAORDINE = MyBase.Columns("DATAORDINE")
            Me.columnCODICECLIENTE = MyBase.Columns("CODICECLIENTE")
            Me.columnMAGAZZINO = MyBase.Columns("MAGAZZINO")
            Me.columnCODICEPRODOTTO = MyBase.Columns("CODICEPRODOTTO")
            Me.columnDESCRIZIONEPRODOTTO = MyBase.Columns("DESCRIZIONEPRODOTTO")
            Me.columnDATACONSEGNA = MyBase.Columns("DATACONSEGNA")
            Me.columnDATACONSEGNARICHIESTA = MyBase.Columns("DATACONSEGNARICHIESTA")
            Me.columnDATACONSEGNACONFERMATA = MyBase.Columns("DATACONSEGNACONFERMATA")
            Me.columnUM = MyBase.Columns("UM")
            Me.columnQUANTITAORDINATA = MyBase.Columns("QUANTITAORDINATA")
            Me.columnQUANTITARESIDUA = MyBase.Columns("QUANTITARESIDUA")
            Me.columnQTADISP = MyBase.Columns("QTADISP")
            Me.columnDATASPEDIZIONE = MyBase.Columns("DATASPEDIZIONE")
            Me.columnTIPORIGA = MyBase.Columns("TIPORIGA")
            Me.columnMODALITAPAGAMENTO = MyBase.Columns("MODALITAPAGAMENTO")
            Me.columnMODALITACONSEGNA = MyBase.Columns("MODALITACONSEGNA")
            Me.columnMODALITASPEDIZIONE = MyBase.Columns("MODALITASPEDIZIONE")
            Me.columnNAZIONE = MyBase.Columns("NAZIONE")
            Me.columnSTATORITARDO = MyBase.Columns("STATORITARDO")
            Me.columnRAGIONE = MyBase.Columns("RAGIONE")
            Me.columnGGPRIMASPED = MyBase.Columns("GGPRIMASPED")
            Me.columnWEEK = MyBase.Columns("WEEK")
            Me.columnYEAR = MyBase.Columns("YEAR")
            Me.columnVALORERESIDUO = MyBase.Columns("VALORERESIDUO")
            Me.columnDATARIFERIMENTICLIENTE = MyBase.Columns("DATARIFERIMENTICLIENTE")
            Me.columnRIFERIMENTICLIENTE = MyBase.Columns("RIFERIMENTICLIENTE")
        End Sub
        
        ''' <summary>
        ''' InitClass runs only from the parameterless constructor; the wrapping constructor never
        ''' calls it. The order of the Add calls fixes each column's ordinal, and that ordinal is
        ''' its position in ItemArray.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Private Sub InitClass()
            ' Every column is stored as an XML element, allows DBNull and has no default, so a new
            ' row starts with DBNull in all 32 columns.
            Me.columnDITTA = New Global.System.Data.DataColumn("DITTA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            ' DITTA is added first, so it is ordinal 0 and the first value in the ItemArray of
            ' AddAnalisiSpedizioniRow.
            MyBase.Columns.Add(Me.columnDITTA)
            Me.columnSTATO = New Global.System.Data.DataColumn("STATO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSTATO)
            Me.columnTIPOORDINE = New Global.System.Data.DataColumn("TIPOORDINE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTIPOORDINE)
            ' CHIAVERIGA is the first Integer column and is ordinal 3, the fourth value in that
            ' ItemArray.
            Me.columnCHIAVERIGA = New Global.System.Data.DataColumn("CHIAVERIGA", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCHIAVERIGA)
            Me.columnCHIAVEORDINE = New Global.System.Data.DataColumn("CHIAVEORDINE", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCHIAVEORDINE)
            Me.columnNUMEROORDINE = New Global.System.Data.DataColumn("NUMEROORDINE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNUMEROORDINE)
            Me.columnDATAORDINE = New Global.System.Data.DataColumn("DATAORDINE", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDATAORDINE)
            Me.columnCODICECLIENTE = New Global.System.Data.DataColumn("CODICECLIENTE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCODICECLIENTE)
            Me.columnMAGAZZINO = New Global.System.Data.DataColumn("MAGAZZINO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMAGAZZINO)
            Me.columnCODICEPRODOTTO = New Global.System.Data.DataColumn("CODICEPRODOTTO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCODICEPRODOTTO)
            Me.columnDESCRIZIONEPRODOTTO = New Global.System.Data.DataColumn("DESCRIZIONEPRODOTTO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDESCRIZIONEPRODOTTO)
            Me.columnDATACONSEGNA = New Global.System.Data.DataColumn("DATACONSEGNA", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDATACONSEGNA)
            Me.columnDATACONSEGNARICHIESTA = New Global.System.Data.DataColumn("DATACONSEGNARICHIESTA", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDATACONSEGNARICHIESTA)
            Me.columnDATACONSEGNACONFERMATA = New Global.System.Data.DataColumn("DATACONSEGNACONFERMATA", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDATACONSEGNACONFERMATA)
            Me.columnUM = New Global.System.Data.DataColumn("UM", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnUM)
            ' QUANTITAORDINATA starts the run of three Decimal columns at ordinals 15 to 17.
            Me.columnQUANTITAORDINATA = New Global.System.Data.DataColumn("QUANTITAORDINATA", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnQUANTITAORDINATA)
            Me.columnQUANTITARESIDUA = New Global.System.Data.DataColumn("QUANTITARESIDUA", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnQUANTITARESIDUA)
            Me.columnQTADISP = New Global.System.Data.DataColumn("QTADISP", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnQTADISP)
            Me.columnDATASPEDIZIONE = New Global.System.Data.DataColumn("DATASPEDIZIONE", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDATASPEDIZIONE)
            Me.columnTIPORIGA = New Global.System.Data.DataColumn("TIPORIGA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTIPORIGA)
            Me.columnMODALITAPAGAMENTO = New Global.System.Data.DataColumn("MODALITAPAGAMENTO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMODALITAPAGAMENTO)
            Me.columnMODALITACONSEGNA = New Global.System.Data.DataColumn("MODALITACONSEGNA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMODALITACONSEGNA)
            Me.columnMODALITASPEDIZIONE = New Global.System.Data.DataColumn("MODALITASPEDIZIONE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMODALITASPEDIZIONE)
            Me.columnNAZIONE = New Global.System.Data.DataColumn("NAZIONE", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNAZIONE)
            Me.columnSTATORITARDO = New Global.System.Data.DataColumn("STATORITARDO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSTATORITARDO)
            Me.columnRAGIONE = New Global.System.Data.DataColumn("RAGIONE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRAGIONE)
            Me.columnGGPRIMASPED = New Global.System.Data.DataColumn("GGPRIMASPED", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnGGPRIMASPED)
            Me.columnWEEK = New Global.System.Data.DataColumn("WEEK", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnWEEK)
            Me.columnYEAR = New Global.System.Data.DataColumn("YEAR", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnYEAR)
            Me.columnVALORERESIDUO = New Global.System.Data.DataColumn("VALORERESIDUO", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnVALORERESIDUO)
            Me.columnDATARIFERIMENTICLIENTE = New Global.System.Data.DataColumn("DATARIFERIMENTICLIENTE", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDATARIFERIMENTICLIENTE)
            Me.columnRIFERIMENTICLIENTE = New Global.System.Data.DataColumn("RIFERIMENTICLIENTE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            ' RIFERIMENTICLIENTE is added last, at ordinal 31. A column inserted between existing
            ' ones would shift every later ordinal and the ItemArray order along with it.
            MyBase.Columns.Add(Me.columnRIFERIMENTICLIENTE)
            ' Only DITTA has a length limit. A 51-character value is rejected on assignment; every
            ' other string column has no limit.
            Me.columnDITTA.MaxLength = 50
            ' These extended properties are written into the XML schema with the table, recording
            ' the property name and table name used by this class.
            Me.ExtendedProperties.Add("Generator_TablePropName", "_AnalisiSpedizioni")
            ' Running InitClass twice on the same table would fail. Columns.Add throws
            ' DuplicateNameException on a repeated name, and ExtendedProperties.Add throws
            ' ArgumentException on a repeated key.
            Me.ExtendedProperties.Add("Generator_UserTableName", "AnalisiSpedizioni")
        End Sub
        
        ''' <summary>
        ''' A new row holds DBNull in every column, so each typed getter throws until it is
        ''' assigned. Set values or call the Set...Null methods, then pass the row to
        ''' AddAnalisiSpedizioniRow.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function NewAnalisiSpedizioniRow() As AnalisiSpedizioniRow
            ' The row is detached until it is passed to AddAnalisiSpedizioniRow. Until then it is
            ' not counted and raises no events.
            Return CType(Me.NewRow,AnalisiSpedizioniRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            ' Every row in this table is built here, which is what makes the casts to
            ' AnalisiSpedizioniRow in Item and in the event handlers valid.
            Return New AnalisiSpedizioniRow(builder)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function GetRowType() As Global.System.Type
            ' This tells the base class the row type, so typed row arrays and copies use
            ' AnalisiSpedizioniRow.
            Return GetType(AnalisiSpedizioniRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            ' The base handlers run first. The typed event follows with the same row and action.
            MyBase.OnRowChanged(e)
            ' AnalisiSpedizioniRowChangedEvent is the hidden delegate field that VB creates for
            ' the event. Testing it for Nothing skips building the argument object when no typed
            ' handler is attached.
            If (Not (Me.AnalisiSpedizioniRowChangedEvent) Is Nothing) Then
                ' The cast cannot fail because every row of this table comes from
                ' NewRowFromBuilder, and e.Action is passed on unchanged.
                RaiseEvent AnalisiSpedizioniRowChanged(Me, New AnalisiSpedizioniRowChangeEvent(CType(e.Row,AnalisiSpedizioniRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            ' The base handlers run first. An exception thrown by a handler here stops the change.
            MyBase.OnRowChanging(e)
            ' This follows the same pattern as OnRowChanged: the argument object is created only
            ' when a typed handler exists.
            If (Not (Me.AnalisiSpedizioniRowChangingEvent) Is Nothing) Then
                RaiseEvent AnalisiSpedizioniRowChanging(Me, New AnalisiSpedizioniRowChangeEvent(CType(e.Row,AnalisiSpedizioniRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            ' The base handlers run first. The typed event follows with the deleted row.
            MyBase.OnRowDeleted(e)
            ' By now the row is deleted. For a row left in Deleted state, its typed properties
            ' read the current version and throw.
            If (Not (Me.AnalisiSpedizioniRowDeletedEvent) Is Nothing) Then
                RaiseEvent AnalisiSpedizioniRowDeleted(Me, New AnalisiSpedizioniRowChangeEvent(CType(e.Row,AnalisiSpedizioniRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            ' The base handlers run first. An exception thrown by a handler here stops the
            ' deletion.
            MyBase.OnRowDeleting(e)
            ' The deletion has not yet been applied, so handlers can still read the row's typed
            ' properties here.
            If (Not (Me.AnalisiSpedizioniRowDeletingEvent) Is Nothing) Then
                RaiseEvent AnalisiSpedizioniRowDeleting(Me, New AnalisiSpedizioniRowChangeEvent(CType(e.Row,AnalisiSpedizioniRow), e.Action))
            End If
        End Sub
        
        ''' <summary>
        ''' Rows.Remove raises RowDeleting and RowDeleted, so the typed Deleting and Deleted events
        ''' fire for this removal too. Afterwards the row is detached and Count is one lower.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub RemoveAnalisiSpedizioniRow(ByVal row As AnalisiSpedizioniRow)
            ' Rows.Remove takes the row out at once, rather than marking it Deleted as row.Delete
            ' does, so the removal leaves no change record behind.
            Me.Rows.Remove(row)
        End Sub
        
        ''' <summary>
        ''' XmlSerializer finds this method through the XmlSchemaProviderAttribute on the table
        ''' class. The returned type describes a table element as an optional run of inline schema
        ''' elements followed by one diffgram element, with two fixed attributes naming the
        ''' namespace and the table type. The full DataSet schema is added to xs under the same
        ''' duplicate check as in the DataSet provider.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Shared Function GetTypedTableSchema(ByVal xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
            Dim type As Global.System.Xml.Schema.XmlSchemaComplexType = New Global.System.Xml.Schema.XmlSchemaComplexType
            Dim sequence As Global.System.Xml.Schema.XmlSchemaSequence = New Global.System.Xml.Schema.XmlSchemaSequence
            ' A whole DataSet is built even though only a table is described, because both the
            ' fixed namespace and the schema added to xs come from the DataSet.
            Dim ds As AnalisiSpedizioni = New AnalisiSpedizioni
            Dim any1 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny
            ' The first wildcard admits inline schema elements in the XML Schema namespace, which
            ' is where a table written together with its schema places them.
            any1.Namespace = "http://www.w3.org/2001/XMLSchema"
            ' MinOccurs 0 with MaxOccurs Decimal.MaxValue allows any number of schema elements,
            ' including none.
            any1.MinOccurs = New Decimal(0)
            any1.MaxOccurs = Decimal.MaxValue
            ' Lax processing validates an element when a schema for it is known and accepts it
            ' unchecked otherwise.
            any1.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any1)
            ' The second wildcard covers the diffgram block, which carries the rows together with
            ' their change state.
            Dim any2 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny
            any2.Namespace = "urn:schemas-microsoft-com:xml-diffgram-v1"
            ' MinOccurs 1 makes the diffgram part required.
            any2.MinOccurs = New Decimal(1)
            ' MaxOccurs stays at its default of 1, so exactly one diffgram element is allowed.
            any2.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any2)
            Dim attribute1 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute
            attribute1.Name = "namespace"
            ' The fixed "namespace" attribute must equal the DataSet namespace set in InitClass.
            attribute1.FixedValue = ds.Namespace
            type.Attributes.Add(attribute1)
            Dim attribute2 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute
            attribute2.Name = "tableTypeName"
            ' The fixed type name must match this class name for the table to be read back as this
            ' type.
            attribute2.FixedValue = "AnalisiSpedizioniDataTable"
            type.Attributes.Add(attribute2)
            type.Particle = sequence
            ' As in GetTypedDataSetSchema, the schema comes from a fresh instance, so it is always
            ' the InitClass definition.
            Dim dsSchema As Global.System.Xml.Schema.XmlSchema = ds.GetSchemaSerializable
            ' Same duplicate check as in GetTypedDataSetSchema: the DataSet schema is added to xs
            ' only if no schema under its namespace reads the same.
            If xs.Contains(dsSchema.TargetNamespace) Then
                ' Both streams are closed in the Finally block on every path, including the early
                ' Return.
                Dim s1 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream
                Dim s2 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream
                Try 
                    Dim schema As Global.System.Xml.Schema.XmlSchema = Nothing
                    ' The new schema is written to s1 once, and that copy is reused for every
                    ' candidate in the loop.
                    dsSchema.Write(s1)
                    Dim schemas As Global.System.Collections.IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator
                    Do While schemas.MoveNext
                        schema = CType(schemas.Current,Global.System.Xml.Schema.XmlSchema)
                        ' The stream is cleared for each candidate so earlier bytes cannot take
                        ' part in the comparison.
                        s2.SetLength(0)
                        schema.Write(s2)
                        ' Lengths are compared first. Only candidates of equal length are compared
                        ' byte by byte.
                        If (s1.Length = s2.Length) Then
                            s1.Position = 0
                            s2.Position = 0
                            
                            ' For example, two 1200-byte streams that first differ at the 700th
                            ' byte stop this loop with s1.Position at 700, not 1200. That
                            ' candidate is skipped and the next one is tried.
                            Do While ((s1.Position <> s1.Length)  _
                                        AndAlso (s1.ReadByte = s2.ReadByte))
                                
                                
                            Loop
                            If (s1.Position = s1.Length) Then
                                ' Returning here leaves xs unchanged, and the Finally closes both
                                ' streams before control leaves the method.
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
            ' This is reached when the namespace is absent from xs or when no candidate matched.
            xs.Add(dsSchema)
            Return type
        End Function
    End Class
    
    '''<summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    Public Class AnalisiSpedizioniRow
        Inherits Global.System.Data.DataRow
        
        ''' <summary>
        ''' Typed access to one order line. The table field is fixed when the row is built and is
        ''' used by every property to find its column.
        ''' </summary>
        Private tableAnalisiSpedizioni As AnalisiSpedizioniDataTable
        
        ''' <summary>
        ''' Only NewRowFromBuilder calls this constructor, so every row is made by its table and
        ''' keeps that table for its whole life. Being Friend, the constructor cannot be called from
        ''' outside this assembly.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            ' The row belongs to this table type from construction, so the cast holds for every
            ' row built by NewRowFromBuilder.
            Me.tableAnalisiSpedizioni = CType(Me.Table,AnalisiSpedizioniDataTable)
        End Sub
        
        ''' <summary>
        ''' This gives typed access to ordinal 0. Both getter and setter index by the column object
        ''' cached in the table, so setting a value on an attached row raises RowChanging and
        ''' RowChanged.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DITTA() As String
            Get
                Try 
                    ' Reading a DBNull value fails the cast. The InvalidCastException is wrapped
                    ' in a StrongTypingException, so test IsDITTANull first.
                    Return CType(Me(Me.tableAnalisiSpedizioni.DITTAColumn),String)
                Catch e As Global.System.InvalidCastException
                    ' StrongTypingException keeps the InvalidCastException as its inner exception,
                    ' and its message names the column and the table.
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DITTA' nella tabella 'AnalisiSpedizioni' è DBNull.", e)
                End Try
            End Get
            Set
                ' The value goes through the column checks. More than 50 characters throws
                ' ArgumentException.
                Me(Me.tableAnalisiSpedizioni.DITTAColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is a String property over ordinal 1. Its getter throws StrongTypingException on
        ''' DBNull, so callers test IsSTATONull first.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property STATO() As String
            Get
                Try 
                    Return CType(Me(Me.tableAnalisiSpedizioni.STATOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'STATO' nella tabella 'AnalisiSpedizioni' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAnalisiSpedizioni.STATOColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is a String property over ordinal 2. The column has no constraint, so the setter
        ''' only checks that the value converts to String.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TIPOORDINE() As String
            Get
                Try 
                    Return CType(Me(Me.tableAnalisiSpedizioni.TIPOORDINEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'TIPOORDINE' nella tabella 'AnalisiSpedizioni' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAnalisiSpedizioni.TIPOORDINEColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is an Integer property over ordinal 3, and the setter stores any Integer without a
        ''' range check.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CHIAVERIGA() As Integer
            Get
                Try 
                    ' Integer columns also throw StrongTypingException on DBNull rather than
                    ' returning 0, so a missing key cannot be mistaken for 0.
                    Return CType(Me(Me.tableAnalisiSpedizioni.CHIAVERIGAColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CHIAVERIGA' nella tabella 'AnalisiSpedizioni' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAnalisiSpedizioni.CHIAVERIGAColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is an Integer property over ordinal 4. Inside BeginEdit the set value stays
        ''' proposed, and the row events are raised only at EndEdit.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CHIAVEORDINE() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableAnalisiSpedizioni.CHIAVEORDINEColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CHIAVEORDINE' nella tabella 'AnalisiSpedizioni' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAnalisiSpedizioni.CHIAVEORDINEColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is a String property over ordinal 5. The getter reads the default version, so
        ''' during an edit it returns the proposed value, not the one last accepted.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NUMEROORDINE() As String
            Get
                Try 
                    Return CType(Me(Me.tableAnalisiSpedizioni.NUMEROORDINEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'NUMEROORDINE' nella tabella 'AnalisiSpedizioni' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAnalisiSpedizioni.NUMEROORDINEColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is an Integer property over ordinal 6. The setter stores the number exactly as
        ''' given and does not check it against any calendar.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DATAORDINE() As Integer
            Get
                Try 
                    ' Date-like columns in this table are stored as Integer. The getter returns
                    ' the stored number unchanged and throws on DBNull.
                    Return CType(Me(Me.tableAnalisiSpedizioni.DATAORDINEColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DATAORDINE' nella tabella 'AnalisiSpedizioni' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAnalisiSpedizioni.DATAORDINEColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is a String property over ordinal 7. On a row marked Deleted, the indexer throws
        ''' DeletedRowInaccessibleException, which the Try does not catch, so it passes through
        ''' unwrapped.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CODICECLIENTE() As String
            Get
                Try 
                    Return CType(Me(Me.tableAnalisiSpedizioni.CODICECLIENTEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CODICECLIENTE' nella tabella 'AnalisiSpedizioni' è DBNul"& _ 
                            "l.", e)
                End Try
            End Get
            Set
                Me(Me.tableAnalisiSpedizioni.CODICECLIENTEColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is a String property over ordinal 8. On a detached row from
        ''' NewAnalisiSpedizioniRow, the setter stores the value without raising any row event.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property MAGAZZINO() As String
            Get
                Try 
                    Return CType(Me(Me.tableAnalisiSpedizioni.MAGAZZINOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'MAGAZZINO' nella tabella 'AnalisiSpedizioni' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAnalisiSpedizioni.MAGAZZINOColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is a String property over ordinal 9. Calling RejectChanges on the row restores the
        ''' last accepted value after a set.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CODICEPRODOTTO() As String
            Get
                Try 
                    Return CType(Me(Me.tableAnalisiSpedizioni.CODICEPRODOTTOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CODICEPRODOTTO' nella tabella 'AnalisiSpedizioni' è DBNu"& _ 
                            "ll.", e)
                End Try
            End Get
            Set
                Me(Me.tableAnalisiSpedizioni.CODICEPRODOTTOColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is a String property over ordinal 10 with no length limit, so unlike DITTA the
        ''' setter accepts text of any length.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DESCRIZIONEPRODOTTO() As String
            Get
                Try 
                    Return CType(Me(Me.tableAnalisiSpedizioni.DESCRIZIONEPRODOTTOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DESCRIZIONEPRODOTTO' nella tabella 'AnalisiSpedizioni' è "& _ 
                            "DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAnalisiSpedizioni.DESCRIZIONEPRODOTTOColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is an Integer property over ordinal 11. Like the other Integer getters, it unboxes
        ''' the stored Integer, and only DBNull makes the cast fail.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DATACONSEGNA() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableAnalisiSpedizioni.DATACONSEGNAColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DATACONSEGNA' nella tabella 'AnalisiSpedizioni' è DBNul"& _ 
                            "l.", e)
                End Try
            End Get
            Set
                Me(Me.tableAnalisiSpedizioni.DATACONSEGNAColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is an Integer property over ordinal 12. It is stored independently of DATACONSEGNA
        ''' and DATACONSEGNACONFERMATA, and nothing here compares the three.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DATACONSEGNARICHIESTA() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableAnalisiSpedizioni.DATACONSEGNARICHIESTAColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DATACONSEGNARICHIESTA' nella tabella 'AnalisiSpedizioni'"& _ 
                            " è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAnalisiSpedizioni.DATACONSEGNARICHIESTAColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is an Integer property over ordinal 13. SetDATACONSEGNACONFERMATANull clears it
        ''' without touching the other two DATACONSEGNA columns.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DATACONSEGNACONFERMATA() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableAnalisiSpedizioni.DATACONSEGNACONFERMATAColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DATACONSEGNACONFERMATA' nella tabella 'AnalisiSpedizioni'"& _ 
                            " è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAnalisiSpedizioni.DATACONSEGNACONFERMATAColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is a String property over ordinal 14. The getter catches only InvalidCastException,
        ''' so any other exception from the indexer reaches the caller unwrapped.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property UM() As String
            Get
                Try 
                    Return CType(Me(Me.tableAnalisiSpedizioni.UMColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'UM' nella tabella 'AnalisiSpedizioni' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAnalisiSpedizioni.UMColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is a Decimal property over ordinal 15, and the setter accepts any Decimal, negative
        ''' values included.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property QUANTITAORDINATA() As Decimal
            Get
                Try 
                    ' The Decimal getter throws on DBNull rather than returning 0, so a missing
                    ' quantity and a zero quantity stay distinct. Test IsQUANTITAORDINATANull
                    ' before reading.
                    Return CType(Me(Me.tableAnalisiSpedizioni.QUANTITAORDINATAColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'QUANTITAORDINATA' nella tabella 'AnalisiSpedizioni' è DB"& _ 
                            "Null.", e)
                End Try
            End Get
            Set
                Me(Me.tableAnalisiSpedizioni.QUANTITAORDINATAColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is a Decimal property over ordinal 16. It is set independently of QUANTITAORDINATA,
        ''' and nothing in this class links the two.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property QUANTITARESIDUA() As Decimal
            Get
                Try 
                    ' Same rule as QUANTITAORDINATA: DBNull throws, so test IsQUANTITARESIDUANull
                    ' first.
                    Return CType(Me(Me.tableAnalisiSpedizioni.QUANTITARESIDUAColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'QUANTITARESIDUA' nella tabella 'AnalisiSpedizioni' è DBN"& _ 
                            "ull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAnalisiSpedizioni.QUANTITARESIDUAColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is a Decimal property over ordinal 17. An Integer argument widens to Decimal
        ''' without loss, so 5 is stored as 5.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property QTADISP() As Decimal
            Get
                Try 
                    ' Same rule: DBNull throws, so test IsQTADISPNull first.
                    Return CType(Me(Me.tableAnalisiSpedizioni.QTADISPColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'QTADISP' nella tabella 'AnalisiSpedizioni' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAnalisiSpedizioni.QTADISPColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is an Integer property over ordinal 18. The getter throws on DBNull, so test
        ''' IsDATASPEDIZIONENull first.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DATASPEDIZIONE() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableAnalisiSpedizioni.DATASPEDIZIONEColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DATASPEDIZIONE' nella tabella 'AnalisiSpedizioni' è DBNu"& _ 
                            "ll.", e)
                End Try
            End Get
            Set
                Me(Me.tableAnalisiSpedizioni.DATASPEDIZIONEColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is a String property over ordinal 19. Values are stored exactly as given, with no
        ''' trimming or case change.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TIPORIGA() As String
            Get
                Try 
                    Return CType(Me(Me.tableAnalisiSpedizioni.TIPORIGAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'TIPORIGA' nella tabella 'AnalisiSpedizioni' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAnalisiSpedizioni.TIPORIGAColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is a String property over ordinal 20. The getter throws on DBNull, so test
        ''' IsMODALITAPAGAMENTONull first.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property MODALITAPAGAMENTO() As String
            Get
                Try 
                    Return CType(Me(Me.tableAnalisiSpedizioni.MODALITAPAGAMENTOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'MODALITAPAGAMENTO' nella tabella 'AnalisiSpedizioni' è D"& _ 
                            "BNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAnalisiSpedizioni.MODALITAPAGAMENTOColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is a String property over ordinal 21. The getter throws on DBNull, so test
        ''' IsMODALITACONSEGNANull first.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property MODALITACONSEGNA() As String
            Get
                Try 
                    Return CType(Me(Me.tableAnalisiSpedizioni.MODALITACONSEGNAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'MODALITACONSEGNA' nella tabella 'AnalisiSpedizioni' è DB"& _ 
                            "Null.", e)
                End Try
            End Get
            Set
                Me(Me.tableAnalisiSpedizioni.MODALITACONSEGNAColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is a String property over ordinal 22. The getter throws on DBNull, so test
        ''' IsMODALITASPEDIZIONENull first.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property MODALITASPEDIZIONE() As String
            Get
                Try 
                    Return CType(Me(Me.tableAnalisiSpedizioni.MODALITASPEDIZIONEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'MODALITASPEDIZIONE' nella tabella 'AnalisiSpedizioni' è "& _ 
                            "DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAnalisiSpedizioni.MODALITASPEDIZIONEColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is an Integer property over ordinal 23, so the setter takes only a number and text
        ''' cannot be assigned through it.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NAZIONE() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableAnalisiSpedizioni.NAZIONEColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'NAZIONE' nella tabella 'AnalisiSpedizioni' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAnalisiSpedizioni.NAZIONEColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is a String property over ordinal 24. The getter throws on DBNull, so test
        ''' IsSTATORITARDONull first.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property STATORITARDO() As String
            Get
                Try 
                    Return CType(Me(Me.tableAnalisiSpedizioni.STATORITARDOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'STATORITARDO' nella tabella 'AnalisiSpedizioni' è DBNul"& _ 
                            "l.", e)
                End Try
            End Get
            Set
                Me(Me.tableAnalisiSpedizioni.STATORITARDOColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is a String property over ordinal 25. The getter throws on DBNull, so test
        ''' IsRAGIONENull first.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property RAGIONE() As String
            Get
                Try 
                    Return CType(Me(Me.tableAnalisiSpedizioni.RAGIONEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'RAGIONE' nella tabella 'AnalisiSpedizioni' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAnalisiSpedizioni.RAGIONEColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is an Integer property over ordinal 26. Negative values are stored as given, with
        ''' no range check.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property GGPRIMASPED() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableAnalisiSpedizioni.GGPRIMASPEDColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'GGPRIMASPED' nella tabella 'AnalisiSpedizioni' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAnalisiSpedizioni.GGPRIMASPEDColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is an Integer property over ordinal 27. There is no range check, so 0 or 60 is
        ''' stored as given.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property WEEK() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableAnalisiSpedizioni.WEEKColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'WEEK' nella tabella 'AnalisiSpedizioni' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAnalisiSpedizioni.WEEKColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is an Integer property over ordinal 28. It is independent of WEEK and of the
        ''' Integer date columns, and nothing here derives one from another.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property YEAR() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableAnalisiSpedizioni.YEARColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'YEAR' nella tabella 'AnalisiSpedizioni' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAnalisiSpedizioni.YEARColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is a Decimal property over ordinal 29. It is stored, not computed from the quantity
        ''' columns, so it changes only when set.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property VALORERESIDUO() As Decimal
            Get
                Try 
                    ' Same rule: DBNull throws, so test IsVALORERESIDUONull first.
                    Return CType(Me(Me.tableAnalisiSpedizioni.VALORERESIDUOColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'VALORERESIDUO' nella tabella 'AnalisiSpedizioni' è DBNu"& _ 
                            "ll.", e)
                End Try
            End Get
            Set
                Me(Me.tableAnalisiSpedizioni.VALORERESIDUOColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is an Integer property over ordinal 30. The getter throws on DBNull, so test
        ''' IsDATARIFERIMENTICLIENTENull first.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DATARIFERIMENTICLIENTE() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableAnalisiSpedizioni.DATARIFERIMENTICLIENTEColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DATARIFERIMENTICLIENTE' nella tabella 'AnalisiSpedizioni'"& _ 
                            " è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAnalisiSpedizioni.DATARIFERIMENTICLIENTEColumn) = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is a String property over ordinal 31, the last column. The getter throws on DBNull,
        ''' so test IsRIFERIMENTICLIENTENull first.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property RIFERIMENTICLIENTE() As String
            Get
                Try 
                    Return CType(Me(Me.tableAnalisiSpedizioni.RIFERIMENTICLIENTEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'RIFERIMENTICLIENTE' nella tabella 'AnalisiSpedizioni' è DB"& _ 
                            "Null.", e)
                End Try
            End Get
            Set
                Me(Me.tableAnalisiSpedizioni.RIFERIMENTICLIENTEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsDITTANull() As Boolean
            ' This is the only way to test a column before reading it. The typed getter cannot
            ' return a missing value.
            Return Me.IsNull(Me.tableAnalisiSpedizioni.DITTAColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetDITTANull()
            ' This stores DBNull.Value, after which the matching getter throws until a value is
            ' assigned again.
            Me(Me.tableAnalisiSpedizioni.DITTAColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' This returns True on a new row until STATO is set, and True again after SetSTATONull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsSTATONull() As Boolean
            Return Me.IsNull(Me.tableAnalisiSpedizioni.STATOColumn)
        End Function
        
        ''' <summary>
        ''' On an attached row, storing DBNull raises the same change events as setting a normal
        ''' value.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetSTATONull()
            Me(Me.tableAnalisiSpedizioni.STATOColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' This reads the default version, so during an edit it reports whether the proposed value
        ''' is DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsTIPOORDINENull() As Boolean
            Return Me.IsNull(Me.tableAnalisiSpedizioni.TIPOORDINEColumn)
        End Function
        
        ''' <summary>
        ''' Convert.DBNull is the same object as DBNull.Value, so this stores the column's
        ''' missing-value marker.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetTIPOORDINENull()
            Me(Me.tableAnalisiSpedizioni.TIPOORDINEColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' For this Integer column, the check is the only way to tell a missing key from a present
        ''' one, because the getter never returns a placeholder.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsCHIAVERIGANull() As Boolean
            Return Me.IsNull(Me.tableAnalisiSpedizioni.CHIAVERIGAColumn)
        End Function
        
        ''' <summary>
        ''' After this call, CHIAVERIGA throws StrongTypingException until a new Integer is set.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetCHIAVERIGANull()
            Me(Me.tableAnalisiSpedizioni.CHIAVERIGAColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' A row filled through the values overload of AddAnalisiSpedizioniRow returns False here
        ''' unless SetCHIAVEORDINENull is called later.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsCHIAVEORDINENull() As Boolean
            Return Me.IsNull(Me.tableAnalisiSpedizioni.CHIAVEORDINEColumn)
        End Function
        
        ''' <summary>
        ''' Only this method can put DBNull into CHIAVEORDINE through the typed API, because the
        ''' property setter takes an Integer.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetCHIAVEORDINENull()
            Me(Me.tableAnalisiSpedizioni.CHIAVEORDINEColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' This returns True when NUMEROORDINE holds DBNull, which is when its getter would throw.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsNUMEROORDINENull() As Boolean
            Return Me.IsNull(Me.tableAnalisiSpedizioni.NUMEROORDINEColumn)
        End Function
        
        ''' <summary>
        ''' After this call, the NUMEROORDINE getter throws until a String is set again.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetNUMEROORDINENull()
            Me(Me.tableAnalisiSpedizioni.NUMEROORDINEColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' Test this before reading DATAORDINE, because the Integer getter cannot return a missing
        ''' value.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsDATAORDINENull() As Boolean
            Return Me.IsNull(Me.tableAnalisiSpedizioni.DATAORDINEColumn)
        End Function
        
        ''' <summary>
        ''' This is the only typed way to clear DATAORDINE, because its setter takes an Integer.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetDATAORDINENull()
            Me(Me.tableAnalisiSpedizioni.DATAORDINEColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' This returns True when CODICECLIENTE holds DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsCODICECLIENTENull() As Boolean
            Return Me.IsNull(Me.tableAnalisiSpedizioni.CODICECLIENTEColumn)
        End Function
        
        ''' <summary>
        ''' On a row inside BeginEdit, the DBNull stays proposed until EndEdit, like any other set.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetCODICECLIENTENull()
            Me(Me.tableAnalisiSpedizioni.CODICECLIENTEColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' This returns True when MAGAZZINO holds DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsMAGAZZINONull() As Boolean
            Return Me.IsNull(Me.tableAnalisiSpedizioni.MAGAZZINOColumn)
        End Function
        
        ''' <summary>
        ''' After this call, the MAGAZZINO getter throws until a value is assigned again.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetMAGAZZINONull()
            Me(Me.tableAnalisiSpedizioni.MAGAZZINOColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' This returns True when CODICEPRODOTTO holds DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsCODICEPRODOTTONull() As Boolean
            Return Me.IsNull(Me.tableAnalisiSpedizioni.CODICEPRODOTTOColumn)
        End Function
        
        ''' <summary>
        ''' After this call, the CODICEPRODOTTO getter throws until a value is assigned again.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetCODICEPRODOTTONull()
            Me(Me.tableAnalisiSpedizioni.CODICEPRODOTTOColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' This returns True when DESCRIZIONEPRODOTTO holds DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsDESCRIZIONEPRODOTTONull() As Boolean
            Return Me.IsNull(Me.tableAnalisiSpedizioni.DESCRIZIONEPRODOTTOColumn)
        End Function
        
        ''' <summary>
        ''' After this call, the DESCRIZIONEPRODOTTO getter throws until a value is assigned again.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetDESCRIZIONEPRODOTTONull()
            Me(Me.tableAnalisiSpedizioni.DESCRIZIONEPRODOTTOColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' Test this before reading DATACONSEGNA, because the Integer getter throws on DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsDATACONSEGNANull() As Boolean
            Return Me.IsNull(Me.tableAnalisiSpedizioni.DATACONSEGNAColumn)
        End Function
        
        ''' <summary>
        ''' This clears DATACONSEGNA only and leaves the other two DATACONSEGNA columns as they are.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetDATACONSEGNANull()
            Me(Me.tableAnalisiSpedizioni.DATACONSEGNAColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' Test this before reading DATACONSEGNARICHIESTA, because the Integer getter throws on
        ''' DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsDATACONSEGNARICHIESTANull() As Boolean
            Return Me.IsNull(Me.tableAnalisiSpedizioni.DATACONSEGNARICHIESTAColumn)
        End Function
        
        ''' <summary>
        ''' This is the only typed way to clear DATACONSEGNARICHIESTA, because its setter takes an
        ''' Integer.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetDATACONSEGNARICHIESTANull()
            Me(Me.tableAnalisiSpedizioni.DATACONSEGNARICHIESTAColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' Test this before reading DATACONSEGNACONFERMATA, because the Integer getter throws on
        ''' DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsDATACONSEGNACONFERMATANull() As Boolean
            Return Me.IsNull(Me.tableAnalisiSpedizioni.DATACONSEGNACONFERMATAColumn)
        End Function
        
        ''' <summary>
        ''' This is the only typed way to clear DATACONSEGNACONFERMATA, because its setter takes an
        ''' Integer.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetDATACONSEGNACONFERMATANull()
            Me(Me.tableAnalisiSpedizioni.DATACONSEGNACONFERMATAColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' This returns True when UM holds DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsUMNull() As Boolean
            Return Me.IsNull(Me.tableAnalisiSpedizioni.UMColumn)
        End Function
        
        ''' <summary>
        ''' After this call, the UM getter throws until a value is assigned again.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetUMNull()
            Me(Me.tableAnalisiSpedizioni.UMColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' Test this before reading QUANTITAORDINATA. A True result means no quantity is stored,
        ''' which is not the same as a stored 0.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsQUANTITAORDINATANull() As Boolean
            Return Me.IsNull(Me.tableAnalisiSpedizioni.QUANTITAORDINATAColumn)
        End Function
        
        ''' <summary>
        ''' This is the only typed way to clear QUANTITAORDINATA, because its setter takes a
        ''' Decimal.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetQUANTITAORDINATANull()
            Me(Me.tableAnalisiSpedizioni.QUANTITAORDINATAColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' Test this before reading QUANTITARESIDUA, because the Decimal getter throws on DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsQUANTITARESIDUANull() As Boolean
            Return Me.IsNull(Me.tableAnalisiSpedizioni.QUANTITARESIDUAColumn)
        End Function
        
        ''' <summary>
        ''' This is the only typed way to clear QUANTITARESIDUA, because its setter takes a Decimal.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetQUANTITARESIDUANull()
            Me(Me.tableAnalisiSpedizioni.QUANTITARESIDUAColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' Test this before reading QTADISP, because the Decimal getter throws on DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsQTADISPNull() As Boolean
            Return Me.IsNull(Me.tableAnalisiSpedizioni.QTADISPColumn)
        End Function
        
        ''' <summary>
        ''' This is the only typed way to clear QTADISP, because its setter takes a Decimal.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetQTADISPNull()
            Me(Me.tableAnalisiSpedizioni.QTADISPColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' Test this before reading DATASPEDIZIONE, because the Integer getter throws on DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsDATASPEDIZIONENull() As Boolean
            Return Me.IsNull(Me.tableAnalisiSpedizioni.DATASPEDIZIONEColumn)
        End Function
        
        ''' <summary>
        ''' This is the only typed way to clear DATASPEDIZIONE, because its setter takes an Integer.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetDATASPEDIZIONENull()
            Me(Me.tableAnalisiSpedizioni.DATASPEDIZIONEColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' This returns True when TIPORIGA holds DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsTIPORIGANull() As Boolean
            Return Me.IsNull(Me.tableAnalisiSpedizioni.TIPORIGAColumn)
        End Function
        
        ''' <summary>
        ''' After this call, the TIPORIGA getter throws until a value is assigned again.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetTIPORIGANull()
            Me(Me.tableAnalisiSpedizioni.TIPORIGAColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' This returns True when MODALITAPAGAMENTO holds DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsMODALITAPAGAMENTONull() As Boolean
            Return Me.IsNull(Me.tableAnalisiSpedizioni.MODALITAPAGAMENTOColumn)
        End Function
        
        ''' <summary>
        ''' After this call, the MODALITAPAGAMENTO getter throws until a value is assigned again.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetMODALITAPAGAMENTONull()
            Me(Me.tableAnalisiSpedizioni.MODALITAPAGAMENTOColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' This returns True when MODALITACONSEGNA holds DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsMODALITACONSEGNANull() As Boolean
            Return Me.IsNull(Me.tableAnalisiSpedizioni.MODALITACONSEGNAColumn)
        End Function
        
        ''' <summary>
        ''' After this call, the MODALITACONSEGNA getter throws until a value is assigned again.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetMODALITACONSEGNANull()
            Me(Me.tableAnalisiSpedizioni.MODALITACONSEGNAColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' This returns True when MODALITASPEDIZIONE holds DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsMODALITASPEDIZIONENull() As Boolean
            Return Me.IsNull(Me.tableAnalisiSpedizioni.MODALITASPEDIZIONEColumn)
        End Function
        
        ''' <summary>
        ''' After this call, the MODALITASPEDIZIONE getter throws until a value is assigned again.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetMODALITASPEDIZIONENull()
            Me(Me.tableAnalisiSpedizioni.MODALITASPEDIZIONEColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' Test this before reading NAZIONE, because the Integer getter throws on DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsNAZIONENull() As Boolean
            Return Me.IsNull(Me.tableAnalisiSpedizioni.NAZIONEColumn)
        End Function
        
        ''' <summary>
        ''' This is the only typed way to clear NAZIONE, because its setter takes an Integer.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetNAZIONENull()
            Me(Me.tableAnalisiSpedizioni.NAZIONEColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' This returns True when STATORITARDO holds DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsSTATORITARDONull() As Boolean
            Return Me.IsNull(Me.tableAnalisiSpedizioni.STATORITARDOColumn)
        End Function
        
        ''' <summary>
        ''' After this call, the STATORITARDO getter throws until a value is assigned again.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetSTATORITARDONull()
            Me(Me.tableAnalisiSpedizioni.STATORITARDOColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' This returns True when RAGIONE holds DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsRAGIONENull() As Boolean
            Return Me.IsNull(Me.tableAnalisiSpedizioni.RAGIONEColumn)
        End Function
        
        ''' <summary>
        ''' After this call, the RAGIONE getter throws until a value is assigned again.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetRAGIONENull()
            Me(Me.tableAnalisiSpedizioni.RAGIONEColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' Test this before reading GGPRIMASPED, because the Integer getter throws on DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsGGPRIMASPEDNull() As Boolean
            Return Me.IsNull(Me.tableAnalisiSpedizioni.GGPRIMASPEDColumn)
        End Function
        
        ''' <summary>
        ''' This is the only typed way to clear GGPRIMASPED, because its setter takes an Integer.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetGGPRIMASPEDNull()
            Me(Me.tableAnalisiSpedizioni.GGPRIMASPEDColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' Test this before reading WEEK, because the Integer getter throws on DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsWEEKNull() As Boolean
            Return Me.IsNull(Me.tableAnalisiSpedizioni.WEEKColumn)
        End Function
        
        ''' <summary>
        ''' This clears WEEK only. YEAR keeps its value.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetWEEKNull()
            Me(Me.tableAnalisiSpedizioni.WEEKColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' Test this before reading YEAR, because the Integer getter throws on DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsYEARNull() As Boolean
            Return Me.IsNull(Me.tableAnalisiSpedizioni.YEARColumn)
        End Function
        
        ''' <summary>
        ''' This clears YEAR only. WEEK keeps its value.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetYEARNull()
            Me(Me.tableAnalisiSpedizioni.YEARColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' Test this before reading VALORERESIDUO. A True result means no value is stored, which is
        ''' not the same as a stored 0.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsVALORERESIDUONull() As Boolean
            Return Me.IsNull(Me.tableAnalisiSpedizioni.VALORERESIDUOColumn)
        End Function
        
        ''' <summary>
        ''' This is the only typed way to clear VALORERESIDUO, because its setter takes a Decimal.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetVALORERESIDUONull()
            Me(Me.tableAnalisiSpedizioni.VALORERESIDUOColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' Test this before reading DATARIFERIMENTICLIENTE, because the Integer getter throws on
        ''' DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsDATARIFERIMENTICLIENTENull() As Boolean
            Return Me.IsNull(Me.tableAnalisiSpedizioni.DATARIFERIMENTICLIENTEColumn)
        End Function
        
        ''' <summary>
        ''' This is the only typed way to clear DATARIFERIMENTICLIENTE, because its setter takes an
        ''' Integer.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetDATARIFERIMENTICLIENTENull()
            Me(Me.tableAnalisiSpedizioni.DATARIFERIMENTICLIENTEColumn) = Global.System.Convert.DBNull
        End Sub
        
        ''' <summary>
        ''' This returns True when RIFERIMENTICLIENTE holds DBNull.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsRIFERIMENTICLIENTENull() As Boolean
            Return Me.IsNull(Me.tableAnalisiSpedizioni.RIFERIMENTICLIENTEColumn)
        End Function
        
        ''' <summary>
        ''' After this call, the RIFERIMENTICLIENTE getter throws until a value is assigned again.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetRIFERIMENTICLIENTENull()
            Me(Me.tableAnalisiSpedizioni.RIFERIMENTICLIENTEColumn) = Global.System.Convert.DBNull
        End Sub
    End Class
    
    '''<summary>
    '''Row event argument class
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
    Public Class AnalisiSpedizioniRowChangeEvent
        Inherits Global.System.EventArgs
        
        ''' <summary>
        ''' Arguments for the typed row events: the row that changed and the action reported by the
        ''' base DataTable event.
        ''' </summary>
        Private eventRow As AnalisiSpedizioniRow
        
        ''' <summary>
        ''' This holds the action reported by the base event, for example Add, Change or Delete.
        ''' </summary>
        Private eventAction As Global.System.Data.DataRowAction
        
        ''' <summary>
        ''' The table's four On... overrides build one of these for each typed event they raise, and
        ''' only when a typed handler is attached.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub New(ByVal row As AnalisiSpedizioniRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            ' Only the row reference is stored, so handlers see the row's current values and not a
            ' copy taken at the time of the event.
            Me.eventRow = row
            Me.eventAction = action
        End Sub
        
        ''' <summary>
        ''' This returns the row reference stored at construction. In a Deleted handler, the typed
        ''' properties of a row left in Deleted state throw when read.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property Row() As AnalisiSpedizioniRow
            Get
                Return Me.eventRow
            End Get
        End Property
        
        ''' <summary>
        ''' This matches e.Action of the base event. A Changed handler may see Add, Change or
        ''' Commit, the last one after AcceptChanges.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class
End Class
