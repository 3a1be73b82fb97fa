Option Strict Off
Option Explicit On

Partial Public Class OffertaVendita
    Inherits Global.System.Data.DataSet
    
    Partial Public Class OfferteVenditaDataTable
        Inherits Global.System.Data.TypedTableBase(Of OfferteVenditaRow)
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property PROVCLIESPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPROVCLIESPED
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property NAZCLIESPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNAZCLIESPED
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property NUMOffColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNUMOff
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DATOFFColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDATOFF
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DESCMPAGColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCMPAG
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DESCVALUTAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCVALUTA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DESCMCONSColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCMCONS
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DESCMSPEDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCMSPED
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
        Public ReadOnly Property RIGHENOTEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRIGHENOTE
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CODARTColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODART
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DESCRIGHEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCRIGHE
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property UMColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnUM
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property QTRIGHEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnQTRIGHE
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property PREZZORIGHEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPREZZORIGHE
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property SCONTORIGHE1Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTORIGHE1
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property SCONTORIGHE2Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTORIGHE2
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property SCONTORIGHE3Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTORIGHE3
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property SCONTORIGHE4Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTORIGHE4
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property SCONTORIGHE5Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTORIGHE5
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property SCONTORIGHE6Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTORIGHE6
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property SCONTORIGHE7Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTORIGHE7
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property SCONTORIGHE8Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTORIGHE8
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property SCONTORIGHE9Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTORIGHE9
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property SCONTONCRIGHEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCONTONCRIGHE
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property IMPORTORIGHEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnIMPORTORIGHE
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property VALOFFColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnVALOFF
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property TOTOFFColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTOTOFF
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property USERCREAZIONEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnUSERCREAZIONE
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property VASCONTOPAGColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnVASCONTOPAG
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CHIAVEOFFERTAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCHIAVEOFFERTA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CHIAVERIGAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCHIAVERIGA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DATARIFCLIEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDATARIFCLIE
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property REVOFFColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnREVOFF
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property IMBOFFColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnIMBOFF
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property SCARTOOFFColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnSCARTOOFF
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property TEMPOFFColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTEMPOFF
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property OGGOFFColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnOGGOFF
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CLIEOFFColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCLIEOFF
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property VETOFFColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnVETOFF
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property RIFCLIEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnRIFCLIE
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
        Public Default ReadOnly Property Item(ByVal index As Integer) As OfferteVenditaRow
            Get
                Return CType(Me.Rows(index),OfferteVenditaRow)
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overloads Sub AddOfferteVenditaRow(ByVal row As OfferteVenditaRow)
            Me.Rows.Add(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overloads Function AddOfferteVenditaRow( _
                    ByVal RAGIONESOCIALE As String,  _
                    ByVal RECAPITO1 As String,  _
                    ByVal RECAPITO2 As String,  _
                    ByVal TELEFONO1 As String,  _
                    ByVal TELEFONO2 As String,  _
                    ByVal PARTITAIVA As String,  _
                    ByVal CAPSOCIALE As String,  _
                    ByVal CCIAA As String,  _
                    ByVal RAGCLIEFAT As String,  _
                    ByVal CODCLIEFAT As String,  _
                    ByVal PIVACLIEFAT As String,  _
                    ByVal INDICLIEFAT As String,  _
                    ByVal CAPCLIEFAT As String,  _
                    ByVal LOCCLIEFAT As String,  _
                    ByVal PROVCLIEFAT As String,  _
                    ByVal NAZCLIEFAT As String,  _
                    ByVal RAGCLIESPED As String,  _
                    ByVal CODCLIESPED As String,  _
                    ByVal PIVACLIESPED As String,  _
                    ByVal INDICLIESPED As String,  _
                    ByVal CAPCLIESPED As String,  _
                    ByVal LOCCLIESPED As String,  _
                    ByVal PROVCLIESPED As String,  _
                    ByVal NAZCLIESPED As String,  _
                    ByVal NUMOff As String,  _
                    ByVal DATOFF As String,  _
                    ByVal DESCMPAG As String,  _
                    ByVal DESCVALUTA As String,  _
                    ByVal DESCMCONS As String,  _
                    ByVal DESCMSPED As String,  _
                    ByVal TESTATANOTE As String,  _
                    ByVal FONDONOTE As String,  _
                    ByVal RIGHENOTE As String,  _
                    ByVal CODART As String,  _
                    ByVal DESCRIGHE As String,  _
                    ByVal UM As String,  _
                    ByVal QTRIGHE As Decimal,  _
                    ByVal PREZZORIGHE As Decimal,  _
                    ByVal SCONTORIGHE1 As Decimal,  _
                    ByVal SCONTORIGHE2 As Decimal,  _
                    ByVal SCONTORIGHE3 As Decimal,  _
                    ByVal SCONTORIGHE4 As Decimal,  _
                    ByVal SCONTORIGHE5 As Decimal,  _
                    ByVal SCONTORIGHE6 As Decimal,  _
                    ByVal SCONTORIGHE7 As Decimal,  _
                    ByVal SCONTORIGHE8 As Decimal,  _
                    ByVal SCONTORIGHE9 As Decimal,  _
                    ByVal SCONTONCRIGHE As Decimal,  _
                    ByVal IMPORTORIGHE As Decimal,  _
                    ByVal VALOFF As String,  _
                    ByVal TOTOFF As Decimal,  _
                    ByVal USERCREAZIONE As String,  _
                    ByVal VASCONTOPAG As Decimal,  _
                    ByVal CHIAVEOFFERTA As Integer,  _
                    ByVal CHIAVERIGA As Integer,  _
                    ByVal DATARIFCLIE As Integer,  _
                    ByVal REVOFF As String,  _
                    ByVal IMBOFF As String,  _
                    ByVal SCARTOOFF As String,  _
                    ByVal TEMPOFF As String,  _
                    ByVal OGGOFF As String,  _
                    ByVal CLIEOFF As String,  _
                    ByVal VETOFF As String,  _
                    ByVal RIFCLIE As String) As OfferteVenditaRow
            Dim rowOfferteVenditaRow As OfferteVenditaRow = CType(Me.NewRow,OfferteVenditaRow)
            Dim columnValuesArray() As Object = New Object() {RAGIONESOCIALE, RECAPITO1, RECAPITO2, TELEFONO1, TELEFONO2, PARTITAIVA, CAPSOCIALE, CCIAA, RAGCLIEFAT, CODCLIEFAT, PIVACLIEFAT, INDICLIEFAT, CAPCLIEFAT, LOCCLIEFAT, PROVCLIEFAT, NAZCLIEFAT, RAGCLIESPED, CODCLIESPED, PIVACLIESPED, INDICLIESPED, CAPCLIESPED, LOCCLIESPED, PROVCLIESPED, NAZCLIESPED, NUMOff, DATOFF, DESCMPAG, DESCVALUTA, DESCMCONS, DESCMSPED, TESTATANOTE, FONDONOTE, RIGHENOTE, CODART, DESCRIGHE, UM, QTRIGHE, PREZZORIGHE, SCONTORIGHE1, SCONTORIGHE2, SCONTORIGHE3, SCONTORIGHE4, SCONTORIGHE5, SCONTORIGHE6, SCONTORIGHE7, SCONTORIGHE8, SCONTORIGHE9, SCONTONCRIGHE, IMPORTORIGHE, VALOFF, TOTOFF, USERCREAZIONE, VASCONTOPAG, CHIAVEOFFERTA, CHIAVERIGA, DATARIFCLIE, REVOFF, IMBOFF, SCARTOOFF, TEMPOFF, OGGOFF, CLIEOFF, VETOFF, RIFCLIE}
            rowOfferteVenditaRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowOfferteVenditaRow)
            Return rowOfferteVenditaRow
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function FindByCHIAVERIGA(ByVal CHIAVERIGA As Integer) As OfferteVenditaRow
            Return CType(Me.Rows.Find(New Object() {CHIAVERIGA}),OfferteVenditaRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overrides Function Clone() As Global.System.Data.DataTable
            Dim cln As OfferteVenditaDataTable = CType(MyBase.Clone,OfferteVenditaDataTable)
            cln.InitVars
            Return cln
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New OfferteVenditaDataTable()
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub InitVars()
            Me.columnRAGIONESOCIALE = MyBase.Columns("RAGIONESOCIALE")
            Me.columnRECAPITO1 = MyBase.Columns("RECAPITO1")
            Me.columnRECAPITO2 = MyBase.Columns("RECAPITO2")
            Me.columnTELEFONO1 = MyBase.Columns("TELEFONO1")
            Me.columnTELEFONO2 = MyBase.Columns("TELEFONO2")
            Me.columnPARTITAIVA = MyBase.Columns("PARTITAIVA")
            Me.columnCAPSOCIALE = MyBase.Columns("CAPSOCIALE")
            Me.columnCCIAA = MyBase.Columns("CCIAA")
            Me.columnRAGCLIEFAT = MyBase.Columns("RAGCLIEFAT")
            Me.columnCODCLIEFAT = MyBase.Columns("CODCLIEFAT")
            Me.columnPIVACLIEFAT = MyBase.Columns("PIVACLIEFAT")
            Me.columnINDICLIEFAT = MyBase.Columns("INDICLIEFAT")
            Me.columnCAPCLIEFAT = MyBase.Columns("CAPCLIEFAT")
            Me.columnLOCCLIEFAT = MyBase.Columns("LOCCLIEFAT")
            Me.columnPROVCLIEFAT = MyBase.Columns("PROVCLIEFAT")
            Me.columnNAZCLIEFAT = MyBase.Columns("NAZCLIEFAT")
            Me.columnRAGCLIESPED = MyBase.Columns("RAGCLIESPED")
            Me.columnCODCLIESPED = MyBase.Columns("CODCLIESPED")
            Me.columnPIVACLIESPED = MyBase.Columns("PIVACLIESPED")
            Me.columnINDICLIESPED = MyBase.Columns("INDICLIESPED")
            Me.columnCAPCLIESPED = MyBase.Columns("CAPCLIESPED")
            Me.columnLOCCLIESPED = MyBase.Columns("LOCCLIESPED")
            Me.columnPROVCLIESPED = MyBase.Columns("PROVCLIESPED")
            Me.columnNAZCLIESPED = MyBase.Columns("NAZCLIESPED")
            Me.columnNUMOff = MyBase.Columns("NUMOFF")
            Me.columnDATOFF = MyBase.Columns("DATOFF")
            Me.columnDESCMPAG = MyBase.Columns("DESCMPAG")
            Me.columnDESCVALUTA = MyBase.Columns("DESCVALUTA")
            Me.columnDESCMCONS = MyBase.Columns("DESCMCONS")
            Me.columnDESCMSPED = MyBase.Columns("DESCMSPED")
            Me.columnTESTATANOTE = MyBase.Columns("TESTATANOTE")
            Me.columnFONDONOTE = MyBase.Columns("FONDONOTE")
            Me.columnRIGHENOTE = MyBase.Columns("RIGHENOTE")
            Me.columnCODART = MyBase.Columns("CODART")
            Me.columnDESCRIGHE = MyBase.Columns("DESCRIGHE")
            Me.columnUM = MyBase.Columns("UM")
            Me.columnQTRIGHE = MyBase.Columns("QTRIGHE")
            Me.columnPREZZORIGHE = MyBase.Columns("PREZZORIGHE")
            Me.columnSCONTORIGHE1 = MyBase.Columns("SCONTORIGHE1")
            Me.columnSCONTORIGHE2 = MyBase.Columns("SCONTORIGHE2")
            Me.columnSCONTORIGHE3 = MyBase.Columns("SCONTORIGHE3")
            Me.columnSCONTORIGHE4 = MyBase.Columns("SCONTORIGHE4")
            Me.columnSCONTORIGHE5 = MyBase.Columns("SCONTORIGHE5")
            Me.columnSCONTORIGHE6 = MyBase.Columns("SCONTORIGHE6")
            Me.columnSCONTORIGHE7 = MyBase.Columns("SCONTORIGHE7")
            Me.columnSCONTORIGHE8 = MyBase.Columns("SCONTORIGHE8")
            Me.columnSCONTORIGHE9 = MyBase.Columns("SCONTORIGHE9")
            Me.columnSCONTONCRIGHE = MyBase.Columns("SCONTONCRIGHE")
            Me.columnIMPORTORIGHE = MyBase.Columns("IMPORTORIGHE")
            Me.columnVALOFF = MyBase.Columns("VALOFF")
            Me.columnTOTOFF = MyBase.Columns("TOTOFF")
            Me.columnUSERCREAZIONE = MyBase.Columns("USERCREAZIONE")
            Me.columnVASCONTOPAG = MyBase.Columns("VASCONTOPAG")
            Me.columnCHIAVEOFFERTA = MyBase.Columns("CHIAVEOFFERTA")
            Me.columnCHIAVERIGA = MyBase.Columns("CHIAVERIGA")
            Me.columnDATARIFCLIE = MyBase.Columns("DATARIFCLIE")
            Me.columnREVOFF = MyBase.Columns("REVOFF")
            Me.columnIMBOFF = MyBase.Columns("IMBOFF")
            Me.columnSCARTOOFF = MyBase.Columns("SCARTOOFF")
            Me.columnTEMPOFF = MyBase.Columns("TEMPOFF")
            Me.columnOGGOFF = MyBase.Columns("OGGOFF")
            Me.columnCLIEOFF = MyBase.Columns("CLIEOFF")
            Me.columnVETOFF = MyBase.Columns("VETOFF")
            Me.columnRIFCLIE = MyBase.Columns("RIFCLIE")
        End Sub
        
    End Class
    
End Class
