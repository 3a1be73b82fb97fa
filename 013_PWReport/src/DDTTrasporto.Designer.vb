Partial Public Class DDTTrasporto
    Inherits Global.System.Data.DataSet
    
    Partial Public Class _DDTTrasportoDataTable
        Inherits Global.System.Data.TypedTableBase(Of _DDTTrasportoRow)
        
        Private columnCHIAVE As Global.System.Data.DataColumn
        
        Private columnCHIAVEDDT As Global.System.Data.DataColumn
        
        Private columnRAGIONESOCIALE As Global.System.Data.DataColumn
        
        Private columnRECAPITO1 As Global.System.Data.DataColumn
        
        Private columnRECAPITO2 As Global.System.Data.DataColumn
        
        Private columnTELEFONO1 As Global.System.Data.DataColumn
        
        Private columnTELEFONO2 As Global.System.Data.DataColumn
        
        Private columnPARTITAIVA As Global.System.Data.DataColumn
        
        Private columnCODICEFISCALE As Global.System.Data.DataColumn
        
        Private columnNUMERODDT As Global.System.Data.DataColumn
        
        Private columnDATADDT As Global.System.Data.DataColumn
        
        Private columnRAGDEST As Global.System.Data.DataColumn
        
        Private columnPARTIVADEST As Global.System.Data.DataColumn
        
        Private columnCODFISCDEST As Global.System.Data.DataColumn
        
        Private columnDESCCAUS As Global.System.Data.DataColumn
        
        Private columnDESCMODCONS As Global.System.Data.DataColumn
        
        Private columnDESCMODSPED As Global.System.Data.DataColumn
        
        Private columnASPETTOESTERIOREDEIBENI1 As Global.System.Data.DataColumn
        
        Private columnASPETTOESTERIOREDEIBENI2 As Global.System.Data.DataColumn
        
        Private columnCOLLI As Global.System.Data.DataColumn
        
        Private columnPESONETTO As Global.System.Data.DataColumn
        
        Private columnPESOLORDO As Global.System.Data.DataColumn
        
        Private columnCODICEARTICOLO As Global.System.Data.DataColumn
        
        Private columnDESCRIZIONEARTICOLO As Global.System.Data.DataColumn
        
        Private columnTIPORIGA As Global.System.Data.DataColumn
        
        Private columnUM As Global.System.Data.DataColumn
        
        Private columnQUANTITA As Global.System.Data.DataColumn
        
        Private columnCCIAA As Global.System.Data.DataColumn
        
        Private columnCAPSOCIALE As Global.System.Data.DataColumn
        
        Private columnNOTARIGA As Global.System.Data.DataColumn
        
        Private columnNOTATESTATA As Global.System.Data.DataColumn
        
        Private columnNOTAFONDO As Global.System.Data.DataColumn
        
        Private columnDATAORASPEDIZIONE As Global.System.Data.DataColumn
        
        Private columnCAUSALE As Global.System.Data.DataColumn
        
        Private columnMODALITACONSEGNA As Global.System.Data.DataColumn
        
        Private columnMODALITASPEDIZIONE As Global.System.Data.DataColumn
        
        Private columnINDIRIZZO As Global.System.Data.DataColumn
        
        Private columnCIVICO As Global.System.Data.DataColumn
        
        Private columnLOCALITA As Global.System.Data.DataColumn
        
        Private columnPROVINCIA As Global.System.Data.DataColumn
        
        Private columnTELEFONO As Global.System.Data.DataColumn
        
        Private columnCAP As Global.System.Data.DataColumn
        
        Private columnVETTOREINDIRIZZO As Global.System.Data.DataColumn
        
        Private columnVETTORECIVICO As Global.System.Data.DataColumn
        
        Private columnVETTORELOCALITA As Global.System.Data.DataColumn
        
        Private columnVETTOREPROVINCIA As Global.System.Data.DataColumn
        
        Private columnVETTORERAGIONE As Global.System.Data.DataColumn
        
        Private columnMAGAZZINODESTINAZIONE As Global.System.Data.DataColumn
        
        Private columnPALLET As Global.System.Data.DataColumn
        
        Private columnLINGUADEST As Global.System.Data.DataColumn
        
        Private columnDESCPRODLINGUA As Global.System.Data.DataColumn
        
        Private columnDESCPRODLINGUABREVE As Global.System.Data.DataColumn
        
        Private columnDESCPROD As Global.System.Data.DataColumn
        
        Private columnDESCPRODBREVE As Global.System.Data.DataColumn
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CAUSALEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCAUSALE
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property MODALITACONSEGNAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMODALITACONSEGNA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property MODALITASPEDIZIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMODALITASPEDIZIONE
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property INDIRIZZOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINDIRIZZO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CIVICOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCIVICO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property LOCALITAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLOCALITA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property PROVINCIAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPROVINCIA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property TELEFONOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTELEFONO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CAPColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCAP
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property VETTOREINDIRIZZOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnVETTOREINDIRIZZO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property VETTORECIVICOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnVETTORECIVICO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property VETTORELOCALITAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnVETTORELOCALITA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property VETTOREPROVINCIAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnVETTOREPROVINCIA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property VETTORERAGIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnVETTORERAGIONE
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property MAGAZZINODESTINAZIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMAGAZZINODESTINAZIONE
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property PALLETColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPALLET
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property LINGUADESTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnLINGUADEST
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DESCPRODLINGUAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCPRODLINGUA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DESCPRODLINGUABREVEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCPRODLINGUABREVE
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DESCPRODColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCPROD
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DESCPRODBREVEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCPRODBREVE
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0"),  _
         Global.System.ComponentModel.Browsable(false)>  _
        Public ReadOnly Property Count() As Integer
            Get
                Return Me.Rows.Count
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Default ReadOnly Property Item(ByVal index As Integer) As _DDTTrasportoRow
            Get
                Return CType(Me.Rows(index),_DDTTrasportoRow)
            End Get
        End Property
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event _DDTTrasportoRowChanging As _DDTTrasportoRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event _DDTTrasportoRowChanged As _DDTTrasportoRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event _DDTTrasportoRowDeleting As _DDTTrasportoRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event _DDTTrasportoRowDeleted As _DDTTrasportoRowChangeEventHandler
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overloads Sub Add_DDTTrasportoRow(ByVal row As _DDTTrasportoRow)
            Me.Rows.Add(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overloads Function Add_DDTTrasportoRow( _
                    ByVal CHIAVE As Integer,  _
                    ByVal CHIAVEDDT As Integer,  _
                    ByVal RAGIONESOCIALE As String,  _
                    ByVal RECAPITO1 As String,  _
                    ByVal RECAPITO2 As String,  _
                    ByVal TELEFONO1 As String,  _
                    ByVal TELEFONO2 As String,  _
                    ByVal PARTITAIVA As String,  _
                    ByVal CODICEFISCALE As String,  _
                    ByVal NUMERODDT As String,  _
                    ByVal DATADDT As Integer,  _
                    ByVal RAGDEST As String,  _
                    ByVal PARTIVADEST As String,  _
                    ByVal CODFISCDEST As String,  _
                    ByVal DESCCAUS As String,  _
                    ByVal DESCMODCONS As String,  _
                    ByVal DESCMODSPED As String,  _
                    ByVal ASPETTOESTERIOREDEIBENI1 As String,  _
                    ByVal ASPETTOESTERIOREDEIBENI2 As String,  _
                    ByVal COLLI As Decimal,  _
                    ByVal PESONETTO As Decimal,  _
                    ByVal PESOLORDO As Decimal,  _
                    ByVal CODICEARTICOLO As String,  _
                    ByVal DESCRIZIONEARTICOLO As String,  _
                    ByVal TIPORIGA As Short,  _
                    ByVal UM As String,  _
                    ByVal QUANTITA As Decimal,  _
                    ByVal CCIAA As String,  _
                    ByVal CAPSOCIALE As String,  _
                    ByVal NOTARIGA As String,  _
                    ByVal NOTATESTATA As String,  _
                    ByVal NOTAFONDO As String,  _
                    ByVal DATAORASPEDIZIONE As Date,  _
                    ByVal CAUSALE As String,  _
                    ByVal MODALITACONSEGNA As String,  _
                    ByVal MODALITASPEDIZIONE As String,  _
                    ByVal INDIRIZZO As String,  _
                    ByVal CIVICO As String,  _
                    ByVal LOCALITA As String,  _
                    ByVal PROVINCIA As String,  _
                    ByVal TELEFONO As String,  _
                    ByVal CAP As String,  _
                    ByVal VETTOREINDIRIZZO As String,  _
                    ByVal VETTORECIVICO As String,  _
                    ByVal VETTORELOCALITA As String,  _
                    ByVal VETTOREPROVINCIA As String,  _
                    ByVal VETTORERAGIONE As String,  _
                    ByVal MAGAZZINODESTINAZIONE As String,  _
                    ByVal PALLET As String,  _
                    ByVal LINGUADEST As String,  _
                    ByVal DESCPRODLINGUA As String,  _
                    ByVal DESCPRODLINGUABREVE As String,  _
                    ByVal DESCPROD As String,  _
                    ByVal DESCPRODBREVE As String) As _DDTTrasportoRow
            Dim row_DDTTrasportoRow As _DDTTrasportoRow = CType(Me.NewRow,_DDTTrasportoRow)
            Dim columnValuesArray() As Object = New Object() {CHIAVE, CHIAVEDDT, RAGIONESOCIALE, RECAPITO1, RECAPITO2, TELEFONO1, TELEFONO2, PARTITAIVA, CODICEFISCALE, NUMERODDT, DATADDT, RAGDEST, PARTIVADEST, CODFISCDEST, DESCCAUS, DESCMODCONS, DESCMODSPED, ASPETTOESTERIOREDEIBENI1, ASPETTOESTERIOREDEIBENI2, COLLI, PESONETTO, PESOLORDO, CODICEARTICOLO, DESCRIZIONEARTICOLO, TIPORIGA, UM, QUANTITA, CCIAA, CAPSOCIALE, NOTARIGA, NOTATESTATA, NOTAFONDO, DATAORASPEDIZIONE, CAUSALE, MODALITACONSEGNA, MODALITASPEDIZIONE, INDIRIZZO, CIVICO, LOCALITA, PROVINCIA, TELEFONO, CAP, VETTOREINDIRIZZO, VETTORECIVICO, VETTORELOCALITA, VETTOREPROVINCIA, VETTORERAGIONE, MAGAZZINODESTINAZIONE, PALLET, LINGUADEST, DESCPRODLINGUA, DESCPRODLINGUABREVE, DESCPROD, DESCPRODBREVE}
            row_DDTTrasportoRow.ItemArray = columnValuesArray
            Me.Rows.Add(row_DDTTrasportoRow)
            Return row_DDTTrasportoRow
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overrides Function Clone() As Global.System.Data.DataTable
            Dim cln As _DDTTrasportoDataTable = CType(MyBase.Clone,_DDTTrasportoDataTable)
            cln.InitVars
            Return cln
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New _DDTTrasportoDataTable()
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub InitVars()
            Me.columnCHIAVE = MyBase.Columns("CHIAVE")
            Me.columnCHIAVEDDT = MyBase.Columns("CHIAVEDDT")
            Me.columnRAGIONESOCIALE = MyBase.Columns("RAGIONESOCIALE")
            Me.columnRECAPITO1 = MyBase.Columns("RECAPITO1")
            Me.columnRECAPITO2 = MyBase.Columns("RECAPITO2")
            Me.columnTELEFONO1 = MyBase.Columns("TELEFONO1")
            Me.columnTELEFONO2 = MyBase.Columns("TELEFONO2")
            Me.columnPARTITAIVA = MyBase.Columns("PARTITAIVA")
            Me.columnCODICEFISCALE = MyBase.Columns("CODICEFISCALE")
            Me.columnNUMERODDT = MyBase.Columns("NUMERODDT")
            Me.columnDATADDT = MyBase.Columns("DATADDT")
            Me.columnRAGDEST = MyBase.Columns("RAGDEST")
            Me.columnPARTIVADEST = MyBase.Columns("PARTIVADEST")
            Me.columnCODFISCDEST = MyBase.Columns("CODFISCDEST")
            Me.columnDESCCAUS = MyBase.Columns("DESCCAUS")
            Me.columnDESCMODCONS = MyBase.Columns("DESCMODCONS")
            Me.columnDESCMODSPED = MyBase.Columns("DESCMODSPED")
            Me.columnASPETTOESTERIOREDEIBENI1 = MyBase.Columns("ASPETTOESTERIOREDEIBENI1")
            Me.columnASPETTOESTERIOREDEIBENI2 = MyBase.Columns("ASPETTOESTERIOREDEIBENI2")
            Me.columnCOLLI = MyBase.Columns("COLLI")
            Me.columnPESONETTO = MyBase.Columns("PESONETTO")
            Me.columnPESOLORDO = MyBase.Columns("PESOLORDO")
            Me.columnCODICEARTICOLO = MyBase.Columns("CODICEARTICOLO")
            Me.columnDESCRIZIONEARTICOLO = MyBase.Columns("DESCRIZIONEARTICOLO")
            Me.columnTIPORIGA = MyBase.Columns("TIPORIGA")
            Me.columnUM = MyBase.Columns("UM")
            Me.columnQUANTITA = MyBase.Columns("QUANTITA")
            Me.columnCCIAA = MyBase.Columns("CCIAA")
            Me.columnCAPSOCIALE = MyBase.Columns("CAPSOCIALE")
            Me.columnNOTARIGA = MyBase.Columns("NOTARIGA")
            Me.columnNOTATESTATA = MyBase.Columns("NOTATESTATA")
            Me.columnNOTAFONDO = MyBase.Columns("NOTAFONDO")
            Me.columnDATAORASPEDIZIONE = MyBase.Columns("DATAORASPEDIZIONE")
            Me.columnCAUSALE = MyBase.Columns("CAUSALE")
            Me.columnMODALITACONSEGNA = MyBase.Columns("MODALITACONSEGNA")
            Me.columnMODALITASPEDIZIONE = MyBase.Columns("MODALITASPEDIZIONE")
            Me.columnINDIRIZZO = MyBase.Columns("INDIRIZZO")
            Me.columnCIVICO = MyBase.Columns("CIVICO")
            Me.columnLOCALITA = MyBase.Columns("LOCALITA")
            Me.columnPROVINCIA = MyBase.Columns("PROVINCIA")
            Me.columnTELEFONO = MyBase.Columns("TELEFONO")
            Me.columnCAP = MyBase.Columns("CAP")
            Me.columnVETTOREINDIRIZZO = MyBase.Columns("VETTOREINDIRIZZO")
            Me.columnVETTORECIVICO = MyBase.Columns("VETTORECIVICO")
            Me.columnVETTORELOCALITA = MyBase.Columns("VETTORELOCALITA")
            Me.columnVETTOREPROVINCIA = MyBase.Columns("VETTOREPROVINCIA")
            Me.columnVETTORERAGIONE = MyBase.Columns("VETTORERAGIONE")
            Me.columnMAGAZZINODESTINAZIONE = MyBase.Columns("MAGAZZINODESTINAZIONE")
            Me.columnPALLET = MyBase.Columns("PALLET")
            Me.columnLINGUADEST = MyBase.Columns("LINGUADEST")
            Me.columnDESCPRODLINGUA = MyBase.Columns("DESCPRODLINGUA")
            Me.columnDESCPRODLINGUABREVE = MyBase.Columns("DESCPRODLINGUABREVE")
            Me.columnDESCPROD = MyBase.Columns("DESCPROD")
            Me.columnDESCPRODBREVE = MyBase.Columns("DESCPRODBREVE")
        End Sub
        
    End Class
    
End Class
