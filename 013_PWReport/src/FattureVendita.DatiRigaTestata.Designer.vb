Option Strict Off
Option Explicit On

Partial Public Class FattureVendita
    Inherits Global.System.Data.DataSet
    
    Partial Public Class DatiRow
        Inherits Global.System.Data.DataRow
        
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
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property UM() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.UMColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'UM' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.UMColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property QUANTITA() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableDati.QUANTITAColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'QUANTITA' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.QUANTITAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property UMVEN() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.UMVENColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'UMVEN' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.UMVENColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property QTAVEN() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableDati.QTAVENColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'QTAVEN' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.QTAVENColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PRZVEN() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableDati.PRZVENColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'PRZVEN' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.PRZVENColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SCONTO1() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableDati.SCONTO1Column),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'SCONTO1' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.SCONTO1Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property VATOT() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableDati.VATOTColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'VATOT' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.VATOTColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CODICEIVA() As String
            Get
                Try 
                    Return CType(Me(Me.tableDati.CODICEIVAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CODICEIVA' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.CODICEIVAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ESENTECONAI() As Boolean
            Get
                Try 
                    Return CType(Me(Me.tableDati.ESENTECONAIColumn),Boolean)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'ESENTECONAI' nella tabella 'Dati' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDati.ESENTECONAIColumn) = value
            End Set
        End Property
        
    End Class
    
End Class
