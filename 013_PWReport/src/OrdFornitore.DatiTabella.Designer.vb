Option Strict Off
Option Explicit On

Partial Public Class OrdFornitore
    Inherits Global.System.Data.DataSet
    
    Partial Public Class DatiDataTable
        Inherits Global.System.Data.TypedTableBase(Of DatiRow)
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Private Sub InitClass()
            Me.columnNUMEROORDINE = New Global.System.Data.DataColumn("NUMEROORDINE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNUMEROORDINE)
            Me.columnDATAORDINE = New Global.System.Data.DataColumn("DATAORDINE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDATAORDINE)
            Me.columnMODALITACONSEGNA = New Global.System.Data.DataColumn("MODALITACONSEGNA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMODALITACONSEGNA)
            Me.columnMODALITASPEDIZIONE = New Global.System.Data.DataColumn("MODALITASPEDIZIONE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMODALITASPEDIZIONE)
            Me.columnMODALITAPAGAMENTO = New Global.System.Data.DataColumn("MODALITAPAGAMENTO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMODALITAPAGAMENTO)
            Me.columnCODICEFISCALE = New Global.System.Data.DataColumn("CODICEFISCALE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCODICEFISCALE)
            Me.columnPARTITAIVA = New Global.System.Data.DataColumn("PARTITAIVA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPARTITAIVA)
            Me.columnVETTORE = New Global.System.Data.DataColumn("VETTORE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnVETTORE)
            Me.columnTOTALEORDINE = New Global.System.Data.DataColumn("TOTALEORDINE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTOTALEORDINE)
            Me.columnINDIRIZZOPARTENZARAGIONE = New Global.System.Data.DataColumn("INDIRIZZOPARTENZARAGIONE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnINDIRIZZOPARTENZARAGIONE)
            Me.columnINDIRIZZOPARTENZA = New Global.System.Data.DataColumn("INDIRIZZOPARTENZA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnINDIRIZZOPARTENZA)
            Me.columnINDIRIZZOPARTENZACAP = New Global.System.Data.DataColumn("INDIRIZZOPARTENZACAP", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnINDIRIZZOPARTENZACAP)
            Me.columnINDIRIZZOPARTENZALOCALITA = New Global.System.Data.DataColumn("INDIRIZZOPARTENZALOCALITA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnINDIRIZZOPARTENZALOCALITA)
            Me.columnINDIRIZZOPARTENZAPROVINCIA = New Global.System.Data.DataColumn("INDIRIZZOPARTENZAPROVINCIA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnINDIRIZZOPARTENZAPROVINCIA)
            Me.columnINDIRIZZOPARTENZANAZIONE = New Global.System.Data.DataColumn("INDIRIZZOPARTENZANAZIONE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnINDIRIZZOPARTENZANAZIONE)
            Me.columnINDIRIZZOCONSEGNARAGIONE = New Global.System.Data.DataColumn("INDIRIZZOCONSEGNARAGIONE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnINDIRIZZOCONSEGNARAGIONE)
            Me.columnINDIRIZZOCONSEGNA = New Global.System.Data.DataColumn("INDIRIZZOCONSEGNA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnINDIRIZZOCONSEGNA)
            Me.columnINDIRIZZOCONSEGNACAP = New Global.System.Data.DataColumn("INDIRIZZOCONSEGNACAP", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnINDIRIZZOCONSEGNACAP)
            Me.columnINDIRIZZOCONSEGNALOCALITA = New Global.System.Data.DataColumn("INDIRIZZOCONSEGNALOCALITA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnINDIRIZZOCONSEGNALOCALITA)
            Me.columnINDIRIZZOCONSEGNAPROVINCIA = New Global.System.Data.DataColumn("INDIRIZZOCONSEGNAPROVINCIA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnINDIRIZZOCONSEGNAPROVINCIA)
            Me.columnINDIRIZZOCONSEGNANAZIONE = New Global.System.Data.DataColumn("INDIRIZZOCONSEGNANAZIONE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnINDIRIZZOCONSEGNANAZIONE)
            Me.columnCODICEPRODOTTO = New Global.System.Data.DataColumn("CODICEPRODOTTO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCODICEPRODOTTO)
            Me.columnDESCPRODOTTO = New Global.System.Data.DataColumn("DESCPRODOTTO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDESCPRODOTTO)
            Me.columnUM = New Global.System.Data.DataColumn("UM", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnUM)
            Me.columnQUANTITA = New Global.System.Data.DataColumn("QUANTITA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnQUANTITA)
            Me.columnPREZZO = New Global.System.Data.DataColumn("PREZZO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPREZZO)
            Me.columnSCONTI = New Global.System.Data.DataColumn("SCONTI", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSCONTI)
            Me.columnDATACONSEGNARICHIESTA = New Global.System.Data.DataColumn("DATACONSEGNARICHIESTA", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDATACONSEGNARICHIESTA)
            Me.columnRIFERIMENTI = New Global.System.Data.DataColumn("RIFERIMENTI", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRIFERIMENTI)
            Me.columnDATARIFERIMENTI = New Global.System.Data.DataColumn("DATARIFERIMENTI", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDATARIFERIMENTI)
            Me.columnNOTARIGA = New Global.System.Data.DataColumn("NOTARIGA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNOTARIGA)
            Me.columnRAGIONESOCIALE = New Global.System.Data.DataColumn("RAGIONESOCIALE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRAGIONESOCIALE)
            Me.columnRECAPITO1 = New Global.System.Data.DataColumn("RECAPITO1", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRECAPITO1)
            Me.columnRECAPITO2 = New Global.System.Data.DataColumn("RECAPITO2", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRECAPITO2)
            Me.columnTELEFONO1 = New Global.System.Data.DataColumn("TELEFONO1", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTELEFONO1)
            Me.columnFAX = New Global.System.Data.DataColumn("FAX", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFAX)
            Me.columnPARTITAIVAAZIENDA = New Global.System.Data.DataColumn("PARTITAIVAAZIENDA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPARTITAIVAAZIENDA)
            Me.columnCAPSOCIALE = New Global.System.Data.DataColumn("CAPSOCIALE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCAPSOCIALE)
            Me.columnCCIAA = New Global.System.Data.DataColumn("CCIAA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCCIAA)
            Me.columnVALUTA = New Global.System.Data.DataColumn("VALUTA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnVALUTA)
            Me.columnCODICECOMMESSA = New Global.System.Data.DataColumn("CODICECOMMESSA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCODICECOMMESSA)
            Me.columnCAUSALE = New Global.System.Data.DataColumn("CAUSALE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCAUSALE)
            Me.columnTESTATANOTE = New Global.System.Data.DataColumn("TESTATANOTE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTESTATANOTE)
            Me.columnFONDONOTE = New Global.System.Data.DataColumn("FONDONOTE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFONDONOTE)
            Me.columnCODCOMM = New Global.System.Data.DataColumn("CODCOMM", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCODCOMM)
            Me.columnINDIRIZZOPARTENZACIVICO = New Global.System.Data.DataColumn("INDIRIZZOPARTENZACIVICO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnINDIRIZZOPARTENZACIVICO)
            Me.columnCODINDIRIZZOPARTENZA = New Global.System.Data.DataColumn("CODINDIRIZZOPARTENZA", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCODINDIRIZZOPARTENZA)
            Me.columnINDALTERNATIVOELEMENTO = New Global.System.Data.DataColumn("INDALTERNATIVOELEMENTO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnINDALTERNATIVOELEMENTO)
            Me.columnINDIALTERNATIVOELEMRAGIONE = New Global.System.Data.DataColumn("INDIALTERNATIVOELEMRAGIONE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnINDIALTERNATIVOELEMRAGIONE)
            Me.columnCODINDIRIZZOALTERNATIVO = New Global.System.Data.DataColumn("CODINDIRIZZOALTERNATIVO", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCODINDIRIZZOALTERNATIVO)
            Me.columnDESCAZIENDA = New Global.System.Data.DataColumn("DESCAZIENDA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDESCAZIENDA)
            Me.columnCAPAZIENDA = New Global.System.Data.DataColumn("CAPAZIENDA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCAPAZIENDA)
            Me.columnCITTAAZIENDA = New Global.System.Data.DataColumn("CITTAAZIENDA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCITTAAZIENDA)
            Me.columnNAZAZIENDA = New Global.System.Data.DataColumn("NAZAZIENDA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNAZAZIENDA)
            Me.columnINDAZIENDA = New Global.System.Data.DataColumn("INDAZIENDA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnINDAZIENDA)
            Me.columnCODESENZIVA = New Global.System.Data.DataColumn("CODESENZIVA", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCODESENZIVA)
            Me.columnNOTAESENZIVA = New Global.System.Data.DataColumn("NOTAESENZIVA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNOTAESENZIVA)
            Me.columnTIPORIGA = New Global.System.Data.DataColumn("TIPORIGA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTIPORIGA)
            Me.columnREFPROD = New Global.System.Data.DataColumn("REFPROD", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnREFPROD)
            Me.columnPREZZODADEFINIRE = New Global.System.Data.DataColumn("PREZZODADEFINIRE", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPREZZODADEFINIRE)
            Me.columnSCONTI2 = New Global.System.Data.DataColumn("SCONTI2", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSCONTI2)
            Me.columnSCONTI3 = New Global.System.Data.DataColumn("SCONTI3", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSCONTI3)
            Me.columnPRZSCONT = New Global.System.Data.DataColumn("PRZSCONT", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPRZSCONT)
            Me.columnCODICEREFERENZA = New Global.System.Data.DataColumn("CODICEREFERENZA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCODICEREFERENZA)
            Me.columnREFERENZADESCRIZIONE = New Global.System.Data.DataColumn("REFERENZADESCRIZIONE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnREFERENZADESCRIZIONE)
            Me.columnREFERENZAUM = New Global.System.Data.DataColumn("REFERENZAUM", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnREFERENZAUM)
            Me.columnREFERENZAQUANTITA = New Global.System.Data.DataColumn("REFERENZAQUANTITA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnREFERENZAQUANTITA)
            Me.columnSCONTI4 = New Global.System.Data.DataColumn("SCONTI4", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSCONTI4)
            Me.columnSCONTI5 = New Global.System.Data.DataColumn("SCONTI5", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSCONTI5)
            Me.columnSCONTI6 = New Global.System.Data.DataColumn("SCONTI6", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSCONTI6)
            Me.columnSCONTI7 = New Global.System.Data.DataColumn("SCONTI7", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSCONTI7)
            Me.columnSCONTI8 = New Global.System.Data.DataColumn("SCONTI8", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSCONTI8)
            Me.columnSCONTI9 = New Global.System.Data.DataColumn("SCONTI9", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSCONTI9)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function NewDatiRow() As DatiRow
            Return CType(Me.NewRow,DatiRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New DatiRow(builder)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(DatiRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            If (Not (Me.DatiRowChangedEvent) Is Nothing) Then
                RaiseEvent DatiRowChanged(Me, New DatiRowChangeEvent(CType(e.Row,DatiRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            If (Not (Me.DatiRowChangingEvent) Is Nothing) Then
                RaiseEvent DatiRowChanging(Me, New DatiRowChangeEvent(CType(e.Row,DatiRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            If (Not (Me.DatiRowDeletedEvent) Is Nothing) Then
                RaiseEvent DatiRowDeleted(Me, New DatiRowChangeEvent(CType(e.Row,DatiRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            If (Not (Me.DatiRowDeletingEvent) Is Nothing) Then
                RaiseEvent DatiRowDeleting(Me, New DatiRowChangeEvent(CType(e.Row,DatiRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub RemoveDatiRow(ByVal row As DatiRow)
            Me.Rows.Remove(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Shared Function GetTypedTableSchema(ByVal xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
            Dim type As Global.System.Xml.Schema.XmlSchemaComplexType = New Global.System.Xml.Schema.XmlSchemaComplexType()
            Dim sequence As Global.System.Xml.Schema.XmlSchemaSequence = New Global.System.Xml.Schema.XmlSchemaSequence()
            Dim ds As OrdFornitore = New OrdFornitore()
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
            attribute2.FixedValue = "DatiDataTable"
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
        
        Private Sub DatiDataTable_DatiRowChanging(ByVal sender As Object, ByVal e As DatiRowChangeEvent)
        End Sub
    End Class
    
    '''<summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    Partial Public Class DatiRow
        Inherits Global.System.Data.DataRow
        
        Private tableDati As DatiDataTable
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableDati = CType(Me.Table,DatiDataTable)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NUMEROORDINE() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.NUMEROORDINEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'NUMEROORDINE' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.NUMEROORDINEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DATAORDINE() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.DATAORDINEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DATAORDINE' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.DATAORDINEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property MODALITACONSEGNA() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.MODALITACONSEGNAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'MODALITACONSEGNA' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.MODALITACONSEGNAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property MODALITASPEDIZIONE() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.MODALITASPEDIZIONEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'MODALITASPEDIZIONE' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.MODALITASPEDIZIONEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property MODALITAPAGAMENTO() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.MODALITAPAGAMENTOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'MODALITAPAGAMENTO' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.MODALITAPAGAMENTOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CODICEFISCALE() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.CODICEFISCALEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CODICEFISCALE' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.CODICEFISCALEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PARTITAIVA() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.PARTITAIVAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'PARTITAIVA' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.PARTITAIVAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property VETTORE() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.VETTOREColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'VETTORE' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.VETTOREColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TOTALEORDINE() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.TOTALEORDINEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'TOTALEORDINE' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.TOTALEORDINEColumn) = value
            End Set
        End Property
        
    End Class
    
End Class
