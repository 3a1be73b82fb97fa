' Members of the typed DataSet Anagrafiche that its other pieces call, in the shape TypedDataSetGenerator writes.
Partial Public Class Anagrafiche
    Inherits Global.System.Data.DataSet
    Private tableEntita As EntitaDataTable
    Private tableAnagraficaAzienda As AnagraficaAziendaDataTable
    Private tableIndirizzoEntita As IndirizzoEntitaDataTable
    Public Sub New()
        MyBase.New
        Me.BeginInit
        Me.InitClass
        Me.EndInit
    End Sub
    Public ReadOnly Property Entita() As EntitaDataTable
        Get
            Return Me.tableEntita
        End Get
    End Property
    Public ReadOnly Property AnagraficaAzienda() As AnagraficaAziendaDataTable
        Get
            Return Me.tableAnagraficaAzienda
        End Get
    End Property
    Public ReadOnly Property IndirizzoEntita() As IndirizzoEntitaDataTable
        Get
            Return Me.tableIndirizzoEntita
        End Get
    End Property
    Private Sub InitClass()
        Me.DataSetName = "Anagrafiche"
        Me.Prefix = ""
        Me.Namespace = "http://tempuri.org/Anagrafiche.xsd"
        Me.EnforceConstraints = true
        Me.tableEntita = New EntitaDataTable()
        MyBase.Tables.Add(Me.tableEntita)
        Me.tableAnagraficaAzienda = New AnagraficaAziendaDataTable()
        MyBase.Tables.Add(Me.tableAnagraficaAzienda)
        Me.tableIndirizzoEntita = New IndirizzoEntitaDataTable()
        MyBase.Tables.Add(Me.tableIndirizzoEntita)
    End Sub
    Public Delegate Sub EntitaRowChangeEventHandler(ByVal sender As Object, ByVal e As EntitaRowChangeEvent)
    Public Delegate Sub AnagraficaAziendaRowChangeEventHandler(ByVal sender As Object, ByVal e As AnagraficaAziendaRowChangeEvent)
    Public Delegate Sub IndirizzoEntitaRowChangeEventHandler(ByVal sender As Object, ByVal e As IndirizzoEntitaRowChangeEvent)
    Partial Public Class EntitaDataTable
        Private columnCODICE As Global.System.Data.DataColumn
        Private columnALIASCODICE As Global.System.Data.DataColumn
        Private columnTIPO As Global.System.Data.DataColumn
        Private columnELEMENTO As Global.System.Data.DataColumn
        Private columnRAGIONE As Global.System.Data.DataColumn
        Private columnPARTITAIVA As Global.System.Data.DataColumn
        Private columnCODICEFISCALE As Global.System.Data.DataColumn
        Private columnPERSONA As Global.System.Data.DataColumn
        Private columnLINGUA As Global.System.Data.DataColumn
        Private columnVALUTA As Global.System.Data.DataColumn
        Private columnBARCODE As Global.System.Data.DataColumn
        Private columnCATEGORIAAPPARTENENZA As Global.System.Data.DataColumn
        Private columnNAZIONE As Global.System.Data.DataColumn
        Private columnZONA As Global.System.Data.DataColumn
        Private columnCLIENTEFATTURAZIONE As Global.System.Data.DataColumn
        Private columnCAPOZONA As Global.System.Data.DataColumn
        Private columnAGENTE As Global.System.Data.DataColumn
        Private columnASSOCIAZIONE As Global.System.Data.DataColumn
        Private columnCONSORZIO As Global.System.Data.DataColumn
        Private columnNEGOZIO As Global.System.Data.DataColumn
        Private columnSIGLA As Global.System.Data.DataColumn
        Private columnAREAMANAGER As Global.System.Data.DataColumn
        Private columnMODALITAPAGAMENTO As Global.System.Data.DataColumn
        Private columnMODPAGDESC As Global.System.Data.DataColumn
        Private columnMODALITASPEDIZIONE As Global.System.Data.DataColumn
        Private columnMODSPEDDESC As Global.System.Data.DataColumn
        Private columnMODALITACONSEGNA As Global.System.Data.DataColumn
        Private columnMODCONSDESC As Global.System.Data.DataColumn
        Private columnVETTOREPREDEFINITO As Global.System.Data.DataColumn
        Private columnIBAN As Global.System.Data.DataColumn
        Private columnBANCA As Global.System.Data.DataColumn
        Private columnDESCBANCA As Global.System.Data.DataColumn
        Private columnBANCAAPP As Global.System.Data.DataColumn
        Private columnDESCBANCAAPP As Global.System.Data.DataColumn
        Private columnTIPOELE As Global.System.Data.DataColumn
        Private columnPECDESTFATEL As Global.System.Data.DataColumn
        Public Sub New()
            MyBase.New
            Me.TableName = "Entita"
            Me.BeginInit
            Me.InitClass
            Me.EndInit
        End Sub
        Public ReadOnly Property CODICEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODICE
            End Get
        End Property
        Public ReadOnly Property ALIASCODICEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnALIASCODICE
            End Get
        End Property
        Public ReadOnly Property TIPOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTIPO
            End Get
        End Property
        Public ReadOnly Property ELEMENTOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnELEMENTO
            End Get
        End Property
        Public ReadOnly Property RAGIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRAGIONE
            End Get
        End Property
        Public ReadOnly Property PARTITAIVAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPARTITAIVA
            End Get
        End Property
        Public ReadOnly Property CODICEFISCALEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODICEFISCALE
            End Get
        End Property
        Public ReadOnly Property PERSONAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPERSONA
            End Get
        End Property
        Public ReadOnly Property LINGUAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLINGUA
            End Get
        End Property
        Public ReadOnly Property VALUTAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnVALUTA
            End Get
        End Property
        Public ReadOnly Property BARCODEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnBARCODE
            End Get
        End Property
        Public ReadOnly Property CATEGORIAAPPARTENENZAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCATEGORIAAPPARTENENZA
            End Get
        End Property
        Public ReadOnly Property NAZIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNAZIONE
            End Get
        End Property
        Public ReadOnly Property ZONAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnZONA
            End Get
        End Property
        Public ReadOnly Property CLIENTEFATTURAZIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCLIENTEFATTURAZIONE
            End Get
        End Property
        Public ReadOnly Property CAPOZONAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCAPOZONA
            End Get
        End Property
        Public ReadOnly Property AGENTEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnAGENTE
            End Get
        End Property
        Public ReadOnly Property ASSOCIAZIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnASSOCIAZIONE
            End Get
        End Property
        Public ReadOnly Property CONSORZIOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCONSORZIO
            End Get
        End Property
        Public ReadOnly Property NEGOZIOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNEGOZIO
            End Get
        End Property
        Public ReadOnly Property SIGLAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnSIGLA
            End Get
        End Property
        Public ReadOnly Property AREAMANAGERColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnAREAMANAGER
            End Get
        End Property
        Public ReadOnly Property MODALITAPAGAMENTOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMODALITAPAGAMENTO
            End Get
        End Property
        Public ReadOnly Property MODPAGDESCColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMODPAGDESC
            End Get
        End Property
        Public ReadOnly Property MODALITASPEDIZIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMODALITASPEDIZIONE
            End Get
        End Property
        Public ReadOnly Property MODSPEDDESCColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMODSPEDDESC
            End Get
        End Property
        Public ReadOnly Property MODALITACONSEGNAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMODALITACONSEGNA
            End Get
        End Property
        Public ReadOnly Property MODCONSDESCColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMODCONSDESC
            End Get
        End Property
        Public ReadOnly Property VETTOREPREDEFINITOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnVETTOREPREDEFINITO
            End Get
        End Property
        Public ReadOnly Property IBANColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnIBAN
            End Get
        End Property
        Public ReadOnly Property BANCAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnBANCA
            End Get
        End Property
        Public ReadOnly Property DESCBANCAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCBANCA
            End Get
        End Property
        Public ReadOnly Property BANCAAPPColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnBANCAAPP
            End Get
        End Property
        Public ReadOnly Property DESCBANCAAPPColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCBANCAAPP
            End Get
        End Property
        Public ReadOnly Property TIPOELEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTIPOELE
            End Get
        End Property
        Public ReadOnly Property PECDESTFATELColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPECDESTFATEL
            End Get
        End Property
    End Class
    Public Class EntitaRowChangeEvent
        Inherits Global.System.EventArgs
        Private eventRow As EntitaRow
        Private eventAction As Global.System.Data.DataRowAction
        Public Sub New(ByVal row As EntitaRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub
        Public ReadOnly Property Row() As EntitaRow
            Get
                Return Me.eventRow
            End Get
        End Property
        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class
    Public Class AnagraficaAziendaRow
        Inherits Global.System.Data.DataRow
        Private tableAnagraficaAzienda As AnagraficaAziendaDataTable
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableAnagraficaAzienda = CType(Me.Table,AnagraficaAziendaDataTable)
        End Sub
    End Class
    Public Class AnagraficaAziendaRowChangeEvent
        Inherits Global.System.EventArgs
        Private eventRow As AnagraficaAziendaRow
        Private eventAction As Global.System.Data.DataRowAction
        Public Sub New(ByVal row As AnagraficaAziendaRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub
        Public ReadOnly Property Row() As AnagraficaAziendaRow
            Get
                Return Me.eventRow
            End Get
        End Property
        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class
    Public Class IndirizzoEntitaRow
        Inherits Global.System.Data.DataRow
        Private tableIndirizzoEntita As IndirizzoEntitaDataTable
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableIndirizzoEntita = CType(Me.Table,IndirizzoEntitaDataTable)
        End Sub
    End Class
    Public Class IndirizzoEntitaRowChangeEvent
        Inherits Global.System.EventArgs
        Private eventRow As IndirizzoEntitaRow
        Private eventAction As Global.System.Data.DataRowAction
        Public Sub New(ByVal row As IndirizzoEntitaRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub
        Public ReadOnly Property Row() As IndirizzoEntitaRow
            Get
                Return Me.eventRow
            End Get
        End Property
        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class
End Class
