Option Strict Off
Option Explicit On

Partial Public Class DDTTrasporto
    Inherits Global.System.Data.DataSet
    
    Partial Public Class _DDTTrasportoRow
        Inherits Global.System.Data.DataRow
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CHIAVEDDT() As Integer
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.CHIAVEDDTColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CHIAVEDDT' nella tabella ' DDTTrasporto' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.CHIAVEDDTColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property RAGIONESOCIALE() As String
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.RAGIONESOCIALEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'RAGIONESOCIALE' nella tabella ' DDTTrasporto' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.RAGIONESOCIALEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property RECAPITO1() As String
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.RECAPITO1Column),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'RECAPITO1' nella tabella ' DDTTrasporto' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.RECAPITO1Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property RECAPITO2() As String
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.RECAPITO2Column),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'RECAPITO2' nella tabella ' DDTTrasporto' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.RECAPITO2Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TELEFONO1() As String
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.TELEFONO1Column),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'TELEFONO1' nella tabella ' DDTTrasporto' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.TELEFONO1Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TELEFONO2() As String
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.TELEFONO2Column),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'TELEFONO2' nella tabella ' DDTTrasporto' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.TELEFONO2Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PARTITAIVA() As String
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.PARTITAIVAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'PARTITAIVA' nella tabella ' DDTTrasporto' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.PARTITAIVAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CODICEFISCALE() As String
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.CODICEFISCALEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CODICEFISCALE' nella tabella ' DDTTrasporto' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.CODICEFISCALEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NUMERODDT() As String
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.NUMERODDTColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'NUMERODDT' nella tabella ' DDTTrasporto' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.NUMERODDTColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DATADDT() As Integer
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.DATADDTColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DATADDT' nella tabella ' DDTTrasporto' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.DATADDTColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property RAGDEST() As String
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.RAGDESTColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'RAGDEST' nella tabella ' DDTTrasporto' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.RAGDESTColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PARTIVADEST() As String
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.PARTIVADESTColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'PARTIVADEST' nella tabella ' DDTTrasporto' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.PARTIVADESTColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CODFISCDEST() As String
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.CODFISCDESTColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CODFISCDEST' nella tabella ' DDTTrasporto' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.CODFISCDESTColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DESCCAUS() As String
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.DESCCAUSColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DESCCAUS' nella tabella ' DDTTrasporto' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.DESCCAUSColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DESCMODCONS() As String
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.DESCMODCONSColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DESCMODCONS' nella tabella ' DDTTrasporto' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.DESCMODCONSColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DESCMODSPED() As String
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.DESCMODSPEDColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DESCMODSPED' nella tabella ' DDTTrasporto' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.DESCMODSPEDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ASPETTOESTERIOREDEIBENI1() As String
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.ASPETTOESTERIOREDEIBENI1Column),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'ASPETTOESTERIOREDEIBENI1' nella tabella ' DDTTrasporto' è "& _ 
                            "DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.ASPETTOESTERIOREDEIBENI1Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ASPETTOESTERIOREDEIBENI2() As String
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.ASPETTOESTERIOREDEIBENI2Column),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'ASPETTOESTERIOREDEIBENI2' nella tabella ' DDTTrasporto' è "& _ 
                            "DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.ASPETTOESTERIOREDEIBENI2Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property COLLI() As Decimal
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.COLLIColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'COLLI' nella tabella ' DDTTrasporto' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.COLLIColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PESONETTO() As Decimal
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.PESONETTOColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'PESONETTO' nella tabella ' DDTTrasporto' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.PESONETTOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PESOLORDO() As Decimal
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.PESOLORDOColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'PESOLORDO' nella tabella ' DDTTrasporto' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.PESOLORDOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CODICEARTICOLO() As String
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.CODICEARTICOLOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CODICEARTICOLO' nella tabella ' DDTTrasporto' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.CODICEARTICOLOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DESCRIZIONEARTICOLO() As String
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.DESCRIZIONEARTICOLOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DESCRIZIONEARTICOLO' nella tabella ' DDTTrasporto' è DBNul"& _ 
                            "l.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.DESCRIZIONEARTICOLOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TIPORIGA() As Short
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.TIPORIGAColumn),Short)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'TIPORIGA' nella tabella ' DDTTrasporto' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.TIPORIGAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property UM() As String
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.UMColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'UM' nella tabella ' DDTTrasporto' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.UMColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property QUANTITA() As Decimal
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.QUANTITAColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'QUANTITA' nella tabella ' DDTTrasporto' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.QUANTITAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CCIAA() As String
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.CCIAAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CCIAA' nella tabella ' DDTTrasporto' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.CCIAAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CAPSOCIALE() As String
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.CAPSOCIALEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CAPSOCIALE' nella tabella ' DDTTrasporto' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.CAPSOCIALEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NOTARIGA() As String
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.NOTARIGAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'NOTARIGA' nella tabella ' DDTTrasporto' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.NOTARIGAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NOTATESTATA() As String
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.NOTATESTATAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'NOTATESTATA' nella tabella ' DDTTrasporto' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.NOTATESTATAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NOTAFONDO() As String
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.NOTAFONDOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'NOTAFONDO' nella tabella ' DDTTrasporto' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.NOTAFONDOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DATAORASPEDIZIONE() As Date
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.DATAORASPEDIZIONEColumn),Date)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DATAORASPEDIZIONE' nella tabella ' DDTTrasporto' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.DATAORASPEDIZIONEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CAUSALE() As String
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.CAUSALEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CAUSALE' nella tabella ' DDTTrasporto' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.CAUSALEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property MODALITACONSEGNA() As String
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.MODALITACONSEGNAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'MODALITACONSEGNA' nella tabella ' DDTTrasporto' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.MODALITACONSEGNAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property MODALITASPEDIZIONE() As String
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.MODALITASPEDIZIONEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'MODALITASPEDIZIONE' nella tabella ' DDTTrasporto' è DBNull"& _ 
                            ".", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.MODALITASPEDIZIONEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property INDIRIZZO() As String
            Get
                Try 
                    Return CType(Me(Me.table_DDTTrasporto.INDIRIZZOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'INDIRIZZO' nella tabella ' DDTTrasporto' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.table_DDTTrasporto.INDIRIZZOColumn) = value
            End Set
        End Property
        
    End Class
    
End Class
