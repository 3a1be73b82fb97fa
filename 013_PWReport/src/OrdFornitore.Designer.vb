Partial Public Class OrdFornitore
    Inherits Global.System.Data.DataSet
    
    Partial Public Class DatiDataTable
        Inherits Global.System.Data.TypedTableBase(Of DatiRow)
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CAPSOCIALEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCAPSOCIALE
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CCIAAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCCIAA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property VALUTAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnVALUTA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CODICECOMMESSAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODICECOMMESSA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CAUSALEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCAUSALE
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property TESTATANOTEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTESTATANOTE
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property FONDONOTEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnFONDONOTE
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CODCOMMColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODCOMM
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property INDIRIZZOPARTENZACIVICOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINDIRIZZOPARTENZACIVICO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CODINDIRIZZOPARTENZAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODINDIRIZZOPARTENZA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property INDALTERNATIVOELEMENTOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINDALTERNATIVOELEMENTO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property INDIALTERNATIVOELEMRAGIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINDIALTERNATIVOELEMRAGIONE
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CODINDIRIZZOALTERNATIVOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODINDIRIZZOALTERNATIVO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DESCAZIENDAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCAZIENDA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CAPAZIENDAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCAPAZIENDA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CITTAAZIENDAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCITTAAZIENDA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property NAZAZIENDAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNAZAZIENDA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property INDAZIENDAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINDAZIENDA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CODESENZIVAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODESENZIVA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property NOTAESENZIVAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNOTAESENZIVA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property TIPORIGAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTIPORIGA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property REFPRODColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnREFPROD
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property PREZZODADEFINIREColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPREZZODADEFINIRE
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property SCONTI2Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTI2
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property SCONTI3Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTI3
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property PRZSCONTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPRZSCONT
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CODICEREFERENZAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODICEREFERENZA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property REFERENZADESCRIZIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnREFERENZADESCRIZIONE
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property REFERENZAUMColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnREFERENZAUM
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property REFERENZAQUANTITAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnREFERENZAQUANTITA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property SCONTI4Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTI4
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property SCONTI5Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTI5
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property SCONTI6Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTI6
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property SCONTI7Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTI7
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property SCONTI8Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTI8
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property SCONTI9Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTI9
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
        Public Default ReadOnly Property Item(ByVal index As Integer) As DatiRow
            Get
                Return CType(Me.Rows(index),DatiRow)
            End Get
        End Property
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event DatiRowChanging As DatiRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event DatiRowChanged As DatiRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event DatiRowDeleting As DatiRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event DatiRowDeleted As DatiRowChangeEventHandler
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overloads Sub AddDatiRow(ByVal row As DatiRow)
            Me.Rows.Add(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overloads Function AddDatiRow( _
                    ByVal NUMEROORDINE As String,  _
                    ByVal DATAORDINE As String,  _
                    ByVal MODALITACONSEGNA As String,  _
                    ByVal MODALITASPEDIZIONE As String,  _
                    ByVal MODALITAPAGAMENTO As String,  _
                    ByVal CODICEFISCALE As String,  _
                    ByVal PARTITAIVA As String,  _
                    ByVal VETTORE As String,  _
                    ByVal TOTALEORDINE As String,  _
                    ByVal INDIRIZZOPARTENZARAGIONE As String,  _
                    ByVal INDIRIZZOPARTENZA As String,  _
                    ByVal INDIRIZZOPARTENZACAP As String,  _
                    ByVal INDIRIZZOPARTENZALOCALITA As String,  _
                    ByVal INDIRIZZOPARTENZAPROVINCIA As String,  _
                    ByVal INDIRIZZOPARTENZANAZIONE As String,  _
                    ByVal INDIRIZZOCONSEGNARAGIONE As String,  _
                    ByVal INDIRIZZOCONSEGNA As String,  _
                    ByVal INDIRIZZOCONSEGNACAP As String,  _
                    ByVal INDIRIZZOCONSEGNALOCALITA As String,  _
                    ByVal INDIRIZZOCONSEGNAPROVINCIA As String,  _
                    ByVal INDIRIZZOCONSEGNANAZIONE As String,  _
                    ByVal CODICEPRODOTTO As String,  _
                    ByVal DESCPRODOTTO As String,  _
                    ByVal UM As String,  _
                    ByVal QUANTITA As String,  _
                    ByVal PREZZO As String,  _
                    ByVal SCONTI As Decimal,  _
                    ByVal DATACONSEGNARICHIESTA As Integer,  _
                    ByVal RIFERIMENTI As String,  _
                    ByVal DATARIFERIMENTI As String,  _
                    ByVal NOTARIGA As String,  _
                    ByVal RAGIONESOCIALE As String,  _
                    ByVal RECAPITO1 As String,  _
                    ByVal RECAPITO2 As String,  _
                    ByVal TELEFONO1 As String,  _
                    ByVal FAX As String,  _
                    ByVal PARTITAIVAAZIENDA As String,  _
                    ByVal CAPSOCIALE As String,  _
                    ByVal CCIAA As String,  _
                    ByVal VALUTA As String,  _
                    ByVal CODICECOMMESSA As String,  _
                    ByVal CAUSALE As String,  _
                    ByVal TESTATANOTE As String,  _
                    ByVal FONDONOTE As String,  _
                    ByVal CODCOMM As String,  _
                    ByVal INDIRIZZOPARTENZACIVICO As String,  _
                    ByVal CODINDIRIZZOPARTENZA As Integer,  _
                    ByVal INDALTERNATIVOELEMENTO As String,  _
                    ByVal INDIALTERNATIVOELEMRAGIONE As String,  _
                    ByVal CODINDIRIZZOALTERNATIVO As Integer,  _
                    ByVal DESCAZIENDA As String,  _
                    ByVal CAPAZIENDA As String,  _
                    ByVal CITTAAZIENDA As String,  _
                    ByVal NAZAZIENDA As String,  _
                    ByVal INDAZIENDA As String,  _
                    ByVal CODESENZIVA As Integer,  _
                    ByVal NOTAESENZIVA As String,  _
                    ByVal TIPORIGA As String,  _
                    ByVal REFPROD As String,  _
                    ByVal PREZZODADEFINIRE As Boolean,  _
                    ByVal SCONTI2 As Decimal,  _
                    ByVal SCONTI3 As Decimal,  _
                    ByVal PRZSCONT As Decimal,  _
                    ByVal CODICEREFERENZA As String,  _
                    ByVal REFERENZADESCRIZIONE As String,  _
                    ByVal REFERENZAUM As String,  _
                    ByVal REFERENZAQUANTITA As String,  _
                    ByVal SCONTI4 As Decimal,  _
                    ByVal SCONTI5 As Decimal,  _
                    ByVal SCONTI6 As Decimal,  _
                    ByVal SCONTI7 As Decimal,  _
                    ByVal SCONTI8 As Decimal,  _
                    ByVal SCONTI9 As Decimal) As DatiRow
            Dim rowDatiRow As DatiRow = CType(Me.NewRow,DatiRow)
            Dim columnValuesArray() As Object = New Object() {NUMEROORDINE, DATAORDINE, MODALITACONSEGNA, MODALITASPEDIZIONE, MODALITAPAGAMENTO, CODICEFISCALE, PARTITAIVA, VETTORE, TOTALEORDINE, INDIRIZZOPARTENZARAGIONE, INDIRIZZOPARTENZA, INDIRIZZOPARTENZACAP, INDIRIZZOPARTENZALOCALITA, INDIRIZZOPARTENZAPROVINCIA, INDIRIZZOPARTENZANAZIONE, INDIRIZZOCONSEGNARAGIONE, INDIRIZZOCONSEGNA, INDIRIZZOCONSEGNACAP, INDIRIZZOCONSEGNALOCALITA, INDIRIZZOCONSEGNAPROVINCIA, INDIRIZZOCONSEGNANAZIONE, CODICEPRODOTTO, DESCPRODOTTO, UM, QUANTITA, PREZZO, SCONTI, DATACONSEGNARICHIESTA, RIFERIMENTI, DATARIFERIMENTI, NOTARIGA, RAGIONESOCIALE, RECAPITO1, RECAPITO2, TELEFONO1, FAX, PARTITAIVAAZIENDA, CAPSOCIALE, CCIAA, VALUTA, CODICECOMMESSA, CAUSALE, TESTATANOTE, FONDONOTE, CODCOMM, INDIRIZZOPARTENZACIVICO, CODINDIRIZZOPARTENZA, INDALTERNATIVOELEMENTO, INDIALTERNATIVOELEMRAGIONE, CODINDIRIZZOALTERNATIVO, DESCAZIENDA, CAPAZIENDA, CITTAAZIENDA, NAZAZIENDA, INDAZIENDA, CODESENZIVA, NOTAESENZIVA, TIPORIGA, REFPROD, PREZZODADEFINIRE, SCONTI2, SCONTI3, PRZSCONT, CODICEREFERENZA, REFERENZADESCRIZIONE, REFERENZAUM, REFERENZAQUANTITA, SCONTI4, SCONTI5, SCONTI6, SCONTI7, SCONTI8, SCONTI9}
            rowDatiRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowDatiRow)
            Return rowDatiRow
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overrides Function Clone() As Global.System.Data.DataTable
            Dim cln As DatiDataTable = CType(MyBase.Clone,DatiDataTable)
            cln.InitVars
            Return cln
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New DatiDataTable()
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub InitVars()
            Me.columnNUMEROORDINE = MyBase.Columns("NUMEROORDINE")
            Me.columnDATAORDINE = MyBase.Columns("DATAORDINE")
            Me.columnMODALITACONSEGNA = MyBase.Columns("MODALITACONSEGNA")
            Me.columnMODALITASPEDIZIONE = MyBase.Columns("MODALITASPEDIZIONE")
            Me.columnMODALITAPAGAMENTO = MyBase.Columns("MODALITAPAGAMENTO")
            Me.columnCODICEFISCALE = MyBase.Columns("CODICEFISCALE")
            Me.columnPARTITAIVA = MyBase.Columns("PARTITAIVA")
            Me.columnVETTORE = MyBase.Columns("VETTORE")
            Me.columnTOTALEORDINE = MyBase.Columns("TOTALEORDINE")
            Me.columnINDIRIZZOPARTENZARAGIONE = MyBase.Columns("INDIRIZZOPARTENZARAGIONE")
            Me.columnINDIRIZZOPARTENZA = MyBase.Columns("INDIRIZZOPARTENZA")
            Me.columnINDIRIZZOPARTENZACAP = MyBase.Columns("INDIRIZZOPARTENZACAP")
            Me.columnINDIRIZZOPARTENZALOCALITA = MyBase.Columns("INDIRIZZOPARTENZALOCALITA")
            Me.columnINDIRIZZOPARTENZAPROVINCIA = MyBase.Columns("INDIRIZZOPARTENZAPROVINCIA")
            Me.columnINDIRIZZOPARTENZANAZIONE = MyBase.Columns("INDIRIZZOPARTENZANAZIONE")
            Me.columnINDIRIZZOCONSEGNARAGIONE = MyBase.Columns("INDIRIZZOCONSEGNARAGIONE")
            Me.columnINDIRIZZOCONSEGNA = MyBase.Columns("INDIRIZZOCONSEGNA")
            Me.columnINDIRIZZOCONSEGNACAP = MyBase.Columns("INDIRIZZOCONSEGNACAP")
            Me.columnINDIRIZZOCONSEGNALOCALITA = MyBase.Columns("INDIRIZZOCONSEGNALOCALITA")
            Me.columnINDIRIZZOCONSEGNAPROVINCIA = MyBase.Columns("INDIRIZZOCONSEGNAPROVINCIA")
            Me.columnINDIRIZZOCONSEGNANAZIONE = MyBase.Columns("INDIRIZZOCONSEGNANAZIONE")
            Me.columnCODICEPRODOTTO = MyBase.Columns("CODICEPRODOTTO")
            Me.columnDESCPRODOTTO = MyBase.Columns("DESCPRODOTTO")
            Me.columnUM = MyBase.Columns("UM")
            Me.columnQUANTITA = MyBase.Columns("QUANTITA")
            Me.columnPREZZO = MyBase.Columns("PREZZO")
            Me.columnSCONTI = MyBase.Columns("SCONTI")
            Me.columnDATACONSEGNARICHIESTA = MyBase.Columns("DATACONSEGNARICHIESTA")
            Me.columnRIFERIMENTI = MyBase.Columns("RIFERIMENTI")
            Me.columnDATARIFERIMENTI = MyBase.Columns("DATARIFERIMENTI")
            Me.columnNOTARIGA = MyBase.Columns("NOTARIGA")
            Me.columnRAGIONESOCIALE = MyBase.Columns("RAGIONESOCIALE")
            Me.columnRECAPITO1 = MyBase.Columns("RECAPITO1")
            Me.columnRECAPITO2 = MyBase.Columns("RECAPITO2")
            Me.columnTELEFONO1 = MyBase.Columns("TELEFONO1")
            Me.columnFAX = MyBase.Columns("FAX")
            Me.columnPARTITAIVAAZIENDA = MyBase.Columns("PARTITAIVAAZIENDA")
            Me.columnCAPSOCIALE = MyBase.Columns("CAPSOCIALE")
            Me.columnCCIAA = MyBase.Columns("CCIAA")
            Me.columnVALUTA = MyBase.Columns("VALUTA")
            Me.columnCODICECOMMESSA = MyBase.Columns("CODICECOMMESSA")
            Me.columnCAUSALE = MyBase.Columns("CAUSALE")
            Me.columnTESTATANOTE = MyBase.Columns("TESTATANOTE")
            Me.columnFONDONOTE = MyBase.Columns("FONDONOTE")
            Me.columnCODCOMM = MyBase.Columns("CODCOMM")
            Me.columnINDIRIZZOPARTENZACIVICO = MyBase.Columns("INDIRIZZOPARTENZACIVICO")
            Me.columnCODINDIRIZZOPARTENZA = MyBase.Columns("CODINDIRIZZOPARTENZA")
            Me.columnINDALTERNATIVOELEMENTO = MyBase.Columns("INDALTERNATIVOELEMENTO")
            Me.columnINDIALTERNATIVOELEMRAGIONE = MyBase.Columns("INDIALTERNATIVOELEMRAGIONE")
            Me.columnCODINDIRIZZOALTERNATIVO = MyBase.Columns("CODINDIRIZZOALTERNATIVO")
            Me.columnDESCAZIENDA = MyBase.Columns("DESCAZIENDA")
            Me.columnCAPAZIENDA = MyBase.Columns("CAPAZIENDA")
            Me.columnCITTAAZIENDA = MyBase.Columns("CITTAAZIENDA")
            Me.columnNAZAZIENDA = MyBase.Columns("NAZAZIENDA")
            Me.columnINDAZIENDA = MyBase.Columns("INDAZIENDA")
            Me.columnCODESENZIVA = MyBase.Columns("CODESENZIVA")
            Me.columnNOTAESENZIVA = MyBase.Columns("NOTAESENZIVA")
            Me.columnTIPORIGA = MyBase.Columns("TIPORIGA")
            Me.columnREFPROD = MyBase.Columns("REFPROD")
            Me.columnPREZZODADEFINIRE = MyBase.Columns("PREZZODADEFINIRE")
            Me.columnSCONTI2 = MyBase.Columns("SCONTI2")
            Me.columnSCONTI3 = MyBase.Columns("SCONTI3")
            Me.columnPRZSCONT = MyBase.Columns("PRZSCONT")
            Me.columnCODICEREFERENZA = MyBase.Columns("CODICEREFERENZA")
            Me.columnREFERENZADESCRIZIONE = MyBase.Columns("REFERENZADESCRIZIONE")
            Me.columnREFERENZAUM = MyBase.Columns("REFERENZAUM")
            Me.columnREFERENZAQUANTITA = MyBase.Columns("REFERENZAQUANTITA")
            Me.columnSCONTI4 = MyBase.Columns("SCONTI4")
            Me.columnSCONTI5 = MyBase.Columns("SCONTI5")
            Me.columnSCONTI6 = MyBase.Columns("SCONTI6")
            Me.columnSCONTI7 = MyBase.Columns("SCONTI7")
            Me.columnSCONTI8 = MyBase.Columns("SCONTI8")
            Me.columnSCONTI9 = MyBase.Columns("SCONTI9")
        End Sub
        
    End Class
    
End Class
