Partial Public Class FattureProforma
    Inherits Global.System.Data.DataSet
    
    Partial Public Class DatiDataTable
        Inherits Global.System.Data.TypedTableBase(Of DatiRow)
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Shared Function GetTypedTableSchema(ByVal xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
            Dim type As Global.System.Xml.Schema.XmlSchemaComplexType = New Global.System.Xml.Schema.XmlSchemaComplexType()
            Dim sequence As Global.System.Xml.Schema.XmlSchemaSequence = New Global.System.Xml.Schema.XmlSchemaSequence()
            Dim ds As FattureProforma = New FattureProforma()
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
        Public Property RAGIONESOCIALE() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.RAGIONESOCIALEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'RAGIONESOCIALE' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.RAGIONESOCIALEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property RECAPITO1() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.RECAPITO1Column),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'RECAPITO1' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.RECAPITO1Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property RECAPITO2() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.RECAPITO2Column),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'RECAPITO2' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.RECAPITO2Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TELEFONO1() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.TELEFONO1Column),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'TELEFONO1' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.TELEFONO1Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property FAX() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.FAXColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'FAX' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.FAXColumn) = value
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
        Public Property CAPSOCIALE() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.CAPSOCIALEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CAPSOCIALE' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.CAPSOCIALEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CCIAA() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.CCIAAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CCIAA' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.CCIAAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DITTA() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.DITTAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DITTA' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.DITTAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property RAGCLIEFATT() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.RAGCLIEFATTColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'RAGCLIEFATT' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.RAGCLIEFATTColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property INDIRIZZOFATT() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.INDIRIZZOFATTColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'INDIRIZZOFATT' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.INDIRIZZOFATTColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CIVICOFATT() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.CIVICOFATTColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CIVICOFATT' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.CIVICOFATTColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property LOCALITAFATT() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.LOCALITAFATTColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'LOCALITAFATT' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.LOCALITAFATTColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PROVINCIAFATT() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.PROVINCIAFATTColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'PROVINCIAFATT' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.PROVINCIAFATTColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CAPFAT() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.CAPFATColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CAPFAT' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.CAPFATColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NUMEROFATTURA() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.NUMEROFATTURAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'NUMEROFATTURA' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.NUMEROFATTURAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DATAFATTURA() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableDati.DATAFATTURAColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DATAFATTURA' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.DATAFATTURAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CLIENTEFATTURAZIONE() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.CLIENTEFATTURAZIONEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CLIENTEFATTURAZIONE' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.CLIENTEFATTURAZIONEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PARTITAIVAFATT() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.PARTITAIVAFATTColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'PARTITAIVAFATT' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.PARTITAIVAFATTColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property VALUTA() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.VALUTAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'VALUTA' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.VALUTAColumn) = value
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
        Public Property MODCONSDESC() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.MODCONSDESCColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'MODCONSDESC' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.MODCONSDESCColumn) = value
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
        Public Property MODPAGDESC() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.MODPAGDESCColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'MODPAGDESC' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.MODPAGDESCColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property AGENTE() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.AGENTEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'AGENTE' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.AGENTEColumn) = value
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
        Public Property MODSPEDDESC() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.MODSPEDDESCColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'MODSPEDDESC' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.MODSPEDDESCColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property BANCAAPPOGGIO() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.BANCAAPPOGGIOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'BANCAAPPOGGIO' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.BANCAAPPOGGIOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property BANCACLIENTE() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.BANCACLIENTEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'BANCACLIENTE' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.BANCACLIENTEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DESCBANCACLIENTE() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.DESCBANCACLIENTEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DESCBANCACLIENTE' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.DESCBANCACLIENTEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DESCBANCAAPPOGGIO() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.DESCBANCAAPPOGGIOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DESCBANCAAPPOGGIO' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.DESCBANCAAPPOGGIOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NOTATESTATA() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.NOTATESTATAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'NOTATESTATA' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.NOTATESTATAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DESCRIZIONEARTICOLO() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.DESCRIZIONEARTICOLOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DESCRIZIONEARTICOLO' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.DESCRIZIONEARTICOLOColumn) = value
            End Set
        End Property
        
    End Class
    
End Class
