Option Strict Off
Option Explicit On

Partial Public Class OffertaVendita
    Inherits Global.System.Data.DataSet
    
    Partial Public Class OfferteVenditaRow
        Inherits Global.System.Data.DataRow
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property FONDONOTE() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.FONDONOTEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'FONDONOTE' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.FONDONOTEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property RIGHENOTE() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.RIGHENOTEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'RIGHENOTE' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.RIGHENOTEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CODART() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.CODARTColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CODART' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.CODARTColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DESCRIGHE() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.DESCRIGHEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DESCRIGHE' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.DESCRIGHEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property UM() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.UMColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'UM' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.UMColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property QTRIGHE() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.QTRIGHEColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'QTRIGHE' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.QTRIGHEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PREZZORIGHE() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.PREZZORIGHEColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'PREZZORIGHE' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.PREZZORIGHEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SCONTORIGHE1() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.SCONTORIGHE1Column),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'SCONTORIGHE1' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.SCONTORIGHE1Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SCONTORIGHE2() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.SCONTORIGHE2Column),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'SCONTORIGHE2' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.SCONTORIGHE2Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SCONTORIGHE3() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.SCONTORIGHE3Column),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'SCONTORIGHE3' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.SCONTORIGHE3Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SCONTORIGHE4() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.SCONTORIGHE4Column),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'SCONTORIGHE4' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.SCONTORIGHE4Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SCONTORIGHE5() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.SCONTORIGHE5Column),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'SCONTORIGHE5' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.SCONTORIGHE5Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SCONTORIGHE6() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.SCONTORIGHE6Column),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'SCONTORIGHE6' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.SCONTORIGHE6Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SCONTORIGHE7() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.SCONTORIGHE7Column),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'SCONTORIGHE7' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.SCONTORIGHE7Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SCONTORIGHE8() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.SCONTORIGHE8Column),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'SCONTORIGHE8' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.SCONTORIGHE8Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SCONTORIGHE9() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.SCONTORIGHE9Column),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'SCONTORIGHE9' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.SCONTORIGHE9Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SCONTONCRIGHE() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.SCONTONCRIGHEColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'SCONTONCRIGHE' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.SCONTONCRIGHEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property IMPORTORIGHE() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.IMPORTORIGHEColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'IMPORTORIGHE' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.IMPORTORIGHEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property VALOFF() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.VALOFFColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'VALOFF' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.VALOFFColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TOTOFF() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.TOTOFFColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'TOTOFF' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.TOTOFFColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property USERCREAZIONE() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.USERCREAZIONEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'USERCREAZIONE' nella tabella 'OfferteVendita' è DBNull"& _ 
                            ".", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.USERCREAZIONEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property VASCONTOPAG() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.VASCONTOPAGColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'VASCONTOPAG' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.VASCONTOPAGColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CHIAVEOFFERTA() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.CHIAVEOFFERTAColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CHIAVEOFFERTA' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.CHIAVEOFFERTAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CHIAVERIGA() As Integer
            Get
                Return CType(Me(Me.tableOfferteVendita.CHIAVERIGAColumn),Integer)
            End Get
            Set
                Me(Me.tableOfferteVendita.CHIAVERIGAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DATARIFCLIE() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.DATARIFCLIEColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DATARIFCLIE' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.DATARIFCLIEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property REVOFF() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.REVOFFColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'REVOFF' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.REVOFFColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property IMBOFF() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.IMBOFFColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'IMBOFF' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.IMBOFFColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SCARTOOFF() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.SCARTOOFFColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'SCARTOOFF' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.SCARTOOFFColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TEMPOFF() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.TEMPOFFColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'TEMPOFF' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.TEMPOFFColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property OGGOFF() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.OGGOFFColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'OGGOFF' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.OGGOFFColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CLIEOFF() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.CLIEOFFColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CLIEOFF' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.CLIEOFFColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property VETOFF() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.VETOFFColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'VETOFF' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.VETOFFColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property RIFCLIE() As String
            Get
                Try 
                    Return CType(Me(Me.tableOfferteVendita.RIFCLIEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'RIFCLIE' nella tabella 'OfferteVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOfferteVendita.RIFCLIEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsRAGIONESOCIALENull() As Boolean
            Return Me.IsNull(Me.tableOfferteVendita.RAGIONESOCIALEColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetRAGIONESOCIALENull()
            Me(Me.tableOfferteVendita.RAGIONESOCIALEColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsRECAPITO1Null() As Boolean
            Return Me.IsNull(Me.tableOfferteVendita.RECAPITO1Column)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetRECAPITO1Null()
            Me(Me.tableOfferteVendita.RECAPITO1Column) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsRECAPITO2Null() As Boolean
            Return Me.IsNull(Me.tableOfferteVendita.RECAPITO2Column)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetRECAPITO2Null()
            Me(Me.tableOfferteVendita.RECAPITO2Column) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsTELEFONO1Null() As Boolean
            Return Me.IsNull(Me.tableOfferteVendita.TELEFONO1Column)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetTELEFONO1Null()
            Me(Me.tableOfferteVendita.TELEFONO1Column) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsTELEFONO2Null() As Boolean
            Return Me.IsNull(Me.tableOfferteVendita.TELEFONO2Column)
        End Function
        
    End Class
    
End Class
