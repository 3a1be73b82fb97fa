Option Strict Off
Option Explicit On

Partial Public Class Anagrafiche
    Inherits Global.System.Data.DataSet
    
    Partial Public Class EntitaDataTable
        Inherits Global.System.Data.TypedTableBase(Of EntitaRow)
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event EntitaRowChanging As EntitaRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event EntitaRowChanged As EntitaRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event EntitaRowDeleting As EntitaRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event EntitaRowDeleted As EntitaRowChangeEventHandler
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overloads Sub AddEntitaRow(ByVal row As EntitaRow)
            Me.Rows.Add(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overloads Function AddEntitaRow(ByVal CODICE As String, ByVal ALIASCODICE As String, ByVal TIPO As String, ByVal ELEMENTO As String, ByVal RAGIONE As String, ByVal PARTITAIVA As String, ByVal CODICEFISCALE As String, ByVal PERSONA As String, ByVal LINGUA As String, ByVal VALUTA As String, ByVal BARCODE As String, ByVal CATEGORIAAPPARTENENZA As String, ByVal NAZIONE As Integer, ByVal ZONA As String, ByVal CLIENTEFATTURAZIONE As String, ByVal CAPOZONA As String, ByVal AGENTE As String, ByVal ASSOCIAZIONE As String, ByVal CONSORZIO As String, ByVal NEGOZIO As String, ByVal SIGLA As String, ByVal AREAMANAGER As String, ByVal MODALITAPAGAMENTO As String, ByVal MODPAGDESC As String, ByVal MODALITASPEDIZIONE As String, ByVal MODSPEDDESC As String, ByVal MODALITACONSEGNA As String, ByVal MODCONSDESC As String, ByVal VETTOREPREDEFINITO As String, ByVal IBAN As String, ByVal BANCA As String, ByVal DESCBANCA As String, ByVal BANCAAPP As String, ByVal DESCBANCAAPP As String, ByVal TIPOELE As String, ByVal PECDESTFATEL As String) As EntitaRow
            Dim rowEntitaRow As EntitaRow = CType(Me.NewRow,EntitaRow)
            Dim columnValuesArray() As Object = New Object() {CODICE, ALIASCODICE, TIPO, ELEMENTO, RAGIONE, PARTITAIVA, CODICEFISCALE, PERSONA, LINGUA, VALUTA, BARCODE, CATEGORIAAPPARTENENZA, NAZIONE, ZONA, CLIENTEFATTURAZIONE, CAPOZONA, AGENTE, ASSOCIAZIONE, CONSORZIO, NEGOZIO, SIGLA, AREAMANAGER, MODALITAPAGAMENTO, MODPAGDESC, MODALITASPEDIZIONE, MODSPEDDESC, MODALITACONSEGNA, MODCONSDESC, VETTOREPREDEFINITO, IBAN, BANCA, DESCBANCA, BANCAAPP, DESCBANCAAPP, TIPOELE, PECDESTFATEL}
            rowEntitaRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowEntitaRow)
            Return rowEntitaRow
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overrides Function Clone() As Global.System.Data.DataTable
            Dim cln As EntitaDataTable = CType(MyBase.Clone,EntitaDataTable)
            cln.InitVars
            Return cln
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New EntitaDataTable()
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub InitVars()
            Me.columnCODICE = MyBase.Columns("CODICE")
            Me.columnALIASCODICE = MyBase.Columns("ALIASCODICE")
            Me.columnTIPO = MyBase.Columns("TIPO")
            Me.columnELEMENTO = MyBase.Columns("ELEMENTO")
            Me.columnRAGIONE = MyBase.Columns("RAGIONE")
            Me.columnPARTITAIVA = MyBase.Columns("PARTITAIVA")
            Me.columnCODICEFISCALE = MyBase.Columns("CODICEFISCALE")
            Me.columnPERSONA = MyBase.Columns("PERSONA")
            Me.columnLINGUA = MyBase.Columns("LINGUA")
            Me.columnVALUTA = MyBase.Columns("VALUTA")
            Me.columnBARCODE = MyBase.Columns("BARCODE")
            Me.columnCATEGORIAAPPARTENENZA = MyBase.Columns("CATEGORIAAPPARTENENZA")
            Me.columnNAZIONE = MyBase.Columns("NAZIONE")
            Me.columnZONA = MyBase.Columns("ZONA")
            Me.columnCLIENTEFATTURAZIONE = MyBase.Columns("CLIENTEFATTURAZIONE")
            Me.columnCAPOZONA = MyBase.Columns("CAPOZONA")
            Me.columnAGENTE = MyBase.Columns("AGENTE")
            Me.columnASSOCIAZIONE = MyBase.Columns("ASSOCIAZIONE")
            Me.columnCONSORZIO = MyBase.Columns("CONSORZIO")
            Me.columnNEGOZIO = MyBase.Columns("NEGOZIO")
            Me.columnSIGLA = MyBase.Columns("SIGLA")
            Me.columnAREAMANAGER = MyBase.Columns("AREAMANAGER")
            Me.columnMODALITAPAGAMENTO = MyBase.Columns("MODALITAPAGAMENTO")
            Me.columnMODPAGDESC = MyBase.Columns("MODPAGDESC")
            Me.columnMODALITASPEDIZIONE = MyBase.Columns("MODALITASPEDIZIONE")
            Me.columnMODSPEDDESC = MyBase.Columns("MODSPEDDESC")
            Me.columnMODALITACONSEGNA = MyBase.Columns("MODALITACONSEGNA")
            Me.columnMODCONSDESC = MyBase.Columns("MODCONSDESC")
            Me.columnVETTOREPREDEFINITO = MyBase.Columns("VETTOREPREDEFINITO")
            Me.columnIBAN = MyBase.Columns("IBAN")
            Me.columnBANCA = MyBase.Columns("BANCA")
            Me.columnDESCBANCA = MyBase.Columns("DESCBANCA")
            Me.columnBANCAAPP = MyBase.Columns("BANCAAPP")
            Me.columnDESCBANCAAPP = MyBase.Columns("DESCBANCAAPP")
            Me.columnTIPOELE = MyBase.Columns("TIPOELE")
            Me.columnPECDESTFATEL = MyBase.Columns("PECDESTFATEL")
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Private Sub InitClass()
            Me.columnCODICE = New Global.System.Data.DataColumn("CODICE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCODICE)
            Me.columnALIASCODICE = New Global.System.Data.DataColumn("ALIASCODICE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnALIASCODICE)
            Me.columnTIPO = New Global.System.Data.DataColumn("TIPO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTIPO)
            Me.columnELEMENTO = New Global.System.Data.DataColumn("ELEMENTO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnELEMENTO)
            Me.columnRAGIONE = New Global.System.Data.DataColumn("RAGIONE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRAGIONE)
            Me.columnPARTITAIVA = New Global.System.Data.DataColumn("PARTITAIVA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPARTITAIVA)
            Me.columnCODICEFISCALE = New Global.System.Data.DataColumn("CODICEFISCALE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCODICEFISCALE)
            Me.columnPERSONA = New Global.System.Data.DataColumn("PERSONA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPERSONA)
            Me.columnLINGUA = New Global.System.Data.DataColumn("LINGUA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLINGUA)
            Me.columnVALUTA = New Global.System.Data.DataColumn("VALUTA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnVALUTA)
            Me.columnBARCODE = New Global.System.Data.DataColumn("BARCODE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnBARCODE)
            Me.columnCATEGORIAAPPARTENENZA = New Global.System.Data.DataColumn("CATEGORIAAPPARTENENZA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCATEGORIAAPPARTENENZA)
            Me.columnNAZIONE = New Global.System.Data.DataColumn("NAZIONE", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNAZIONE)
            Me.columnZONA = New Global.System.Data.DataColumn("ZONA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnZONA)
            Me.columnCLIENTEFATTURAZIONE = New Global.System.Data.DataColumn("CLIENTEFATTURAZIONE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCLIENTEFATTURAZIONE)
            Me.columnCAPOZONA = New Global.System.Data.DataColumn("CAPOZONA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCAPOZONA)
            Me.columnAGENTE = New Global.System.Data.DataColumn("AGENTE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAGENTE)
            Me.columnASSOCIAZIONE = New Global.System.Data.DataColumn("ASSOCIAZIONE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnASSOCIAZIONE)
            Me.columnCONSORZIO = New Global.System.Data.DataColumn("CONSORZIO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCONSORZIO)
            Me.columnNEGOZIO = New Global.System.Data.DataColumn("NEGOZIO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNEGOZIO)
            Me.columnSIGLA = New Global.System.Data.DataColumn("SIGLA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSIGLA)
            Me.columnAREAMANAGER = New Global.System.Data.DataColumn("AREAMANAGER", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAREAMANAGER)
            Me.columnMODALITAPAGAMENTO = New Global.System.Data.DataColumn("MODALITAPAGAMENTO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMODALITAPAGAMENTO)
            Me.columnMODPAGDESC = New Global.System.Data.DataColumn("MODPAGDESC", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMODPAGDESC)
            Me.columnMODALITASPEDIZIONE = New Global.System.Data.DataColumn("MODALITASPEDIZIONE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMODALITASPEDIZIONE)
            Me.columnMODSPEDDESC = New Global.System.Data.DataColumn("MODSPEDDESC", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMODSPEDDESC)
            Me.columnMODALITACONSEGNA = New Global.System.Data.DataColumn("MODALITACONSEGNA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMODALITACONSEGNA)
            Me.columnMODCONSDESC = New Global.System.Data.DataColumn("MODCONSDESC", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMODCONSDESC)
            Me.columnVETTOREPREDEFINITO = New Global.System.Data.DataColumn("VETTOREPREDEFINITO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnVETTOREPREDEFINITO)
            Me.columnIBAN = New Global.System.Data.DataColumn("IBAN", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnIBAN)
            Me.columnBANCA = New Global.System.Data.DataColumn("BANCA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnBANCA)
            Me.columnDESCBANCA = New Global.System.Data.DataColumn("DESCBANCA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDESCBANCA)
            Me.columnBANCAAPP = New Global.System.Data.DataColumn("BANCAAPP", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnBANCAAPP)
            Me.columnDESCBANCAAPP = New Global.System.Data.DataColumn("DESCBANCAAPP", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDESCBANCAAPP)
            Me.columnTIPOELE = New Global.System.Data.DataColumn("TIPOELE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTIPOELE)
            Me.columnPECDESTFATEL = New Global.System.Data.DataColumn("PECDESTFATEL", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPECDESTFATEL)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function NewEntitaRow() As EntitaRow
            Return CType(Me.NewRow,EntitaRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New EntitaRow(builder)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(EntitaRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            If (Not (Me.EntitaRowChangedEvent) Is Nothing) Then
                RaiseEvent EntitaRowChanged(Me, New EntitaRowChangeEvent(CType(e.Row,EntitaRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            If (Not (Me.EntitaRowChangingEvent) Is Nothing) Then
                RaiseEvent EntitaRowChanging(Me, New EntitaRowChangeEvent(CType(e.Row,EntitaRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            If (Not (Me.EntitaRowDeletedEvent) Is Nothing) Then
                RaiseEvent EntitaRowDeleted(Me, New EntitaRowChangeEvent(CType(e.Row,EntitaRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            If (Not (Me.EntitaRowDeletingEvent) Is Nothing) Then
                RaiseEvent EntitaRowDeleting(Me, New EntitaRowChangeEvent(CType(e.Row,EntitaRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub RemoveEntitaRow(ByVal row As EntitaRow)
            Me.Rows.Remove(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Shared Function GetTypedTableSchema(ByVal xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
            Dim type As Global.System.Xml.Schema.XmlSchemaComplexType = New Global.System.Xml.Schema.XmlSchemaComplexType()
            Dim sequence As Global.System.Xml.Schema.XmlSchemaSequence = New Global.System.Xml.Schema.XmlSchemaSequence()
            Dim ds As Anagrafiche = New Anagrafiche()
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
            attribute2.FixedValue = "EntitaDataTable"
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
    Partial Public Class AnagraficaAziendaDataTable
        Inherits Global.System.Data.TypedTableBase(Of AnagraficaAziendaRow)
        
        Private columnRAGIONESOCIALE As Global.System.Data.DataColumn
        
        Private columnRECAPITO1 As Global.System.Data.DataColumn
        
        Private columnRECAPITO2 As Global.System.Data.DataColumn
        
        Private columnRECAPITO3 As Global.System.Data.DataColumn
        
        Private columnTELEFONO1 As Global.System.Data.DataColumn
        
        Private columnTELEFONO2 As Global.System.Data.DataColumn
        
        Private columnTELEFONO3 As Global.System.Data.DataColumn
        
        Private columnTELEFONO4 As Global.System.Data.DataColumn
        
        Private columnTELEFONO5 As Global.System.Data.DataColumn
        
        Private columnMAIL1 As Global.System.Data.DataColumn
        
        Private columnMAIL2 As Global.System.Data.DataColumn
        
        Private columnMAIL3 As Global.System.Data.DataColumn
        
        Private columnMAIL4 As Global.System.Data.DataColumn
        
        Private columnMAIL5 As Global.System.Data.DataColumn
        
        Private columnWEB As Global.System.Data.DataColumn
        
        Private columnPARTITAIVA As Global.System.Data.DataColumn
        
        Private columnCODICEFISCALE As Global.System.Data.DataColumn
        
        Private columnCAPSOCIALE As Global.System.Data.DataColumn
        
        Private columnCCIAA As Global.System.Data.DataColumn
        
        Private columnREGISTROIMP As Global.System.Data.DataColumn
        
        Private columnREA As Global.System.Data.DataColumn
        
        Private columnNMECCANOGRAFICO As Global.System.Data.DataColumn
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub New()
            MyBase.New
            Me.TableName = "AnagraficaAzienda"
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
        Public ReadOnly Property RAGIONESOCIALEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRAGIONESOCIALE
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property RECAPITO1Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnRECAPITO1
            End Get
        End Property
        
    End Class
    
End Class
