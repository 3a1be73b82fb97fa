Partial Public Class DistintaOrdPrz
    Inherits Global.System.Data.DataSet
    
    Partial Public Class ImballiRow
        Inherits Global.System.Data.DataRow
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsQUANTITAMANCANTESUORDINENull() As Boolean
            Return Me.IsNull(Me.tableImballi.QUANTITAMANCANTESUORDINEColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetQUANTITAMANCANTESUORDINENull()
            Me(Me.tableImballi.QUANTITAMANCANTESUORDINEColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsQUANTITAMANCANTESETTIMANANull() As Boolean
            Return Me.IsNull(Me.tableImballi.QUANTITAMANCANTESETTIMANAColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetQUANTITAMANCANTESETTIMANANull()
            Me(Me.tableImballi.QUANTITAMANCANTESETTIMANAColumn) = Global.System.Convert.DBNull
        End Sub
    End Class
    
    '''<summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    Public Class OrdineProduzioneRow
        Inherits Global.System.Data.DataRow
        
        Private tableOrdineProduzione As OrdineProduzioneDataTable
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableOrdineProduzione = CType(Me.Table,OrdineProduzioneDataTable)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property NUMEROORDINE() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdineProduzione.NUMEROORDINEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'NUMEROORDINE' nella tabella 'OrdineProduzione' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdineProduzione.NUMEROORDINEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DATAORDINE() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableOrdineProduzione.DATAORDINEColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DATAORDINE' nella tabella 'OrdineProduzione' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdineProduzione.DATAORDINEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CODICEPRODOTTO() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdineProduzione.CODICEPRODOTTOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CODICEPRODOTTO' nella tabella 'OrdineProduzione' è DBNul"& _ 
                            "l.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdineProduzione.CODICEPRODOTTOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DESCPROD() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdineProduzione.DESCPRODColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DESCPROD' nella tabella 'OrdineProduzione' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdineProduzione.DESCPRODColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property LINEAPRODUZIONE() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdineProduzione.LINEAPRODUZIONEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'LINEAPRODUZIONE' nella tabella 'OrdineProduzione' è DBNu"& _ 
                            "ll.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdineProduzione.LINEAPRODUZIONEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DESCLINEAPRODUZIONE() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdineProduzione.DESCLINEAPRODUZIONEColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DESCLINEAPRODUZIONE' nella tabella 'OrdineProduzione' è "& _ 
                            "DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdineProduzione.DESCLINEAPRODUZIONEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property MAGAZZINO() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdineProduzione.MAGAZZINOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'MAGAZZINO' nella tabella 'OrdineProduzione' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdineProduzione.MAGAZZINOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DATAINIZIO() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableOrdineProduzione.DATAINIZIOColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DATAINIZIO' nella tabella 'OrdineProduzione' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdineProduzione.DATAINIZIOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DATAFINE() As Integer
            Get
                Try 
                    Return CType(Me(Me.tableOrdineProduzione.DATAFINEColumn),Integer)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DATAFINE' nella tabella 'OrdineProduzione' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdineProduzione.DATAFINEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property QUANTITA() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdineProduzione.QUANTITAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'QUANTITA' nella tabella 'OrdineProduzione' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdineProduzione.QUANTITAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property QUANTITAVERSATA() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdineProduzione.QUANTITAVERSATAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'QUANTITAVERSATA' nella tabella 'OrdineProduzione' è DBNu"& _ 
                            "ll.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdineProduzione.QUANTITAVERSATAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property COMMESSA() As String
            Get
                Try 
                    Return CType(Me(Me.tableOrdineProduzione.COMMESSAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'COMMESSA' nella tabella 'OrdineProduzione' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableOrdineProduzione.COMMESSAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsNUMEROORDINENull() As Boolean
            Return Me.IsNull(Me.tableOrdineProduzione.NUMEROORDINEColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetNUMEROORDINENull()
            Me(Me.tableOrdineProduzione.NUMEROORDINEColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsDATAORDINENull() As Boolean
            Return Me.IsNull(Me.tableOrdineProduzione.DATAORDINEColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetDATAORDINENull()
            Me(Me.tableOrdineProduzione.DATAORDINEColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsCODICEPRODOTTONull() As Boolean
            Return Me.IsNull(Me.tableOrdineProduzione.CODICEPRODOTTOColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetCODICEPRODOTTONull()
            Me(Me.tableOrdineProduzione.CODICEPRODOTTOColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsDESCPRODNull() As Boolean
            Return Me.IsNull(Me.tableOrdineProduzione.DESCPRODColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetDESCPRODNull()
            Me(Me.tableOrdineProduzione.DESCPRODColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsLINEAPRODUZIONENull() As Boolean
            Return Me.IsNull(Me.tableOrdineProduzione.LINEAPRODUZIONEColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetLINEAPRODUZIONENull()
            Me(Me.tableOrdineProduzione.LINEAPRODUZIONEColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsDESCLINEAPRODUZIONENull() As Boolean
            Return Me.IsNull(Me.tableOrdineProduzione.DESCLINEAPRODUZIONEColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetDESCLINEAPRODUZIONENull()
            Me(Me.tableOrdineProduzione.DESCLINEAPRODUZIONEColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsMAGAZZINONull() As Boolean
            Return Me.IsNull(Me.tableOrdineProduzione.MAGAZZINOColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetMAGAZZINONull()
            Me(Me.tableOrdineProduzione.MAGAZZINOColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsDATAINIZIONull() As Boolean
            Return Me.IsNull(Me.tableOrdineProduzione.DATAINIZIOColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetDATAINIZIONull()
            Me(Me.tableOrdineProduzione.DATAINIZIOColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsDATAFINENull() As Boolean
            Return Me.IsNull(Me.tableOrdineProduzione.DATAFINEColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetDATAFINENull()
            Me(Me.tableOrdineProduzione.DATAFINEColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsQUANTITANull() As Boolean
            Return Me.IsNull(Me.tableOrdineProduzione.QUANTITAColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetQUANTITANull()
            Me(Me.tableOrdineProduzione.QUANTITAColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsQUANTITAVERSATANull() As Boolean
            Return Me.IsNull(Me.tableOrdineProduzione.QUANTITAVERSATAColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetQUANTITAVERSATANull()
            Me(Me.tableOrdineProduzione.QUANTITAVERSATAColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsCOMMESSANull() As Boolean
            Return Me.IsNull(Me.tableOrdineProduzione.COMMESSAColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetCOMMESSANull()
            Me(Me.tableOrdineProduzione.COMMESSAColumn) = Global.System.Convert.DBNull
        End Sub
    End Class
    
    '''<summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    Partial Public Class DistintaOrdPrzRow
        Inherits Global.System.Data.DataRow
        
        Private tableDistintaOrdPrz As DistintaOrdPrzDataTable
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableDistintaOrdPrz = CType(Me.Table,DistintaOrdPrzDataTable)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property CODICEPRODOTTO() As String
            Get
                Try 
                    Return CType(Me(Me.tableDistintaOrdPrz.CODICEPRODOTTOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CODICEPRODOTTO' nella tabella 'DistintaOrdPrz' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDistintaOrdPrz.CODICEPRODOTTOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property DESCRIZIONEPRODOTTO() As String
            Get
                Try 
                    Return CType(Me(Me.tableDistintaOrdPrz.DESCRIZIONEPRODOTTOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'DESCRIZIONEPRODOTTO' nella tabella 'DistintaOrdPrz' è DBN"& _ 
                            "ull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDistintaOrdPrz.DESCRIZIONEPRODOTTOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property MAGAZZINO() As String
            Get
                Try 
                    Return CType(Me(Me.tableDistintaOrdPrz.MAGAZZINOColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'MAGAZZINO' nella tabella 'DistintaOrdPrz' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDistintaOrdPrz.MAGAZZINOColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property COEFFICIENTE() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableDistintaOrdPrz.COEFFICIENTEColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'COEFFICIENTE' nella tabella 'DistintaOrdPrz' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDistintaOrdPrz.COEFFICIENTEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property UM() As String
            Get
                Try 
                    Return CType(Me(Me.tableDistintaOrdPrz.UMColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'UM' nella tabella 'DistintaOrdPrz' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDistintaOrdPrz.UMColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property QUANTITA() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableDistintaOrdPrz.QUANTITAColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'QUANTITA' nella tabella 'DistintaOrdPrz' è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDistintaOrdPrz.QUANTITAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property QUANTITAPRELEVATA() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableDistintaOrdPrz.QUANTITAPRELEVATAColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'QUANTITAPRELEVATA' nella tabella 'DistintaOrdPrz' è DBNu"& _ 
                            "ll.", e)
                End Try
            End Get
            Set
                Me(Me.tableDistintaOrdPrz.QUANTITAPRELEVATAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property QUANTITAMANCANTESUORDINE() As Decimal
            Get
                Try 
                    Return CType(Me(Me.tableDistintaOrdPrz.QUANTITAMANCANTESUORDINEColumn),Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'QUANTITAMANCANTESUORDINE' nella tabella 'DistintaOrdPrz' "& _ 
                            "è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDistintaOrdPrz.QUANTITAMANCANTESUORDINEColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Property QUANTITAMANCANTESETTIMANA() As String
            Get
                Try 
                    Return CType(Me(Me.tableDistintaOrdPrz.QUANTITAMANCANTESETTIMANAColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'QUANTITAMANCANTESETTIMANA' nella tabella 'DistintaOrdPrz'"& _ 
                            " è DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableDistintaOrdPrz.QUANTITAMANCANTESETTIMANAColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsCODICEPRODOTTONull() As Boolean
            Return Me.IsNull(Me.tableDistintaOrdPrz.CODICEPRODOTTOColumn)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub SetCODICEPRODOTTONull()
            Me(Me.tableDistintaOrdPrz.CODICEPRODOTTOColumn) = Global.System.Convert.DBNull
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function IsDESCRIZIONEPRODOTTONull() As Boolean
            Return Me.IsNull(Me.tableDistintaOrdPrz.DESCRIZIONEPRODOTTOColumn)
        End Function
        
    End Class
    
End Class
