Option Strict Off
Option Explicit On

Partial Public Class OrdiniVendita
    Inherits Global.System.Data.DataSet
    
    Partial Public Class OrdiniVenditaRow
        Inherits Global.System.Data.DataRow
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PIVACLIEFAT() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.PIVACLIEFATColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'PIVACLIEFAT' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.PIVACLIEFATColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property INDICLIEFAT() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.INDICLIEFATColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'INDICLIEFAT' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.INDICLIEFATColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CAPCLIEFAT() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.CAPCLIEFATColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CAPCLIEFAT' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.CAPCLIEFATColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property LOCCLIEFAT() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.LOCCLIEFATColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'LOCCLIEFAT' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.LOCCLIEFATColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PROVCLIEFAT() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.PROVCLIEFATColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'PROVCLIEFAT' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.PROVCLIEFATColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NAZCLIEFAT() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.NAZCLIEFATColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'NAZCLIEFAT' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.NAZCLIEFATColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property RAGCLIESPED() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.RAGCLIESPEDColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'RAGCLIESPED' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.RAGCLIESPEDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CODCLIESPED() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.CODCLIESPEDColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CODCLIESPED' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.CODCLIESPEDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PIVACLIESPED() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.PIVACLIESPEDColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'PIVACLIESPED' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.PIVACLIESPEDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CIVICOCLIESPED() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.CIVICOCLIESPEDColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CIVICOCLIESPED' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.CIVICOCLIESPEDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property INDICLIESPED() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.INDICLIESPEDColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'INDICLIESPED' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.INDICLIESPEDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CAPCLIESPED() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.CAPCLIESPEDColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CAPCLIESPED' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.CAPCLIESPEDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property LOCCLIESPED() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.LOCCLIESPEDColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'LOCCLIESPED' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.LOCCLIESPEDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PROVCLIESPED() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.PROVCLIESPEDColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'PROVCLIESPED' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.PROVCLIESPEDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NAZCLIESPED() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.NAZCLIESPEDColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'NAZCLIESPED' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.NAZCLIESPEDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NUMORD() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.NUMORDColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'NUMORD' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.NUMORDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DATORD() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.DATORDColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DATORD' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.DATORDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DESCMPAG() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.DESCMPAGColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DESCMPAG' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.DESCMPAGColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SCPAG() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.SCPAGColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'SCPAG' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.SCPAGColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DESCCAUSALE() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.DESCCAUSALEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DESCCAUSALE' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.DESCCAUSALEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DESCVALUTA() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.DESCVALUTAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DESCVALUTA' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.DESCVALUTAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DESCMCONS() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.DESCMCONSColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DESCMCONS' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.DESCMCONSColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DESCMSPED() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.DESCMSPEDColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DESCMSPED' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.DESCMSPEDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TESTATANOTE() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.TESTATANOTEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'TESTATANOTE' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.TESTATANOTEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property FONDONOTE() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.FONDONOTEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'FONDONOTE' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.FONDONOTEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property RIGHENOTE() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.RIGHENOTEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'RIGHENOTE' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.RIGHENOTEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property RIFCLIE() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.RIFCLIEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'RIFCLIE' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.RIFCLIEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CODART() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.CODARTColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CODART' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.CODARTColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DESCRIGHE() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.DESCRIGHEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DESCRIGHE' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.DESCRIGHEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DATACONS() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.DATACONSColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DATACONS' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.DATACONSColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property UM() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.UMColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'UM' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.UMColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property QTRIGHE() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.QTRIGHEColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'QTRIGHE' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.QTRIGHEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PREZZORIGHE() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.PREZZORIGHEColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'PREZZORIGHE' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.PREZZORIGHEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SCONTORIGHE1() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.SCONTORIGHE1Column),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'SCONTORIGHE1' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.SCONTORIGHE1Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SCONTORIGHE2() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.SCONTORIGHE2Column),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'SCONTORIGHE2' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.SCONTORIGHE2Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SCONTORIGHE3() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.SCONTORIGHE3Column),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'SCONTORIGHE3' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.SCONTORIGHE3Column) = value
            End Set
        End Property
        
    End Class
    
End Class
