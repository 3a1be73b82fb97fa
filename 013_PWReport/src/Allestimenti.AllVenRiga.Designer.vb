Option Strict Off
Option Explicit On

Partial Public Class Allestimenti
    Inherits Global.System.Data.DataSet
    
    Partial Public Class AllVenRow
        Inherits Global.System.Data.DataRow
        
        Private tableAllVen As AllVenDataTable
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ASPETTOESTERIOREDEIBENI1() As String
            Get
                Return CType(Me(Me.tableAllVen.ASPETTOESTERIOREDEIBENI1Column),String)
            End Get
            Set
                Me(Me.tableAllVen.ASPETTOESTERIOREDEIBENI1Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ASPETTOESTERIOREDEIBENI2() As String
            Get
                Return CType(Me(Me.tableAllVen.ASPETTOESTERIOREDEIBENI2Column),String)
            End Get
            Set
                Me(Me.tableAllVen.ASPETTOESTERIOREDEIBENI2Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property COLLI() As Integer
            Get
                Return CType(Me(Me.tableAllVen.COLLIColumn),Integer)
            End Get
            Set
                Me(Me.tableAllVen.COLLIColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PESONETTO() As Decimal
            Get
                Return CType(Me(Me.tableAllVen.PESONETTOColumn),Decimal)
            End Get
            Set
                Me(Me.tableAllVen.PESONETTOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PESOLORDO() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableAllVen.PESOLORDOColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna '" & _
                            "PESOLORDO" & _
                            "' nella tabella '" & _
                            "AllVen" & _
                            "' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAllVen.PESOLORDOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DATAORASPEDIZIONE() As Date
            Get
                Try 
                    Return CType(Me(Me.tableAllVen.DATAORASPEDIZIONEColumn),Date)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna '" & _
                            "DATAORASPEDIZIONE" & _
                            "' nella tabella '" & _
                            "AllVen" & _
                            "' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAllVen.DATAORASPEDIZIONEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CHIAVE() As Integer
            Get
                Return CType(Me(Me.tableAllVen.CHIAVEColumn),Integer)
            End Get
            Set
                Me(Me.tableAllVen.CHIAVEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property ORDINAMENTO() As Integer
            Get
                Return CType(Me(Me.tableAllVen.ORDINAMENTOColumn),Integer)
            End Get
            Set
                Me(Me.tableAllVen.ORDINAMENTOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CODICEARTICOLO() As String
            Get
                Return CType(Me(Me.tableAllVen.CODICEARTICOLOColumn),String)
            End Get
            Set
                Me(Me.tableAllVen.CODICEARTICOLOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DESCRIZIONEARTICOLO() As String
            Get
                Return CType(Me(Me.tableAllVen.DESCRIZIONEARTICOLOColumn),String)
            End Get
            Set
                Me(Me.tableAllVen.DESCRIZIONEARTICOLOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TIPORIGA() As String
            Get
                Return CType(Me(Me.tableAllVen.TIPORIGAColumn),String)
            End Get
            Set
                Me(Me.tableAllVen.TIPORIGAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property UM() As String
            Get
                Return CType(Me(Me.tableAllVen.UMColumn),String)
            End Get
            Set
                Me(Me.tableAllVen.UMColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property QUANTITA() As Decimal
            Get
                Return CType(Me(Me.tableAllVen.QUANTITAColumn),Decimal)
            End Get
            Set
                Me(Me.tableAllVen.QUANTITAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property UMVEN() As String
            Get
                Return CType(Me(Me.tableAllVen.UMVENColumn),String)
            End Get
            Set
                Me(Me.tableAllVen.UMVENColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property QTAVEN() As Decimal
            Get
                Return CType(Me(Me.tableAllVen.QTAVENColumn),Decimal)
            End Get
            Set
                Me(Me.tableAllVen.QTAVENColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DATACONSEGNARICHIESTA() As Integer
            Get
                Return CType(Me(Me.tableAllVen.DATACONSEGNARICHIESTAColumn),Integer)
            End Get
            Set
                Me(Me.tableAllVen.DATACONSEGNARICHIESTAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NOTARIGA() As String
            Get
                Try 
                    Return CType(Me(Me.tableAllVen.NOTARIGAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna '" & _
                            "NOTARIGA" & _
                            "' nella tabella '" & _
                            "AllVen" & _
                            "' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAllVen.NOTARIGAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NOTATESTATA() As String
            Get
                Try 
                    Return CType(Me(Me.tableAllVen.NOTATESTATAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna '" & _
                            "NOTATESTATA" & _
                            "' nella tabella '" & _
                            "AllVen" & _
                            "' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAllVen.NOTATESTATAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NOTAFONDO() As String
            Get
                Try 
                    Return CType(Me(Me.tableAllVen.NOTAFONDOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna '" & _
                            "NOTAFONDO" & _
                            "' nella tabella '" & _
                            "AllVen" & _
                            "' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAllVen.NOTAFONDOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property COEFFBO() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableAllVen.COEFFBOColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna '" & _
                            "COEFFBO" & _
                            "' nella tabella '" & _
                            "AllVen" & _
                            "' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAllVen.COEFFBOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property COEFFKG() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableAllVen.COEFFKGColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna '" & _
                            "COEFFKG" & _
                            "' nella tabella '" & _
                            "AllVen" & _
                            "' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAllVen.COEFFKGColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property COEFFM2() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableAllVen.COEFFM2Column),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna '" & _
                            "COEFFM2" & _
                            "' nella tabella '" & _
                            "AllVen" & _
                            "' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAllVen.COEFFM2Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property COEFFM3() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableAllVen.COEFFM3Column),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna '" & _
                            "COEFFM3" & _
                            "' nella tabella '" & _
                            "AllVen" & _
                            "' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAllVen.COEFFM3Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property INDIRIZZOFATT() As String
            Get
                Try 
                    Return CType(Me(Me.tableAllVen.INDIRIZZOFATTColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna '" & _
                            "INDIRIZZOFATT" & _
                            "' nella tabella '" & _
                            "AllVen" & _
                            "' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAllVen.INDIRIZZOFATTColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CIVICOFATT() As String
            Get
                Try 
                    Return CType(Me(Me.tableAllVen.CIVICOFATTColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna '" & _
                            "CIVICOFATT" & _
                            "' nella tabella '" & _
                            "AllVen" & _
                            "' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAllVen.CIVICOFATTColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property LOCALITAFATT() As String
            Get
                Try 
                    Return CType(Me(Me.tableAllVen.LOCALITAFATTColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna '" & _
                            "LOCALITAFATT" & _
                            "' nella tabella '" & _
                            "AllVen" & _
                            "' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAllVen.LOCALITAFATTColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PROVINCIAFATT() As String
            Get
                Try 
                    Return CType(Me(Me.tableAllVen.PROVINCIAFATTColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna '" & _
                            "PROVINCIAFATT" & _
                            "' nella tabella '" & _
                            "AllVen" & _
                            "' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAllVen.PROVINCIAFATTColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property VETTORERAGIONE() As String
            Get
                Try 
                    Return CType(Me(Me.tableAllVen.VETTORERAGIONEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna '" & _
                            "VETTORERAGIONE" & _
                            "' nella tabella '" & _
                            "AllVen" & _
                            "' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAllVen.VETTORERAGIONEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property RIFERIMENTICLIENTE() As String
            Get
                Try 
                    Return CType(Me(Me.tableAllVen.RIFERIMENTICLIENTEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna '" & _
                            "RIFERIMENTICLIENTE" & _
                            "' nella tabella '" & _
                            "AllVen" & _
                            "' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAllVen.RIFERIMENTICLIENTEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NUMEROORDINE() As String
            Get
                Try 
                    Return CType(Me(Me.tableAllVen.NUMEROORDINEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna '" & _
                            "NUMEROORDINE" & _
                            "' nella tabella '" & _
                            "AllVen" & _
                            "' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAllVen.NUMEROORDINEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property REFERENZAPROD() As String
            Get
                Try 
                    Return CType(Me(Me.tableAllVen.REFERENZAPRODColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna '" & _
                            "REFERENZAPROD" & _
                            "' nella tabella '" & _
                            "AllVen" & _
                            "' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAllVen.REFERENZAPRODColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property MAIL() As String
            Get
                Try 
                    Return CType(Me(Me.tableAllVen.MAILColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna '" & _
                            "MAIL" & _
                            "' nella tabella '" & _
                            "AllVen" & _
                            "' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAllVen.MAILColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property WEB() As String
            Get
                Try 
                    Return CType(Me(Me.tableAllVen.WEBColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna '" & _
                            "WEB" & _
                            "' nella tabella '" & _
                            "AllVen" & _
                            "' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAllVen.WEBColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property UTENTECREAZIONE() As String
            Get
                Try 
                    Return CType(Me(Me.tableAllVen.UTENTECREAZIONEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna '" & _
                            "UTENTECREAZIONE" & _
                            "' nella tabella '" & _
                            "AllVen" & _
                            "' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAllVen.UTENTECREAZIONEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DATACREAZIONEALL() As String
            Get
                Try 
                    Return CType(Me(Me.tableAllVen.DATACREAZIONEALLColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna '" & _
                            "DATACREAZIONEALL" & _
                            "' nella tabella '" & _
                            "AllVen" & _
                            "' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAllVen.DATACREAZIONEALLColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DATAORDINE() As String
            Get
                Try 
                    Return CType(Me(Me.tableAllVen.DATAORDINEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna '" & _
                            "DATAORDINE" & _
                            "' nella tabella '" & _
                            "AllVen" & _
                            "' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAllVen.DATAORDINEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property QTAORD() As String
            Get
                Try 
                    Return CType(Me(Me.tableAllVen.QTAORDColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna '" & _
                            "QTAORD" & _
                            "' nella tabella '" & _
                            "AllVen" & _
                            "' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAllVen.QTAORDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property QTABOL() As String
            Get
                Try 
                    Return CType(Me(Me.tableAllVen.QTABOLColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna '" & _
                            "QTABOL" & _
                            "' nella tabella '" & _
                            "AllVen" & _
                            "' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAllVen.QTABOLColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property QTAGIACENZA() As String
            Get
                Try 
                    Return CType(Me(Me.tableAllVen.QTAGIACENZAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna '" & _
                            "QTAGIACENZA" & _
                            "' nella tabella '" & _
                            "AllVen" & _
                            "' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAllVen.QTAGIACENZAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property QTAALLES() As String
            Get
                Try 
                    Return CType(Me(Me.tableAllVen.QTAALLESColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna '" & _
                            "QTAALLES" & _
                            "' nella tabella '" & _
                            "AllVen" & _
                            "' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAllVen.QTAALLESColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property TOTALEVOLUME() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableAllVen.TOTALEVOLUMEColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna '" & _
                            "TOTALEVOLUME" & _
                            "' nella tabella '" & _
                            "AllVen" & _
                            "' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAllVen.TOTALEVOLUMEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property RAGIONESPED() As String
            Get
                Try 
                    Return CType(Me(Me.tableAllVen.RAGIONESPEDColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna '" & _
                            "RAGIONESPED" & _
                            "' nella tabella '" & _
                            "AllVen" & _
                            "' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAllVen.RAGIONESPEDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property PALLET() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableAllVen.PALLETColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna '" & _
                            "PALLET" & _
                            "' nella tabella '" & _
                            "AllVen" & _
                            "' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableAllVen.PALLETColumn) = value
            End Set
        End Property
        
    End Class
    
End Class
