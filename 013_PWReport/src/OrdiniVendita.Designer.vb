Option Strict Off
Option Explicit On

Partial Public Class OrdiniVendita
    Inherits Global.System.Data.DataSet
    
    Partial Public Class OrdiniVenditaDataTable
        Inherits Global.System.Data.TypedTableBase(Of OrdiniVenditaRow)
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function AddOrdiniVenditaRow( _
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
                    ByVal CIVICOCLIESPED As String,  _
                    ByVal INDICLIESPED As String,  _
                    ByVal CAPCLIESPED As String,  _
                    ByVal LOCCLIESPED As String,  _
                    ByVal PROVCLIESPED As String,  _
                    ByVal NAZCLIESPED As String,  _
                    ByVal NUMORD As String,  _
                    ByVal DATORD As String,  _
                    ByVal DESCMPAG As String,  _
                    ByVal SCPAG As Decimal,  _
                    ByVal DESCCAUSALE As String,  _
                    ByVal DESCVALUTA As String,  _
                    ByVal DESCMCONS As String,  _
                    ByVal DESCMSPED As String,  _
                    ByVal TESTATANOTE As String,  _
                    ByVal FONDONOTE As String,  _
                    ByVal RIGHENOTE As String,  _
                    ByVal RIFCLIE As String,  _
                    ByVal CODART As String,  _
                    ByVal DESCRIGHE As String,  _
                    ByVal DATACONS As String,  _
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
                    ByVal VALORD As String,  _
                    ByVal OMAGGIO As Boolean,  _
                    ByVal IMPORTOCALC As Decimal,  _
                    ByVal ALIQUOTA As Decimal,  _
                    ByVal TOTORD As Decimal,  _
                    ByVal USERCREAZIONE As String,  _
                    ByVal VASCONTOPAG As Decimal,  _
                    ByVal CHIAVEORDINE As Integer,  _
                    ByVal CHIAVERIGA As Integer,  _
                    ByVal DATARIFCLIE As Integer,  _
                    ByVal CIVICOCLIEFAT As String,  _
                    ByVal EAN13 As String,  _
                    ByVal ALTEZZA As Decimal,  _
                    ByVal LUNGHEZZA As Decimal,  _
                    ByVal LARGHEZZA As Decimal,  _
                    ByVal DIMENSIONI As String,  _
                    ByVal VOLUME As Decimal,  _
                    ByVal TIPORIGA As Integer,  _
                    ByVal ORDINAMENTO As Short,  _
                    ByVal CODREFERENZA As String,  _
                    ByVal IMPORTORIGHECLASSICHE As Decimal,  _
                    ByVal IMPORTORIGHESETRASPORTO As Decimal,  _
                    ByVal AGENTE As String,  _
                    ByVal AGENTEDESC As String,  _
                    ByVal GROUPRIFERIMENTICLIENTE As String,  _
                    ByVal GROUPAGENTI As String,  _
                    ByVal LINEATO As String,  _
                    ByVal CODMCONS As String,  _
                    ByVal CODMSPED As String,  _
                    ByVal MAIL1 As String,  _
                    ByVal MAIL2 As String,  _
                    ByVal WEB As String,  _
                    ByVal REA As String,  _
                    ByVal REGISTROIMP As String,  _
                    ByVal BANCAAPPOGGIO As String,  _
                    ByVal DESCBANCAAPPOGGIO As String) As OrdiniVenditaRow
            Dim rowOrdiniVenditaRow As OrdiniVenditaRow = CType(Me.NewRow,OrdiniVenditaRow)
            Dim columnValuesArray() As Object = New Object() {RAGIONESOCIALE, RECAPITO1, RECAPITO2, TELEFONO1, TELEFONO2, PARTITAIVA, CAPSOCIALE, CCIAA, RAGCLIEFAT, CODCLIEFAT, PIVACLIEFAT, INDICLIEFAT, CAPCLIEFAT, LOCCLIEFAT, PROVCLIEFAT, NAZCLIEFAT, RAGCLIESPED, CODCLIESPED, PIVACLIESPED, CIVICOCLIESPED, INDICLIESPED, CAPCLIESPED, LOCCLIESPED, PROVCLIESPED, NAZCLIESPED, NUMORD, DATORD, DESCMPAG, SCPAG, DESCCAUSALE, DESCVALUTA, DESCMCONS, DESCMSPED, TESTATANOTE, FONDONOTE, RIGHENOTE, RIFCLIE, CODART, DESCRIGHE, DATACONS, UM, QTRIGHE, PREZZORIGHE, SCONTORIGHE1, SCONTORIGHE2, SCONTORIGHE3, SCONTORIGHE4, SCONTORIGHE5, SCONTORIGHE6, SCONTORIGHE7, SCONTORIGHE8, SCONTORIGHE9, SCONTONCRIGHE, IMPORTORIGHE, VALORD, OMAGGIO, IMPORTOCALC, ALIQUOTA, TOTORD, USERCREAZIONE, VASCONTOPAG, CHIAVEORDINE, CHIAVERIGA, DATARIFCLIE, CIVICOCLIEFAT, EAN13, ALTEZZA, LUNGHEZZA, LARGHEZZA, DIMENSIONI, VOLUME, TIPORIGA, ORDINAMENTO, CODREFERENZA, IMPORTORIGHECLASSICHE, IMPORTORIGHESETRASPORTO, AGENTE, AGENTEDESC, GROUPRIFERIMENTICLIENTE, GROUPAGENTI, LINEATO, CODMCONS, CODMSPED, MAIL1, MAIL2, WEB, REA, REGISTROIMP, BANCAAPPOGGIO, DESCBANCAAPPOGGIO}
            rowOrdiniVenditaRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowOrdiniVenditaRow)
            Return rowOrdiniVenditaRow
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Function FindByCHIAVERIGA(ByVal CHIAVERIGA As Integer) As OrdiniVenditaRow
            Return CType(Me.Rows.Find(New Object() {CHIAVERIGA}),OrdiniVenditaRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public Overrides Function Clone() As Global.System.Data.DataTable
            Dim cln As OrdiniVenditaDataTable = CType(MyBase.Clone,OrdiniVenditaDataTable)
            cln.InitVars
            Return cln
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New OrdiniVenditaDataTable()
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
            Me.columnCIVICOCLIESPED = MyBase.Columns("CIVICOCLIESPED")
            Me.columnINDICLIESPED = MyBase.Columns("INDICLIESPED")
            Me.columnCAPCLIESPED = MyBase.Columns("CAPCLIESPED")
            Me.columnLOCCLIESPED = MyBase.Columns("LOCCLIESPED")
            Me.columnPROVCLIESPED = MyBase.Columns("PROVCLIESPED")
            Me.columnNAZCLIESPED = MyBase.Columns("NAZCLIESPED")
            Me.columnNUMORD = MyBase.Columns("NUMORD")
            Me.columnDATORD = MyBase.Columns("DATORD")
            Me.columnDESCMPAG = MyBase.Columns("DESCMPAG")
            Me.columnSCPAG = MyBase.Columns("SCPAG")
            Me.columnDESCCAUSALE = MyBase.Columns("DESCCAUSALE")
            Me.columnDESCVALUTA = MyBase.Columns("DESCVALUTA")
            Me.columnDESCMCONS = MyBase.Columns("DESCMCONS")
            Me.columnDESCMSPED = MyBase.Columns("DESCMSPED")
            Me.columnTESTATANOTE = MyBase.Columns("TESTATANOTE")
            Me.columnFONDONOTE = MyBase.Columns("FONDONOTE")
            Me.columnRIGHENOTE = MyBase.Columns("RIGHENOTE")
            Me.columnRIFCLIE = MyBase.Columns("RIFCLIE")
            Me.columnCODART = MyBase.Columns("CODART")
            Me.columnDESCRIGHE = MyBase.Columns("DESCRIGHE")
            Me.columnDATACONS = MyBase.Columns("DATACONS")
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
            Me.columnVALORD = MyBase.Columns("VALORD")
            Me.columnOMAGGIO = MyBase.Columns("OMAGGIO")
            Me.columnIMPORTOCALC = MyBase.Columns("IMPORTOCALC")
            Me.columnALIQUOTA = MyBase.Columns("ALIQUOTA")
            Me.columnTOTORD = MyBase.Columns("TOTORD")
            Me.columnUSERCREAZIONE = MyBase.Columns("USERCREAZIONE")
            Me.columnVASCONTOPAG = MyBase.Columns("VASCONTOPAG")
            Me.columnCHIAVEORDINE = MyBase.Columns("CHIAVEORDINE")
            Me.columnCHIAVERIGA = MyBase.Columns("CHIAVERIGA")
            Me.columnDATARIFCLIE = MyBase.Columns("DATARIFCLIE")
            Me.columnCIVICOCLIEFAT = MyBase.Columns("CIVICOCLIEFAT")
            Me.columnEAN13 = MyBase.Columns("EAN13")
            Me.columnALTEZZA = MyBase.Columns("ALTEZZA")
            Me.columnLUNGHEZZA = MyBase.Columns("LUNGHEZZA")
            Me.columnLARGHEZZA = MyBase.Columns("LARGHEZZA")
            Me.columnDIMENSIONI = MyBase.Columns("DIMENSIONI")
            Me.columnVOLUME = MyBase.Columns("VOLUME")
            Me.columnTIPORIGA = MyBase.Columns("TIPORIGA")
            Me.columnORDINAMENTO = MyBase.Columns("ORDINAMENTO")
            Me.columnCODREFERENZA = MyBase.Columns("CODREFERENZA")
            Me.columnIMPORTORIGHECLASSICHE = MyBase.Columns("IMPORTORIGHECLASSICHE")
            Me.columnIMPORTORIGHESETRASPORTO = MyBase.Columns("IMPORTORIGHESETRASPORTO")
            Me.columnAGENTE = MyBase.Columns("AGENTE")
            Me.columnAGENTEDESC = MyBase.Columns("AGENTEDESC")
            Me.columnGROUPRIFERIMENTICLIENTE = MyBase.Columns("GROUPRIFERIMENTICLIENTE")
            Me.columnGROUPAGENTI = MyBase.Columns("GROUPAGENTI")
            Me.columnLINEATO = MyBase.Columns("LINEATO")
            Me.columnCODMCONS = MyBase.Columns("CODMCONS")
            Me.columnCODMSPED = MyBase.Columns("CODMSPED")
            Me.columnMAIL1 = MyBase.Columns("MAIL1")
            Me.columnMAIL2 = MyBase.Columns("MAIL2")
            Me.columnWEB = MyBase.Columns("WEB")
            Me.columnREA = MyBase.Columns("REA")
            Me.columnREGISTROIMP = MyBase.Columns("REGISTROIMP")
            Me.columnBANCAAPPOGGIO = MyBase.Columns("BANCAAPPOGGIO")
            Me.columnDESCBANCAAPPOGGIO = MyBase.Columns("DESCBANCAAPPOGGIO")
        End Sub
        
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
            Me.columnRAGCLIEFAT = New Global.System.Data.DataColumn("RAGCLIEFAT", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRAGCLIEFAT)
            Me.columnCODCLIEFAT = New Global.System.Data.DataColumn("CODCLIEFAT", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCODCLIEFAT)
            Me.columnPIVACLIEFAT = New Global.System.Data.DataColumn("PIVACLIEFAT", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPIVACLIEFAT)
            Me.columnINDICLIEFAT = New Global.System.Data.DataColumn("INDICLIEFAT", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnINDICLIEFAT)
            Me.columnCAPCLIEFAT = New Global.System.Data.DataColumn("CAPCLIEFAT", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCAPCLIEFAT)
            Me.columnLOCCLIEFAT = New Global.System.Data.DataColumn("LOCCLIEFAT", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLOCCLIEFAT)
            Me.columnPROVCLIEFAT = New Global.System.Data.DataColumn("PROVCLIEFAT", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPROVCLIEFAT)
            Me.columnNAZCLIEFAT = New Global.System.Data.DataColumn("NAZCLIEFAT", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNAZCLIEFAT)
            Me.columnRAGCLIESPED = New Global.System.Data.DataColumn("RAGCLIESPED", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRAGCLIESPED)
            Me.columnCODCLIESPED = New Global.System.Data.DataColumn("CODCLIESPED", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCODCLIESPED)
            Me.columnPIVACLIESPED = New Global.System.Data.DataColumn("PIVACLIESPED", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPIVACLIESPED)
            Me.columnCIVICOCLIESPED = New Global.System.Data.DataColumn("CIVICOCLIESPED", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCIVICOCLIESPED)
            Me.columnINDICLIESPED = New Global.System.Data.DataColumn("INDICLIESPED", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnINDICLIESPED)
            Me.columnCAPCLIESPED = New Global.System.Data.DataColumn("CAPCLIESPED", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCAPCLIESPED)
            Me.columnLOCCLIESPED = New Global.System.Data.DataColumn("LOCCLIESPED", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLOCCLIESPED)
            Me.columnPROVCLIESPED = New Global.System.Data.DataColumn("PROVCLIESPED", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPROVCLIESPED)
            Me.columnNAZCLIESPED = New Global.System.Data.DataColumn("NAZCLIESPED", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNAZCLIESPED)
            Me.columnNUMORD = New Global.System.Data.DataColumn("NUMORD", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNUMORD)
            Me.columnDATORD = New Global.System.Data.DataColumn("DATORD", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDATORD)
            Me.columnDESCMPAG = New Global.System.Data.DataColumn("DESCMPAG", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDESCMPAG)
            Me.columnSCPAG = New Global.System.Data.DataColumn("SCPAG", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSCPAG)
            Me.columnDESCCAUSALE = New Global.System.Data.DataColumn("DESCCAUSALE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDESCCAUSALE)
            Me.columnDESCVALUTA = New Global.System.Data.DataColumn("DESCVALUTA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDESCVALUTA)
            Me.columnDESCMCONS = New Global.System.Data.DataColumn("DESCMCONS", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDESCMCONS)
            Me.columnDESCMSPED = New Global.System.Data.DataColumn("DESCMSPED", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDESCMSPED)
            Me.columnTESTATANOTE = New Global.System.Data.DataColumn("TESTATANOTE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTESTATANOTE)
            Me.columnFONDONOTE = New Global.System.Data.DataColumn("FONDONOTE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFONDONOTE)
            Me.columnRIGHENOTE = New Global.System.Data.DataColumn("RIGHENOTE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRIGHENOTE)
            Me.columnRIFCLIE = New Global.System.Data.DataColumn("RIFCLIE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnRIFCLIE)
            Me.columnCODART = New Global.System.Data.DataColumn("CODART", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCODART)
            Me.columnDESCRIGHE = New Global.System.Data.DataColumn("DESCRIGHE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDESCRIGHE)
            Me.columnDATACONS = New Global.System.Data.DataColumn("DATACONS", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDATACONS)
            Me.columnUM = New Global.System.Data.DataColumn("UM", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnUM)
            Me.columnQTRIGHE = New Global.System.Data.DataColumn("QTRIGHE", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnQTRIGHE)
            Me.columnPREZZORIGHE = New Global.System.Data.DataColumn("PREZZORIGHE", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPREZZORIGHE)
            Me.columnSCONTORIGHE1 = New Global.System.Data.DataColumn("SCONTORIGHE1", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSCONTORIGHE1)
            Me.columnSCONTORIGHE2 = New Global.System.Data.DataColumn("SCONTORIGHE2", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSCONTORIGHE2)
            Me.columnSCONTORIGHE3 = New Global.System.Data.DataColumn("SCONTORIGHE3", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSCONTORIGHE3)
            Me.columnSCONTORIGHE4 = New Global.System.Data.DataColumn("SCONTORIGHE4", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSCONTORIGHE4)
            Me.columnSCONTORIGHE5 = New Global.System.Data.DataColumn("SCONTORIGHE5", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSCONTORIGHE5)
            Me.columnSCONTORIGHE6 = New Global.System.Data.DataColumn("SCONTORIGHE6", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSCONTORIGHE6)
            Me.columnSCONTORIGHE7 = New Global.System.Data.DataColumn("SCONTORIGHE7", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSCONTORIGHE7)
            Me.columnSCONTORIGHE8 = New Global.System.Data.DataColumn("SCONTORIGHE8", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSCONTORIGHE8)
            Me.columnSCONTORIGHE9 = New Global.System.Data.DataColumn("SCONTORIGHE9", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSCONTORIGHE9)
            Me.columnSCONTONCRIGHE = New Global.System.Data.DataColumn("SCONTONCRIGHE", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnSCONTONCRIGHE)
            Me.columnIMPORTORIGHE = New Global.System.Data.DataColumn("IMPORTORIGHE", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnIMPORTORIGHE)
            Me.columnVALORD = New Global.System.Data.DataColumn("VALORD", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnVALORD)
            Me.columnOMAGGIO = New Global.System.Data.DataColumn("OMAGGIO", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnOMAGGIO)
            Me.columnIMPORTOCALC = New Global.System.Data.DataColumn("IMPORTOCALC", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnIMPORTOCALC)
            Me.columnALIQUOTA = New Global.System.Data.DataColumn("ALIQUOTA", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnALIQUOTA)
            Me.columnTOTORD = New Global.System.Data.DataColumn("TOTORD", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTOTORD)
            Me.columnUSERCREAZIONE = New Global.System.Data.DataColumn("USERCREAZIONE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnUSERCREAZIONE)
            Me.columnVASCONTOPAG = New Global.System.Data.DataColumn("VASCONTOPAG", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnVASCONTOPAG)
            Me.columnCHIAVEORDINE = New Global.System.Data.DataColumn("CHIAVEORDINE", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCHIAVEORDINE)
            Me.columnCHIAVERIGA = New Global.System.Data.DataColumn("CHIAVERIGA", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCHIAVERIGA)
            Me.columnDATARIFCLIE = New Global.System.Data.DataColumn("DATARIFCLIE", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDATARIFCLIE)
            Me.columnCIVICOCLIEFAT = New Global.System.Data.DataColumn("CIVICOCLIEFAT", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCIVICOCLIEFAT)
            Me.columnEAN13 = New Global.System.Data.DataColumn("EAN13", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnEAN13)
            Me.columnALTEZZA = New Global.System.Data.DataColumn("ALTEZZA", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnALTEZZA)
            Me.columnLUNGHEZZA = New Global.System.Data.DataColumn("LUNGHEZZA", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLUNGHEZZA)
            Me.columnLARGHEZZA = New Global.System.Data.DataColumn("LARGHEZZA", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLARGHEZZA)
            Me.columnDIMENSIONI = New Global.System.Data.DataColumn("DIMENSIONI", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDIMENSIONI)
            Me.columnVOLUME = New Global.System.Data.DataColumn("VOLUME", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnVOLUME)
            Me.columnTIPORIGA = New Global.System.Data.DataColumn("TIPORIGA", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTIPORIGA)
            Me.columnORDINAMENTO = New Global.System.Data.DataColumn("ORDINAMENTO", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnORDINAMENTO)
            Me.columnCODREFERENZA = New Global.System.Data.DataColumn("CODREFERENZA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCODREFERENZA)
            Me.columnIMPORTORIGHECLASSICHE = New Global.System.Data.DataColumn("IMPORTORIGHECLASSICHE", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnIMPORTORIGHECLASSICHE)
            Me.columnIMPORTORIGHESETRASPORTO = New Global.System.Data.DataColumn("IMPORTORIGHESETRASPORTO", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnIMPORTORIGHESETRASPORTO)
            Me.columnAGENTE = New Global.System.Data.DataColumn("AGENTE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAGENTE)
            Me.columnAGENTEDESC = New Global.System.Data.DataColumn("AGENTEDESC", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAGENTEDESC)
            Me.columnGROUPRIFERIMENTICLIENTE = New Global.System.Data.DataColumn("GROUPRIFERIMENTICLIENTE", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnGROUPRIFERIMENTICLIENTE)
            Me.columnGROUPAGENTI = New Global.System.Data.DataColumn("GROUPAGENTI", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnGROUPAGENTI)
            Me.columnLINEATO = New Global.System.Data.DataColumn("LINEATO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnLINEATO)
            Me.columnCODMCONS = New Global.System.Data.DataColumn("CODMCONS", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCODMCONS)
            Me.columnCODMSPED = New Global.System.Data.DataColumn("CODMSPED", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCODMSPED)
            Me.columnMAIL1 = New Global.System.Data.DataColumn("MAIL1", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMAIL1)
            Me.columnMAIL2 = New Global.System.Data.DataColumn("MAIL2", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMAIL2)
            Me.columnWEB = New Global.System.Data.DataColumn("WEB", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnWEB)
            Me.columnREA = New Global.System.Data.DataColumn("REA", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnREA)
            Me.columnREGISTROIMP = New Global.System.Data.DataColumn("REGISTROIMP", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnREGISTROIMP)
            Me.columnBANCAAPPOGGIO = New Global.System.Data.DataColumn("BANCAAPPOGGIO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnBANCAAPPOGGIO)
            Me.columnDESCBANCAAPPOGGIO = New Global.System.Data.DataColumn("DESCBANCAAPPOGGIO", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDESCBANCAAPPOGGIO)
            Me.Constraints.Add(New Global.System.Data.UniqueConstraint("Constraint1", New Global.System.Data.DataColumn() {Me.columnCHIAVERIGA}, true))
            Me.columnCHIAVERIGA.AllowDBNull = false
            Me.columnCHIAVERIGA.Unique = true
            Me.ExtendedProperties.Add("Generator_TablePropName", "_OrdiniVendita")
            Me.ExtendedProperties.Add("Generator_UserTableName", "OrdiniVendita")
        End Sub
        
    End Class
    
End Class
