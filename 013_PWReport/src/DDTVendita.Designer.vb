Option Strict Off
Option Explicit On

Partial Public Class DDTVendita
    Inherits Global.System.Data.DataSet
    
    Partial Public Class DatiDataTable
        Inherits Global.System.Data.TypedTableBase(Of DatiRow)
        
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
            Me.columnINTESTATARIO = MyBase.Columns("INTESTATARIO")
            Me.columnRAGCLIESPED = MyBase.Columns("RAGCLIESPED")
            Me.columnPARTIVACLIESPED = MyBase.Columns("PARTIVACLIESPED")
            Me.columnCODFISCCLIESPED = MyBase.Columns("CODFISCCLIESPED")
            Me.columnRAGCLIEFATT = MyBase.Columns("RAGCLIEFATT")
            Me.columnDESCCAUS = MyBase.Columns("DESCCAUS")
            Me.columnDESCMODCONS = MyBase.Columns("DESCMODCONS")
            Me.columnDESCMODSPED = MyBase.Columns("DESCMODSPED")
            Me.columnDESCMODPAG = MyBase.Columns("DESCMODPAG")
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
            Me.columnUMVEN = MyBase.Columns("UMVEN")
            Me.columnQTAVEN = MyBase.Columns("QTAVEN")
            Me.columnCCIAA = MyBase.Columns("CCIAA")
            Me.columnCAPSOCIALE = MyBase.Columns("CAPSOCIALE")
            Me.columnNOTARIGA = MyBase.Columns("NOTARIGA")
            Me.columnNOTATESTATA = MyBase.Columns("NOTATESTATA")
            Me.columnNOTAFONDO = MyBase.Columns("NOTAFONDO")
            Me.columnDATAORASPEDIZIONE = MyBase.Columns("DATAORASPEDIZIONE")
            Me.columnCAUSALE = MyBase.Columns("CAUSALE")
            Me.columnMODALITACONSEGNA = MyBase.Columns("MODALITACONSEGNA")
            Me.columnMODALITASPEDIZIONE = MyBase.Columns("MODALITASPEDIZIONE")
            Me.columnMODALITAPAGAMENTO = MyBase.Columns("MODALITAPAGAMENTO")
            Me.columnINDIRIZZO = MyBase.Columns("INDIRIZZO")
            Me.columnCIVICO = MyBase.Columns("CIVICO")
            Me.columnLOCALITA = MyBase.Columns("LOCALITA")
            Me.columnPROVINCIA = MyBase.Columns("PROVINCIA")
            Me.columnTELEFONO = MyBase.Columns("TELEFONO")
            Me.columnINDIRIZZOFATT = MyBase.Columns("INDIRIZZOFATT")
            Me.columnCIVICOFATT = MyBase.Columns("CIVICOFATT")
            Me.columnLOCALITAFATT = MyBase.Columns("LOCALITAFATT")
            Me.columnPROVINCIAFATT = MyBase.Columns("PROVINCIAFATT")
            Me.columnCAP = MyBase.Columns("CAP")
            Me.columnCAPFATT = MyBase.Columns("CAPFATT")
            Me.columnVETTOREINDIRIZZO = MyBase.Columns("VETTOREINDIRIZZO")
            Me.columnVETTORECIVICO = MyBase.Columns("VETTORECIVICO")
            Me.columnVETTORELOCALITA = MyBase.Columns("VETTORELOCALITA")
            Me.columnVETTOREPROVINCIA = MyBase.Columns("VETTOREPROVINCIA")
            Me.columnVETTORERAGIONE = MyBase.Columns("VETTORERAGIONE")
            Me.columnTELEFONOFATT = MyBase.Columns("TELEFONOFATT")
            Me.columnCOLLISFUSI = MyBase.Columns("COLLISFUSI")
            Me.columnPALLET = MyBase.Columns("PALLET")
            Me.columnPARTIVACLIEFATT = MyBase.Columns("PARTIVACLIEFATT")
            Me.columnCODFISCCLIEFATT = MyBase.Columns("CODFISCCLIEFATT")
            Me.columnAIRP_CODSMALTIMENTOMANDRINO = MyBase.Columns("AIRP_CODSMALTIMENTOMANDRINO")
            Me.columnAIRP_CODSMALTIMENTOPRODOTTO = MyBase.Columns("AIRP_CODSMALTIMENTOPRODOTTO")
            Me.columnAIRP_CODSMALTIMENTOSACCO = MyBase.Columns("AIRP_CODSMALTIMENTOSACCO")
            Me.columnRIFERIMENTICLIENTE = MyBase.Columns("RIFERIMENTICLIENTE")
            Me.columnDATARIFERIMENTICLIENTE = MyBase.Columns("DATARIFERIMENTICLIENTE")
            Me.columnLOTTIESTERNI = MyBase.Columns("LOTTIESTERNI")
            Me.columnVETTORECAP = MyBase.Columns("VETTORECAP")
            Me.columnDETTAGLIRITIRO = MyBase.Columns("DETTAGLIRITIRO")
            Me.columnPEZZICONF = MyBase.Columns("PEZZICONF")
            Me.columnLIVELLOPROD = MyBase.Columns("LIVELLOPROD")
            Me.columnHARP_QTAPREL = MyBase.Columns("HARP_QTAPREL")
            Me.columnHARP_LOTTO = MyBase.Columns("HARP_LOTTO")
            Me.columnTOTALEVOLUME = MyBase.Columns("TOTALEVOLUME")
            Me.columnORDINAMENTO = MyBase.Columns("ORDINAMENTO")
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Private Sub InitClass()
            Me.columnCHIAVE = New Global.System.Data.DataColumn("CHIAVE", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCHIAVE)
            Me.columnCHIAVEDDT = New Global.System.Data.DataColumn("CHIAVEDDT", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCHIAVEDDT)
            Me.columnRAGIONESOCIALE = New Global.System.Data.DataColumn("RAGIONESOCIALE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRAGIONESOCIALE)
            Me.columnRECAPITO1 = New Global.System.Data.DataColumn("RECAPITO1", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRECAPITO1)
            Me.columnRECAPITO2 = New Global.System.Data.DataColumn("RECAPITO2", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRECAPITO2)
            Me.columnTELEFONO1 = New Global.System.Data.DataColumn("TELEFONO1", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTELEFONO1)
            Me.columnTELEFONO2 = New Global.System.Data.DataColumn("TELEFONO2", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTELEFONO2)
            Me.columnPARTITAIVA = New Global.System.Data.DataColumn("PARTITAIVA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPARTITAIVA)
            Me.columnCODICEFISCALE = New Global.System.Data.DataColumn("CODICEFISCALE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCODICEFISCALE)
            Me.columnNUMERODDT = New Global.System.Data.DataColumn("NUMERODDT", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNUMERODDT)
            Me.columnDATADDT = New Global.System.Data.DataColumn("DATADDT", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDATADDT)
            Me.columnINTESTATARIO = New Global.System.Data.DataColumn("INTESTATARIO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnINTESTATARIO)
            Me.columnRAGCLIESPED = New Global.System.Data.DataColumn("RAGCLIESPED", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRAGCLIESPED)
            Me.columnPARTIVACLIESPED = New Global.System.Data.DataColumn("PARTIVACLIESPED", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPARTIVACLIESPED)
            Me.columnCODFISCCLIESPED = New Global.System.Data.DataColumn("CODFISCCLIESPED", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCODFISCCLIESPED)
            Me.columnRAGCLIEFATT = New Global.System.Data.DataColumn("RAGCLIEFATT", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRAGCLIEFATT)
            Me.columnDESCCAUS = New Global.System.Data.DataColumn("DESCCAUS", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDESCCAUS)
            Me.columnDESCMODCONS = New Global.System.Data.DataColumn("DESCMODCONS", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDESCMODCONS)
            Me.columnDESCMODSPED = New Global.System.Data.DataColumn("DESCMODSPED", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDESCMODSPED)
            Me.columnDESCMODPAG = New Global.System.Data.DataColumn("DESCMODPAG", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDESCMODPAG)
            Me.columnASPETTOESTERIOREDEIBENI1 = New Global.System.Data.DataColumn("ASPETTOESTERIOREDEIBENI1", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnASPETTOESTERIOREDEIBENI1)
            Me.columnASPETTOESTERIOREDEIBENI2 = New Global.System.Data.DataColumn("ASPETTOESTERIOREDEIBENI2", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnASPETTOESTERIOREDEIBENI2)
            Me.columnCOLLI = New Global.System.Data.DataColumn("COLLI", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCOLLI)
            Me.columnPESONETTO = New Global.System.Data.DataColumn("PESONETTO", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPESONETTO)
            Me.columnPESOLORDO = New Global.System.Data.DataColumn("PESOLORDO", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPESOLORDO)
            Me.columnCODICEARTICOLO = New Global.System.Data.DataColumn("CODICEARTICOLO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCODICEARTICOLO)
            Me.columnDESCRIZIONEARTICOLO = New Global.System.Data.DataColumn("DESCRIZIONEARTICOLO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDESCRIZIONEARTICOLO)
            Me.columnTIPORIGA = New Global.System.Data.DataColumn("TIPORIGA", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTIPORIGA)
            Me.columnUM = New Global.System.Data.DataColumn("UM", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnUM)
            Me.columnQUANTITA = New Global.System.Data.DataColumn("QUANTITA", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnQUANTITA)
            Me.columnUMVEN = New Global.System.Data.DataColumn("UMVEN", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnUMVEN)
            Me.columnQTAVEN = New Global.System.Data.DataColumn("QTAVEN", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnQTAVEN)
            Me.columnCCIAA = New Global.System.Data.DataColumn("CCIAA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCCIAA)
            Me.columnCAPSOCIALE = New Global.System.Data.DataColumn("CAPSOCIALE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCAPSOCIALE)
            Me.columnNOTARIGA = New Global.System.Data.DataColumn("NOTARIGA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNOTARIGA)
            Me.columnNOTATESTATA = New Global.System.Data.DataColumn("NOTATESTATA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNOTATESTATA)
            Me.columnNOTAFONDO = New Global.System.Data.DataColumn("NOTAFONDO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNOTAFONDO)
            Me.columnDATAORASPEDIZIONE = New Global.System.Data.DataColumn("DATAORASPEDIZIONE", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDATAORASPEDIZIONE)
            Me.columnCAUSALE = New Global.System.Data.DataColumn("CAUSALE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCAUSALE)
            Me.columnMODALITACONSEGNA = New Global.System.Data.DataColumn("MODALITACONSEGNA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMODALITACONSEGNA)
            Me.columnMODALITASPEDIZIONE = New Global.System.Data.DataColumn("MODALITASPEDIZIONE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMODALITASPEDIZIONE)
            Me.columnMODALITAPAGAMENTO = New Global.System.Data.DataColumn("MODALITAPAGAMENTO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMODALITAPAGAMENTO)
            Me.columnINDIRIZZO = New Global.System.Data.DataColumn("INDIRIZZO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnINDIRIZZO)
            Me.columnCIVICO = New Global.System.Data.DataColumn("CIVICO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCIVICO)
            Me.columnLOCALITA = New Global.System.Data.DataColumn("LOCALITA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLOCALITA)
            Me.columnPROVINCIA = New Global.System.Data.DataColumn("PROVINCIA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPROVINCIA)
            Me.columnTELEFONO = New Global.System.Data.DataColumn("TELEFONO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTELEFONO)
            Me.columnINDIRIZZOFATT = New Global.System.Data.DataColumn("INDIRIZZOFATT", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnINDIRIZZOFATT)
            Me.columnCIVICOFATT = New Global.System.Data.DataColumn("CIVICOFATT", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCIVICOFATT)
            Me.columnLOCALITAFATT = New Global.System.Data.DataColumn("LOCALITAFATT", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLOCALITAFATT)
            Me.columnPROVINCIAFATT = New Global.System.Data.DataColumn("PROVINCIAFATT", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPROVINCIAFATT)
            Me.columnCAP = New Global.System.Data.DataColumn("CAP", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCAP)
            Me.columnCAPFATT = New Global.System.Data.DataColumn("CAPFATT", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCAPFATT)
            Me.columnVETTOREINDIRIZZO = New Global.System.Data.DataColumn("VETTOREINDIRIZZO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnVETTOREINDIRIZZO)
            Me.columnVETTORECIVICO = New Global.System.Data.DataColumn("VETTORECIVICO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnVETTORECIVICO)
            Me.columnVETTORELOCALITA = New Global.System.Data.DataColumn("VETTORELOCALITA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnVETTORELOCALITA)
            Me.columnVETTOREPROVINCIA = New Global.System.Data.DataColumn("VETTOREPROVINCIA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnVETTOREPROVINCIA)
            Me.columnVETTORERAGIONE = New Global.System.Data.DataColumn("VETTORERAGIONE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnVETTORERAGIONE)
            Me.columnTELEFONOFATT = New Global.System.Data.DataColumn("TELEFONOFATT", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTELEFONOFATT)
            Me.columnCOLLISFUSI = New Global.System.Data.DataColumn("COLLISFUSI", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCOLLISFUSI)
            Me.columnPALLET = New Global.System.Data.DataColumn("PALLET", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPALLET)
            Me.columnPARTIVACLIEFATT = New Global.System.Data.DataColumn("PARTIVACLIEFATT", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPARTIVACLIEFATT)
            Me.columnCODFISCCLIEFATT = New Global.System.Data.DataColumn("CODFISCCLIEFATT", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCODFISCCLIEFATT)
            Me.columnAIRP_CODSMALTIMENTOMANDRINO = New Global.System.Data.DataColumn("AIRP_CODSMALTIMENTOMANDRINO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAIRP_CODSMALTIMENTOMANDRINO)
            Me.columnAIRP_CODSMALTIMENTOPRODOTTO = New Global.System.Data.DataColumn("AIRP_CODSMALTIMENTOPRODOTTO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAIRP_CODSMALTIMENTOPRODOTTO)
            Me.columnAIRP_CODSMALTIMENTOSACCO = New Global.System.Data.DataColumn("AIRP_CODSMALTIMENTOSACCO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAIRP_CODSMALTIMENTOSACCO)
            Me.columnRIFERIMENTICLIENTE = New Global.System.Data.DataColumn("RIFERIMENTICLIENTE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRIFERIMENTICLIENTE)
            Me.columnDATARIFERIMENTICLIENTE = New Global.System.Data.DataColumn("DATARIFERIMENTICLIENTE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDATARIFERIMENTICLIENTE)
            Me.columnLOTTIESTERNI = New Global.System.Data.DataColumn("LOTTIESTERNI", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLOTTIESTERNI)
            Me.columnVETTORECAP = New Global.System.Data.DataColumn("VETTORECAP", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnVETTORECAP)
            Me.columnDETTAGLIRITIRO = New Global.System.Data.DataColumn("DETTAGLIRITIRO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDETTAGLIRITIRO)
            Me.columnPEZZICONF = New Global.System.Data.DataColumn("PEZZICONF", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPEZZICONF)
            Me.columnLIVELLOPROD = New Global.System.Data.DataColumn("LIVELLOPROD", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLIVELLOPROD)
            Me.columnHARP_QTAPREL = New Global.System.Data.DataColumn("HARP_QTAPREL", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnHARP_QTAPREL)
            Me.columnHARP_LOTTO = New Global.System.Data.DataColumn("HARP_LOTTO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnHARP_LOTTO)
            Me.columnTOTALEVOLUME = New Global.System.Data.DataColumn("TOTALEVOLUME", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTOTALEVOLUME)
            Me.columnORDINAMENTO = New Global.System.Data.DataColumn("ORDINAMENTO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnORDINAMENTO)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function NewDatiRow() As DatiRow
            Return CType(Me.NewRow,DatiRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New DatiRow(builder)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(DatiRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            If (Not (Me.DatiRowChangedEvent) Is Nothing) Then
                RaiseEvent DatiRowChanged(Me, New DatiRowChangeEvent(CType(e.Row,DatiRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            If (Not (Me.DatiRowChangingEvent) Is Nothing) Then
                RaiseEvent DatiRowChanging(Me, New DatiRowChangeEvent(CType(e.Row,DatiRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            If (Not (Me.DatiRowDeletedEvent) Is Nothing) Then
                RaiseEvent DatiRowDeleted(Me, New DatiRowChangeEvent(CType(e.Row,DatiRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            If (Not (Me.DatiRowDeletingEvent) Is Nothing) Then
                RaiseEvent DatiRowDeleting(Me, New DatiRowChangeEvent(CType(e.Row,DatiRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub RemoveDatiRow(ByVal row As DatiRow)
            Me.Rows.Remove(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Shared Function GetTypedTableSchema(ByVal xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
            Dim type As Global.System.Xml.Schema.XmlSchemaComplexType = New Global.System.Xml.Schema.XmlSchemaComplexType()
            Dim sequence As Global.System.Xml.Schema.XmlSchemaSequence = New Global.System.Xml.Schema.XmlSchemaSequence()
            Dim ds As DDTVendita = New DDTVendita()
            Dim any1 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
            any1.Namespace = "http://www.w3.org/2001/XMLSchema"
            any1.MinOccurs = New Decimal(0)
            any1.MaxOccurs = Decimal.MaxValue
            any1.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any1)
            Dim any2 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
            any2.Namespace = "urn:schemas-microsoft-com:xml-diffgram-v1"
            any2.MinOccurs = New Decimal(1)
            any2.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any2)
            Dim attribute1 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute()
            attribute1.Name = "namespace"
            attribute1.FixedValue = ds.Namespace
            type.Attributes.Add(attribute1)
            Dim attribute2 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute()
            attribute2.Name = "tableTypeName"
            attribute2.FixedValue = "DatiDataTable"
            type.Attributes.Add(attribute2)
            type.Particle = sequence
            Dim dsSchema As Global.System.Xml.Schema.XmlSchema = ds.GetSchemaSerializable
            If xs.Contains(dsSchema.TargetNamespace) Then
                Dim s1 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
                Dim s2 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
                Try 
                    Dim schema As Global.System.Xml.Schema.XmlSchema = Nothing
                    dsSchema.Write(s1)
                    Dim schemas As Global.System.Collections.IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator
                    Do While schemas.MoveNext
                        schema = CType(schemas.Current,Global.System.Xml.Schema.XmlSchema)
                        s2.SetLength(0)
                        schema.Write(s2)
                        If (s1.Length = s2.Length) Then
                            s1.Position = 0
                            s2.Position = 0
                            
                            Do While ((s1.Position <> s1.Length)  _
                                        AndAlso (s1.ReadByte = s2.ReadByte))
                                
                                
                            Loop
                            If (s1.Position = s1.Length) Then
                                Return type
                            End If
                        End If
                        
                    Loop
                Finally
                    If (Not (s1) Is Nothing) Then
                        s1.Close
                    End If
                    If (Not (s2) Is Nothing) Then
                        s2.Close
                    End If
                End Try
            End If
            xs.Add(dsSchema)
            Return type
        End Function
    End Class
    
    '''<summary>
    '''Represents the strongly named DataTable class.
    '''</summary>
    <Global.System.Serializable(),  _
     Global.System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedTableSchema")>  _
    Partial Public Class NoteTestataDataTable
        Inherits Global.System.Data.TypedTableBase(Of NoteTestataRow)
        
        Private columnCHIAVEDDT As Global.System.Data.DataColumn
        
        Private columnNOTA As Global.System.Data.DataColumn
        
        Private columnPOSIZIONE As Global.System.Data.DataColumn
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub New()
            MyBase.New
            Me.TableName = "NoteTestata"
            Me.BeginInit
            Me.InitClass
            Me.EndInit
        End Sub
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event NoteTestataRowChanging As NoteTestataRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event NoteTestataRowChanged As NoteTestataRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event NoteTestataRowDeleting As NoteTestataRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event NoteTestataRowDeleted As NoteTestataRowChangeEventHandler
        
    End Class
    
End Class
