Option Strict Off
Option Explicit On

Partial Public Class Anagrafiche
    Inherits Global.System.Data.DataSet
    
    Partial Public Class EntitaRow
        Inherits Global.System.Data.DataRow
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ALIASCODICE() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.ALIASCODICEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'ALIASCODICE' nella tabella 'Entita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.ALIASCODICEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TIPO() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.TIPOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'TIPO' nella tabella 'Entita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.TIPOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ELEMENTO() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.ELEMENTOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'ELEMENTO' nella tabella 'Entita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.ELEMENTOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property RAGIONE() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.RAGIONEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'RAGIONE' nella tabella 'Entita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.RAGIONEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PARTITAIVA() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.PARTITAIVAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'PARTITAIVA' nella tabella 'Entita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.PARTITAIVAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CODICEFISCALE() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.CODICEFISCALEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CODICEFISCALE' nella tabella 'Entita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.CODICEFISCALEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PERSONA() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.PERSONAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'PERSONA' nella tabella 'Entita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.PERSONAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property LINGUA() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.LINGUAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'LINGUA' nella tabella 'Entita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.LINGUAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property VALUTA() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.VALUTAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'VALUTA' nella tabella 'Entita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.VALUTAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property BARCODE() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.BARCODEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'BARCODE' nella tabella 'Entita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.BARCODEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CATEGORIAAPPARTENENZA() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.CATEGORIAAPPARTENENZAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CATEGORIAAPPARTENENZA' nella tabella 'Entita' è DBNu"& _ 
                            "ll.", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.CATEGORIAAPPARTENENZAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NAZIONE() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableEntita.NAZIONEColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'NAZIONE' nella tabella 'Entita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.NAZIONEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ZONA() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.ZONAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'ZONA' nella tabella 'Entita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.ZONAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CLIENTEFATTURAZIONE() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.CLIENTEFATTURAZIONEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CLIENTEFATTURAZIONE' nella tabella 'Entita' è DBNull"& _ 
                            ".", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.CLIENTEFATTURAZIONEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CAPOZONA() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.CAPOZONAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CAPOZONA' nella tabella 'Entita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.CAPOZONAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property AGENTE() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.AGENTEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'AGENTE' nella tabella 'Entita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.AGENTEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ASSOCIAZIONE() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.ASSOCIAZIONEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'ASSOCIAZIONE' nella tabella 'Entita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.ASSOCIAZIONEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CONSORZIO() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.CONSORZIOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CONSORZIO' nella tabella 'Entita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.CONSORZIOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NEGOZIO() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.NEGOZIOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'NEGOZIO' nella tabella 'Entita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.NEGOZIOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SIGLA() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.SIGLAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'SIGLA' nella tabella 'Entita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.SIGLAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property AREAMANAGER() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.AREAMANAGERColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'AREAMANAGER' nella tabella 'Entita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.AREAMANAGERColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property MODALITAPAGAMENTO() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.MODALITAPAGAMENTOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'MODALITAPAGAMENTO' nella tabella 'Entita' è DBNull."& _ 
                            "", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.MODALITAPAGAMENTOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property MODPAGDESC() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.MODPAGDESCColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'MODPAGDESC' nella tabella 'Entita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.MODPAGDESCColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property MODALITASPEDIZIONE() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.MODALITASPEDIZIONEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'MODALITASPEDIZIONE' nella tabella 'Entita' è DBNull."& _ 
                            "", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.MODALITASPEDIZIONEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property MODSPEDDESC() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.MODSPEDDESCColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'MODSPEDDESC' nella tabella 'Entita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.MODSPEDDESCColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property MODALITACONSEGNA() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.MODALITACONSEGNAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'MODALITACONSEGNA' nella tabella 'Entita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.MODALITACONSEGNAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property MODCONSDESC() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.MODCONSDESCColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'MODCONSDESC' nella tabella 'Entita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.MODCONSDESCColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property VETTOREPREDEFINITO() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.VETTOREPREDEFINITOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'VETTOREPREDEFINITO' nella tabella 'Entita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.VETTOREPREDEFINITOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property IBAN() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.IBANColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'IBAN' nella tabella 'Entita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.IBANColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property BANCA() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.BANCAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'BANCA' nella tabella 'Entita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.BANCAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DESCBANCA() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.DESCBANCAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DESCBANCA' nella tabella 'Entita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.DESCBANCAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property BANCAAPP() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.BANCAAPPColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'BANCAAPP' nella tabella 'Entita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.BANCAAPPColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DESCBANCAAPP() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.DESCBANCAAPPColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DESCBANCAAPP' nella tabella 'Entita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.DESCBANCAAPPColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TIPOELE() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.TIPOELEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'TIPOELE' nella tabella 'Entita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.TIPOELEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PECDESTFATEL() As String
            Get
                Try 
                    Return CType(Me(Me.tableEntita.PECDESTFATELColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'PECDESTFATEL' nella tabella 'Entita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableEntita.PECDESTFATELColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsCODICENull() As Boolean
            Return Me.IsNull(Me.tableEntita.CODICEColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetCODICENull()
            Me(Me.tableEntita.CODICEColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsALIASCODICENull() As Boolean
            Return Me.IsNull(Me.tableEntita.ALIASCODICEColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetALIASCODICENull()
            Me(Me.tableEntita.ALIASCODICEColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsTIPONull() As Boolean
            Return Me.IsNull(Me.tableEntita.TIPOColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetTIPONull()
            Me(Me.tableEntita.TIPOColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsELEMENTONull() As Boolean
            Return Me.IsNull(Me.tableEntita.ELEMENTOColumn)
        End Function
        
    End Class
    
End Class
