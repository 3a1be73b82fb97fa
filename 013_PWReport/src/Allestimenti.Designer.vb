Option Strict Off
Option Explicit On

Partial Public Class Allestimenti
    Inherits Global.System.Data.DataSet
    
    Partial Public Class AllVenDataTable
        Inherits Global.System.Data.TypedTableBase(Of AllVenRow)
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Private Sub InitClass()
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
            Me.columnCAPSOCIALE = New Global.System.Data.DataColumn("CAPSOCIALE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCAPSOCIALE)
            Me.columnCCIAA = New Global.System.Data.DataColumn("CCIAA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCCIAA)
            Me.columnNUMEROALLESTIMENTO = New Global.System.Data.DataColumn("NUMEROALLESTIMENTO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNUMEROALLESTIMENTO)
            Me.columnDATAALLESTIMENTO = New Global.System.Data.DataColumn("DATAALLESTIMENTO", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDATAALLESTIMENTO)
            Me.columnINTESTATARIO = New Global.System.Data.DataColumn("INTESTATARIO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnINTESTATARIO)
            Me.columnRAGCLIESPED = New Global.System.Data.DataColumn("RAGCLIESPED", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRAGCLIESPED)
            Me.columnCLIEPARTITAIVA = New Global.System.Data.DataColumn("CLIEPARTITAIVA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCLIEPARTITAIVA)
            Me.columnCODICEFISCALE = New Global.System.Data.DataColumn("CODICEFISCALE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCODICEFISCALE)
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
            Me.columnRAGCLIEFATT = New Global.System.Data.DataColumn("RAGCLIEFATT", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRAGCLIEFATT)
            Me.columnCAUSALE = New Global.System.Data.DataColumn("CAUSALE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCAUSALE)
            Me.columnDESCCAUS = New Global.System.Data.DataColumn("DESCCAUS", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDESCCAUS)
            Me.columnMODALITACONSEGNA = New Global.System.Data.DataColumn("MODALITACONSEGNA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMODALITACONSEGNA)
            Me.columnDESCMODCONS = New Global.System.Data.DataColumn("DESCMODCONS", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDESCMODCONS)
            Me.columnMODALITASPEDIZIONE = New Global.System.Data.DataColumn("MODALITASPEDIZIONE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMODALITASPEDIZIONE)
            Me.columnDESCMODSPED = New Global.System.Data.DataColumn("DESCMODSPED", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDESCMODSPED)
            Me.columnMODALITAPAGAMENTO = New Global.System.Data.DataColumn("MODALITAPAGAMENTO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMODALITAPAGAMENTO)
            Me.columnDESCMODPAG = New Global.System.Data.DataColumn("DESCMODPAG", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDESCMODPAG)
            Me.columnASPETTOESTERIOREDEIBENI1 = New Global.System.Data.DataColumn("ASPETTOESTERIOREDEIBENI1", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnASPETTOESTERIOREDEIBENI1)
            Me.columnASPETTOESTERIOREDEIBENI2 = New Global.System.Data.DataColumn("ASPETTOESTERIOREDEIBENI2", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnASPETTOESTERIOREDEIBENI2)
            Me.columnCOLLI = New Global.System.Data.DataColumn("COLLI", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCOLLI)
            Me.columnPESONETTO = New Global.System.Data.DataColumn("PESONETTO", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPESONETTO)
            Me.columnPESOLORDO = New Global.System.Data.DataColumn("PESOLORDO", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPESOLORDO)
            Me.columnDATAORASPEDIZIONE = New Global.System.Data.DataColumn("DATAORASPEDIZIONE", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDATAORASPEDIZIONE)
            Me.columnCHIAVE = New Global.System.Data.DataColumn("CHIAVE", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCHIAVE)
            Me.columnORDINAMENTO = New Global.System.Data.DataColumn("ORDINAMENTO", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnORDINAMENTO)
            Me.columnCODICEARTICOLO = New Global.System.Data.DataColumn("CODICEARTICOLO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCODICEARTICOLO)
            Me.columnDESCRIZIONEARTICOLO = New Global.System.Data.DataColumn("DESCRIZIONEARTICOLO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDESCRIZIONEARTICOLO)
            Me.columnTIPORIGA = New Global.System.Data.DataColumn("TIPORIGA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTIPORIGA)
            Me.columnUM = New Global.System.Data.DataColumn("UM", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnUM)
            Me.columnQUANTITA = New Global.System.Data.DataColumn("QUANTITA", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnQUANTITA)
            Me.columnUMVEN = New Global.System.Data.DataColumn("UMVEN", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnUMVEN)
            Me.columnQTAVEN = New Global.System.Data.DataColumn("QTAVEN", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnQTAVEN)
            Me.columnDATACONSEGNARICHIESTA = New Global.System.Data.DataColumn("DATACONSEGNARICHIESTA", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDATACONSEGNARICHIESTA)
            Me.columnNOTARIGA = New Global.System.Data.DataColumn("NOTARIGA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNOTARIGA)
            Me.columnNOTATESTATA = New Global.System.Data.DataColumn("NOTATESTATA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNOTATESTATA)
            Me.columnNOTAFONDO = New Global.System.Data.DataColumn("NOTAFONDO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNOTAFONDO)
            Me.columnCOEFFBO = New Global.System.Data.DataColumn("COEFFBO", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCOEFFBO)
            Me.columnCOEFFKG = New Global.System.Data.DataColumn("COEFFKG", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCOEFFKG)
            Me.columnCOEFFM2 = New Global.System.Data.DataColumn("COEFFM2", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCOEFFM2)
            Me.columnCOEFFM3 = New Global.System.Data.DataColumn("COEFFM3", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCOEFFM3)
            Me.columnINDIRIZZOFATT = New Global.System.Data.DataColumn("INDIRIZZOFATT", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnINDIRIZZOFATT)
            Me.columnCIVICOFATT = New Global.System.Data.DataColumn("CIVICOFATT", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCIVICOFATT)
            Me.columnLOCALITAFATT = New Global.System.Data.DataColumn("LOCALITAFATT", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLOCALITAFATT)
            Me.columnPROVINCIAFATT = New Global.System.Data.DataColumn("PROVINCIAFATT", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPROVINCIAFATT)
            Me.columnVETTORERAGIONE = New Global.System.Data.DataColumn("VETTORERAGIONE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnVETTORERAGIONE)
            Me.columnRIFERIMENTICLIENTE = New Global.System.Data.DataColumn("RIFERIMENTICLIENTE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRIFERIMENTICLIENTE)
            Me.columnNUMEROORDINE = New Global.System.Data.DataColumn("NUMEROORDINE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNUMEROORDINE)
            Me.columnREFERENZAPROD = New Global.System.Data.DataColumn("REFERENZAPROD", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnREFERENZAPROD)
            Me.columnMAIL = New Global.System.Data.DataColumn("MAIL", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMAIL)
            Me.columnWEB = New Global.System.Data.DataColumn("WEB", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnWEB)
            Me.columnUTENTECREAZIONE = New Global.System.Data.DataColumn("UTENTECREAZIONE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnUTENTECREAZIONE)
            Me.columnDATACREAZIONEALL = New Global.System.Data.DataColumn("DATACREAZIONEALL", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDATACREAZIONEALL)
            Me.columnDATAORDINE = New Global.System.Data.DataColumn("DATAORDINE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDATAORDINE)
            Me.columnQTAORD = New Global.System.Data.DataColumn("QTAORD", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnQTAORD)
            Me.columnQTABOL = New Global.System.Data.DataColumn("QTABOL", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnQTABOL)
            Me.columnQTAGIACENZA = New Global.System.Data.DataColumn("QTAGIACENZA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnQTAGIACENZA)
            Me.columnQTAALLES = New Global.System.Data.DataColumn("QTAALLES", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnQTAALLES)
            Me.columnTOTALEVOLUME = New Global.System.Data.DataColumn("TOTALEVOLUME", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTOTALEVOLUME)
            Me.columnRAGIONESPED = New Global.System.Data.DataColumn("RAGIONESPED", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRAGIONESPED)
            Me.columnPALLET = New Global.System.Data.DataColumn("PALLET", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPALLET)
            Me.columnRIFERIMENTI = New Global.System.Data.DataColumn("RIFERIMENTI", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRIFERIMENTI)
            Me.columnPESOLORDOPROD = New Global.System.Data.DataColumn("PESOLORDOPROD", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPESOLORDOPROD)
            Me.columnPESONETTOPROD = New Global.System.Data.DataColumn("PESONETTOPROD", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPESONETTOPROD)
            Me.columnVOLUME = New Global.System.Data.DataColumn("VOLUME", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnVOLUME)
            Me.columnRAGIONESOCIALE.MaxLength = 2147483647
            Me.columnRECAPITO1.MaxLength = 2147483647
            Me.columnRECAPITO2.MaxLength = 2147483647
            Me.columnTELEFONO1.MaxLength = 2147483647
            Me.columnTELEFONO2.MaxLength = 2147483647
            Me.columnPARTITAIVA.MaxLength = 2147483647
            Me.columnCAPSOCIALE.MaxLength = 2147483647
            Me.columnCCIAA.MaxLength = 2147483647
            Me.columnNUMEROALLESTIMENTO.AllowDBNull = false
            Me.columnNUMEROALLESTIMENTO.MaxLength = 10
            Me.columnDATAALLESTIMENTO.AllowDBNull = false
            Me.columnINTESTATARIO.AllowDBNull = false
            Me.columnINTESTATARIO.MaxLength = 10
            Me.columnRAGCLIESPED.MaxLength = 255
            Me.columnCLIEPARTITAIVA.MaxLength = 20
            Me.columnCODICEFISCALE.MaxLength = 20
            Me.columnINDIRIZZO.ReadOnly = true
            Me.columnINDIRIZZO.MaxLength = 100
            Me.columnCIVICO.ReadOnly = true
            Me.columnCIVICO.MaxLength = 20
            Me.columnLOCALITA.ReadOnly = true
            Me.columnLOCALITA.MaxLength = 50
            Me.columnPROVINCIA.ReadOnly = true
            Me.columnPROVINCIA.MaxLength = 20
            Me.columnTELEFONO.ReadOnly = true
            Me.columnTELEFONO.MaxLength = 50
            Me.columnRAGCLIEFATT.MaxLength = 255
            Me.columnCAUSALE.AllowDBNull = false
            Me.columnCAUSALE.MaxLength = 20
            Me.columnDESCCAUS.ReadOnly = true
            Me.columnDESCCAUS.MaxLength = 255
            Me.columnMODALITACONSEGNA.AllowDBNull = false
            Me.columnMODALITACONSEGNA.MaxLength = 20
            Me.columnDESCMODCONS.ReadOnly = true
            Me.columnDESCMODCONS.MaxLength = 255
            Me.columnMODALITASPEDIZIONE.AllowDBNull = false
            Me.columnMODALITASPEDIZIONE.MaxLength = 20
            Me.columnDESCMODSPED.ReadOnly = true
            Me.columnDESCMODSPED.MaxLength = 255
            Me.columnMODALITAPAGAMENTO.AllowDBNull = false
            Me.columnMODALITAPAGAMENTO.MaxLength = 20
            Me.columnDESCMODPAG.ReadOnly = true
            Me.columnDESCMODPAG.MaxLength = 255
            Me.columnASPETTOESTERIOREDEIBENI1.AllowDBNull = false
            Me.columnASPETTOESTERIOREDEIBENI1.MaxLength = 255
            Me.columnASPETTOESTERIOREDEIBENI2.AllowDBNull = false
            Me.columnASPETTOESTERIOREDEIBENI2.MaxLength = 20
            Me.columnCOLLI.AllowDBNull = false
            Me.columnPESONETTO.AllowDBNull = false
            Me.columnCHIAVE.AllowDBNull = false
            Me.columnORDINAMENTO.AllowDBNull = false
            Me.columnCODICEARTICOLO.AllowDBNull = false
            Me.columnCODICEARTICOLO.MaxLength = 255
            Me.columnDESCRIZIONEARTICOLO.AllowDBNull = false
            Me.columnDESCRIZIONEARTICOLO.MaxLength = 255
            Me.columnTIPORIGA.AllowDBNull = false
            Me.columnTIPORIGA.MaxLength = 1
            Me.columnUM.AllowDBNull = false
            Me.columnUM.MaxLength = 20
            Me.columnQUANTITA.AllowDBNull = false
            Me.columnUMVEN.AllowDBNull = false
            Me.columnUMVEN.MaxLength = 20
            Me.columnQTAVEN.AllowDBNull = false
            Me.columnDATACONSEGNARICHIESTA.AllowDBNull = false
            Me.columnNOTARIGA.ReadOnly = true
            Me.columnNOTARIGA.MaxLength = 8000
            Me.columnNOTATESTATA.ReadOnly = true
            Me.columnNOTATESTATA.MaxLength = 8000
            Me.columnNOTAFONDO.ReadOnly = true
            Me.columnNOTAFONDO.MaxLength = 8000
            Me.columnCOEFFBO.ReadOnly = true
            Me.columnCOEFFKG.ReadOnly = true
            Me.columnCOEFFM2.ReadOnly = true
            Me.columnCOEFFM3.ReadOnly = true
            Me.columnPALLET.DefaultValue = CType(0,Decimal)
            Me.columnPESOLORDOPROD.DefaultValue = CType(0,Decimal)
            Me.columnPESONETTOPROD.DefaultValue = CType(0,Decimal)
            Me.columnVOLUME.DefaultValue = CType(0,Decimal)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function NewAllVenRow() As AllVenRow
            Return CType(Me.NewRow,AllVenRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New AllVenRow(builder)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(AllVenRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            If (Not (Me.AllVenRowChangedEvent) Is Nothing) Then
                RaiseEvent AllVenRowChanged(Me, New AllVenRowChangeEvent(CType(e.Row,AllVenRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            If (Not (Me.AllVenRowChangingEvent) Is Nothing) Then
                RaiseEvent AllVenRowChanging(Me, New AllVenRowChangeEvent(CType(e.Row,AllVenRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            If (Not (Me.AllVenRowDeletedEvent) Is Nothing) Then
                RaiseEvent AllVenRowDeleted(Me, New AllVenRowChangeEvent(CType(e.Row,AllVenRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            If (Not (Me.AllVenRowDeletingEvent) Is Nothing) Then
                RaiseEvent AllVenRowDeleting(Me, New AllVenRowChangeEvent(CType(e.Row,AllVenRow), e.Action))
            End If
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub RemoveAllVenRow(ByVal row As AllVenRow)
            Me.Rows.Remove(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Shared Function GetTypedTableSchema(ByVal xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
            Dim type As Global.System.Xml.Schema.XmlSchemaComplexType = New Global.System.Xml.Schema.XmlSchemaComplexType
            Dim sequence As Global.System.Xml.Schema.XmlSchemaSequence = New Global.System.Xml.Schema.XmlSchemaSequence
            Dim ds As Allestimenti = New Allestimenti
            Dim any1 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny
            any1.Namespace = "http://www.w3.org/2001/XMLSchema"
            any1.MinOccurs = New Decimal(0)
            any1.MaxOccurs = Decimal.MaxValue
            any1.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any1)
            Dim any2 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny
            any2.Namespace = "urn:schemas-microsoft-com:xml-diffgram-v1"
            any2.MinOccurs = New Decimal(1)
            any2.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any2)
            Dim attribute1 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute
            attribute1.Name = "namespace"
            attribute1.FixedValue = ds.Namespace
            type.Attributes.Add(attribute1)
            Dim attribute2 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute
            attribute2.Name = "tableTypeName"
            attribute2.FixedValue = "AllVenDataTable"
            type.Attributes.Add(attribute2)
            type.Particle = sequence
            Dim dsSchema As Global.System.Xml.Schema.XmlSchema = ds.GetSchemaSerializable
            If xs.Contains(dsSchema.TargetNamespace) Then
                Dim s1 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream
                Dim s2 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream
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
    Partial Public Class IMBALLIDataTable
        Inherits Global.System.Data.TypedTableBase(Of IMBALLIRow)
        
        Private columnCHIAVERIGAALLESTIMENTO As Global.System.Data.DataColumn
        
        Private columnQUANTITAIMBALLI As Global.System.Data.DataColumn
        
        Private columnPRODDESC As Global.System.Data.DataColumn
        
        Private columnQUANTITAASSEGNATA As Global.System.Data.DataColumn
        
        Private columnCODICECOMPONENTE As Global.System.Data.DataColumn
        
        Private columnTIPOCOMPONENTE As Global.System.Data.DataColumn
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Sub New()
            MyBase.New
            Me.TableName = "IMBALLI"
            Me.BeginInit
            Me.InitClass
            Me.EndInit
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Friend Sub New(ByVal table As Global.System.Data.DataTable)
            MyBase.New
            Me.TableName = table.TableName
            If (table.CaseSensitive <> table.DataSet.CaseSensitive) Then
                Me.CaseSensitive = table.CaseSensitive
            End If
            If (table.Locale.ToString <> table.DataSet.Locale.ToString) Then
                Me.Locale = table.Locale
            End If
            If (table.Namespace <> table.DataSet.Namespace) Then
                Me.Namespace = table.Namespace
            End If
            Me.Prefix = table.Prefix
            Me.MinimumCapacity = table.MinimumCapacity
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            Me.InitVars
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CHIAVERIGAALLESTIMENTOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCHIAVERIGAALLESTIMENTO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property QUANTITAIMBALLIColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnQUANTITAIMBALLI
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property PRODDESCColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPRODDESC
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property QUANTITAASSEGNATAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnQUANTITAASSEGNATA
            End Get
        End Property
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event IMBALLIRowChanging As IMBALLIRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event IMBALLIRowChanged As IMBALLIRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event IMBALLIRowDeleting As IMBALLIRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Event IMBALLIRowDeleted As IMBALLIRowChangeEventHandler
        
    End Class
    
End Class
