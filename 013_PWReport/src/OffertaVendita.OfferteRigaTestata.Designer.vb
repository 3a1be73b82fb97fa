Option Strict Off
Option Explicit On

Partial Public Class OffertaVendita
    Inherits Global.System.Data.DataSet
    
    Partial Public Class NoteRigaDataTable
        Inherits Global.System.Data.TypedTableBase(Of NoteRigaRow)
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Shared Function GetTypedTableSchema(ByVal xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
            Dim type As Global.System.Xml.Schema.XmlSchemaComplexType = New Global.System.Xml.Schema.XmlSchemaComplexType()
            Dim sequence As Global.System.Xml.Schema.XmlSchemaSequence = New Global.System.Xml.Schema.XmlSchemaSequence()
            Dim ds As OffertaVendita = New OffertaVendita()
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
            attribute2.FixedValue = "NoteRigaDataTable"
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
    Partial Public Class OfferteVenditaRow
        Inherits Global.System.Data.DataRow
        
        Private tableOfferteVendita As OfferteVenditaDataTable
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableOfferteVendita = CType(Me.Table,OfferteVenditaDataTable)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property RAGIONESOCIALE() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.RAGIONESOCIALEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'RAGIONESOCIALE' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.RAGIONESOCIALEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property RECAPITO1() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.RECAPITO1Column),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'RECAPITO1' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.RECAPITO1Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property RECAPITO2() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.RECAPITO2Column),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'RECAPITO2' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.RECAPITO2Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TELEFONO1() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.TELEFONO1Column),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'TELEFONO1' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.TELEFONO1Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TELEFONO2() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.TELEFONO2Column),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'TELEFONO2' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.TELEFONO2Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PARTITAIVA() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.PARTITAIVAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'PARTITAIVA' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.PARTITAIVAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CAPSOCIALE() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.CAPSOCIALEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CAPSOCIALE' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.CAPSOCIALEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CCIAA() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.CCIAAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CCIAA' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.CCIAAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property RAGCLIEFAT() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.RAGCLIEFATColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'RAGCLIEFAT' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.RAGCLIEFATColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CODCLIEFAT() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.CODCLIEFATColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CODCLIEFAT' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.CODCLIEFATColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PIVACLIEFAT() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.PIVACLIEFATColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'PIVACLIEFAT' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.PIVACLIEFATColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property INDICLIEFAT() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.INDICLIEFATColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'INDICLIEFAT' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.INDICLIEFATColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CAPCLIEFAT() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.CAPCLIEFATColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CAPCLIEFAT' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.CAPCLIEFATColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property LOCCLIEFAT() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.LOCCLIEFATColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'LOCCLIEFAT' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.LOCCLIEFATColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PROVCLIEFAT() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.PROVCLIEFATColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'PROVCLIEFAT' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.PROVCLIEFATColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NAZCLIEFAT() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.NAZCLIEFATColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'NAZCLIEFAT' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.NAZCLIEFATColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property RAGCLIESPED() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.RAGCLIESPEDColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'RAGCLIESPED' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.RAGCLIESPEDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CODCLIESPED() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.CODCLIESPEDColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CODCLIESPED' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.CODCLIESPEDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PIVACLIESPED() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.PIVACLIESPEDColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'PIVACLIESPED' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.PIVACLIESPEDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property INDICLIESPED() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.INDICLIESPEDColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'INDICLIESPED' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.INDICLIESPEDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CAPCLIESPED() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.CAPCLIESPEDColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CAPCLIESPED' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.CAPCLIESPEDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property LOCCLIESPED() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.LOCCLIESPEDColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'LOCCLIESPED' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.LOCCLIESPEDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PROVCLIESPED() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.PROVCLIESPEDColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'PROVCLIESPED' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.PROVCLIESPEDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NAZCLIESPED() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.NAZCLIESPEDColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'NAZCLIESPED' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.NAZCLIESPEDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NUMOff() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.NUMOffColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'NUMOFF' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.NUMOffColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DATOFF() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.DATOFFColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DATOFF' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.DATOFFColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DESCMPAG() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.DESCMPAGColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DESCMPAG' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.DESCMPAGColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DESCVALUTA() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.DESCVALUTAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DESCVALUTA' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.DESCVALUTAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DESCMCONS() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.DESCMCONSColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DESCMCONS' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.DESCMCONSColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DESCMSPED() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.DESCMSPEDColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DESCMSPED' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.DESCMSPEDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TESTATANOTE() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.TESTATANOTEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'TESTATANOTE' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.TESTATANOTEColumn) = value
            End Set
        End Property
        
    End Class
    
End Class
