Option Strict Off
Option Explicit On

Partial Public Class OrdiniVendita
    Inherits Global.System.Data.DataSet
    
    Partial Public Class OrdiniVenditaRow
        Inherits Global.System.Data.DataRow
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SCONTORIGHE4() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.SCONTORIGHE4Column),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'SCONTORIGHE4' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.SCONTORIGHE4Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SCONTORIGHE5() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.SCONTORIGHE5Column),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'SCONTORIGHE5' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.SCONTORIGHE5Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SCONTORIGHE6() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.SCONTORIGHE6Column),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'SCONTORIGHE6' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.SCONTORIGHE6Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SCONTORIGHE7() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.SCONTORIGHE7Column),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'SCONTORIGHE7' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.SCONTORIGHE7Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SCONTORIGHE8() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.SCONTORIGHE8Column),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'SCONTORIGHE8' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.SCONTORIGHE8Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SCONTORIGHE9() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.SCONTORIGHE9Column),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'SCONTORIGHE9' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.SCONTORIGHE9Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property SCONTONCRIGHE() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.SCONTONCRIGHEColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'SCONTONCRIGHE' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.SCONTONCRIGHEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property IMPORTORIGHE() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.IMPORTORIGHEColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'IMPORTORIGHE' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.IMPORTORIGHEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property VALORD() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.VALORDColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'VALORD' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.VALORDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property OMAGGIO() As Boolean
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.OMAGGIOColumn),Boolean)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'OMAGGIO' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.OMAGGIOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property IMPORTOCALC() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.IMPORTOCALCColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'IMPORTOCALC' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.IMPORTOCALCColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ALIQUOTA() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.ALIQUOTAColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'ALIQUOTA' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.ALIQUOTAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TOTORD() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.TOTORDColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'TOTORD' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.TOTORDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property USERCREAZIONE() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.USERCREAZIONEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'USERCREAZIONE' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.USERCREAZIONEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property VASCONTOPAG() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.VASCONTOPAGColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'VASCONTOPAG' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.VASCONTOPAGColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CHIAVEORDINE() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.CHIAVEORDINEColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CHIAVEORDINE' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.CHIAVEORDINEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CHIAVERIGA() As Integer
            Get
                Return CType(Me(Me.tableOrdiniVendita.CHIAVERIGAColumn),Integer)
            End Get
            Set
                Me(Me.tableOrdiniVendita.CHIAVERIGAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DATARIFCLIE() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.DATARIFCLIEColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DATARIFCLIE' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.DATARIFCLIEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CIVICOCLIEFAT() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.CIVICOCLIEFATColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CIVICOCLIEFAT' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.CIVICOCLIEFATColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property EAN13() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.EAN13Column),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'EAN13' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.EAN13Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ALTEZZA() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.ALTEZZAColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'ALTEZZA' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.ALTEZZAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property LUNGHEZZA() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.LUNGHEZZAColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'LUNGHEZZA' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.LUNGHEZZAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property LARGHEZZA() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.LARGHEZZAColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'LARGHEZZA' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.LARGHEZZAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DIMENSIONI() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.DIMENSIONIColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DIMENSIONI' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.DIMENSIONIColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property VOLUME() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.VOLUMEColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'VOLUME' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.VOLUMEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TIPORIGA() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.TIPORIGAColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'TIPORIGA' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.TIPORIGAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ORDINAMENTO() As Short
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.ORDINAMENTOColumn),Short)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'ORDINAMENTO' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.ORDINAMENTOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CODREFERENZA() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.CODREFERENZAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CODREFERENZA' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.CODREFERENZAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property IMPORTORIGHECLASSICHE() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.IMPORTORIGHECLASSICHEColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'IMPORTORIGHECLASSICHE' nella tabella 'OrdiniVendita' è D"& _ 
                            "BNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.IMPORTORIGHECLASSICHEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property IMPORTORIGHESETRASPORTO() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.IMPORTORIGHESETRASPORTOColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'IMPORTORIGHESETRASPORTO' nella tabella 'OrdiniVendita' è D"& _ 
                            "BNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.IMPORTORIGHESETRASPORTOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property AGENTE() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.AGENTEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'AGENTE' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.AGENTEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property AGENTEDESC() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.AGENTEDESCColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'AGENTEDESC' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.AGENTEDESCColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property GROUPRIFERIMENTICLIENTE() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.GROUPRIFERIMENTICLIENTEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'GROUPRIFERIMENTICLIENTE' nella tabella 'OrdiniVendita' è D"& _ 
                            "BNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.GROUPRIFERIMENTICLIENTEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property GROUPAGENTI() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.GROUPAGENTIColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'GROUPAGENTI' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.GROUPAGENTIColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property LINEATO() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.LINEATOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'LINEATO' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.LINEATOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CODMCONS() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdiniVendita.CODMCONSColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CODMCONS' nella tabella 'OrdiniVendita' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdiniVendita.CODMCONSColumn) = value
            End Set
        End Property
        
    End Class
    
End Class
