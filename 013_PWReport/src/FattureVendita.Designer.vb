Partial Public Class FattureVendita
    Inherits Global.System.Data.DataSet
    
    Partial Public Class DatiDataTable
        Inherits Global.System.Data.TypedTableBase(Of DatiRow)
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DATARIFERIMENTICLIENTEColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDATARIFERIMENTICLIENTE
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CODREFERENZAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODREFERENZA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DESCLINGUAPRODColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDESCLINGUAPROD
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property ESENIVAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnESENIVA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CAUSINVERTIIMPORTOIMPOSTAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCAUSINVERTIIMPORTOIMPOSTA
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
        Public ReadOnly Property NUMFATRIFColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNUMFATRIF
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property DATAFATRIFColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDATAFATRIF
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CODDESCAGGIVARATAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCODDESCAGGIVARATA
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property CAMBIOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCAMBIO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property WEBColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnWEB
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property MAIL1Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnMAIL1
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property MAIL2Column() As Global.System.Data.DataColumn
            Get
                Return Me.columnMAIL2
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property INTESTATARIOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnINTESTATARIO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property NUMEROLOTTOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNUMEROLOTTO
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "4.0.0.0")>  _
        Public ReadOnly Property ORDINAMENTOColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnORDINAMENTO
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
                    ByVal RAGIONESOCIALE As String,  _
                    ByVal RECAPITO1 As String,  _
                    ByVal RECAPITO2 As String,  _
                    ByVal TELEFONO1 As String,  _
                    ByVal FAX As String,  _
                    ByVal PARTITAIVA As String,  _
                    ByVal CAPSOCIALE As String,  _
                    ByVal CCIAA As String,  _
                    ByVal DITTA As String,  _
                    ByVal RAGCLIEFATT As String,  _
                    ByVal INDIRIZZOFATT As String,  _
                    ByVal CIVICOFATT As String,  _
                    ByVal LOCALITAFATT As String,  _
                    ByVal PROVINCIAFATT As String,  _
                    ByVal CAPFAT As String,  _
                    ByVal NUMEROFATTURA As String,  _
                    ByVal DATAFATTURA As Integer,  _
                    ByVal CLIENTEFATTURAZIONE As String,  _
                    ByVal PARTITAIVAFATT As String,  _
                    ByVal VALUTA As String,  _
                    ByVal MODALITACONSEGNA As String,  _
                    ByVal MODCONSDESC As String,  _
                    ByVal MODALITAPAGAMENTO As String,  _
                    ByVal MODPAGDESC As String,  _
                    ByVal AGENTE As String,  _
                    ByVal MODALITASPEDIZIONE As String,  _
                    ByVal MODSPEDDESC As String,  _
                    ByVal BANCAAPPOGGIO As String,  _
                    ByVal BANCACLIENTE As String,  _
                    ByVal DESCBANCACLIENTE As String,  _
                    ByVal DESCBANCAAPPOGGIO As String,  _
                    ByVal NOTATESTATA As String,  _
                    ByVal DESCRIZIONEARTICOLO As String,  _
                    ByVal UM As String,  _
                    ByVal QUANTITA As Decimal,  _
                    ByVal UMVEN As String,  _
                    ByVal QTAVEN As Decimal,  _
                    ByVal PRZVEN As Decimal,  _
                    ByVal SCONTO1 As Decimal,  _
                    ByVal VATOT As Decimal,  _
                    ByVal CODICEIVA As String,  _
                    ByVal ESENTECONAI As Boolean,  _
                    ByVal DESCRIZIONECONAI As String,  _
                    ByVal CAUSALE As String,  _
                    ByVal PESONETTO As Decimal,  _
                    ByVal PESOLORDO As Decimal,  _
                    ByVal TOTALE As Decimal,  _
                    ByVal NOTARIGHE As String,  _
                    ByVal AGENTEDESC As String,  _
                    ByVal NUMERODDT As String,  _
                    ByVal DATADDT As Integer,  _
                    ByVal NUMEROORDINE As String,  _
                    ByVal DATAORDINE As Integer,  _
                    ByVal NOTAFONDO As String,  _
                    ByVal SIGLAUSER As String,  _
                    ByVal SCONTOPAGAMENTO As String,  _
                    ByVal VASCONTOPAG As Decimal,  _
                    ByVal CAUSALECODICE As String,  _
                    ByVal TOTALEIMPOSTE As String,  _
                    ByVal TIPOPAGAMENTOSCAD As String,  _
                    ByVal IMPORTOSCAD As String,  _
                    ByVal DATASCADENZASCAD As String,  _
                    ByVal CODIVARATA As String,  _
                    ByVal IMPORTORATA As String,  _
                    ByVal IMPOSTARATA As String,  _
                    ByVal COLLI As String,  _
                    ByVal BIC As String,  _
                    ByVal IBAN As String,  _
                    ByVal CODICEFISCALEVETT As String,  _
                    ByVal CODICECLIENTE As String,  _
                    ByVal PESOCONAI As String,  _
                    ByVal VALORENETTOCONAI As String,  _
                    ByVal VALORETOTALECONAI As String,  _
                    ByVal PREZUNICONAI As String,  _
                    ByVal UNITAMISURAPESO As String,  _
                    ByVal ESENIVAPROTOCOLLO As String,  _
                    ByVal ESENIVADICHIARAZIONE As String,  _
                    ByVal CODICEARTICOLO As String,  _
                    ByVal INDIRIZZOSPED As String,  _
                    ByVal CIVICOSPED As String,  _
                    ByVal LOCALITASPED As String,  _
                    ByVal PROVINCIASPED As String,  _
                    ByVal DESCSPED As String,  _
                    ByVal CLIENTEFATT As String,  _
                    ByVal CLIENTESPED As String,  _
                    ByVal CAPSPED As String,  _
                    ByVal SCONTO2 As String,  _
                    ByVal SCONTO3 As String,  _
                    ByVal SCONTO4 As String,  _
                    ByVal SCONTO5 As String,  _
                    ByVal SCONTO6 As String,  _
                    ByVal SCONTO7 As String,  _
                    ByVal SCONTO8 As String,  _
                    ByVal SCONTO9 As String,  _
                    ByVal SCONTONC As String,  _
                    ByVal OMAGGIO As Boolean,  _
                    ByVal SWIFT As String,  _
                    ByVal TIPOCAUSALE As String,  _
                    ByVal CODICEFISCALEFATT As String,  _
                    ByVal PREFATTURA As Boolean,  _
                    ByVal NAZSPED As String,  _
                    ByVal INDISPEDDESC As String,  _
                    ByVal RAGCLIESPED As String,  _
                    ByVal NAZFATT As String,  _
                    ByVal INDIRIZZOCLIESPED As Integer,  _
                    ByVal INDIRIZZOSPEDTEST As String,  _
                    ByVal INDISPEDTESTDESC As String,  _
                    ByVal CIVICOSPEDTEST As String,  _
                    ByVal LOCALITASPEDTEST As String,  _
                    ByVal PROVINCIASPEDTEST As String,  _
                    ByVal CAPSPEDTEST As String,  _
                    ByVal NAZSPEDTEST As String,  _
                    ByVal RIFCLIESPED As String,  _
                    ByVal INDIRIZZORIFCLIESPED As String,  _
                    ByVal INDIRIFCLIESPEDDESC As String,  _
                    ByVal CIVICORIFCLIESPED As String,  _
                    ByVal LOCALITARIFCLIESPED As String,  _
                    ByVal PROVINCIARIFCLIESPED As String,  _
                    ByVal CAPRIFCLIESPED As String,  _
                    ByVal NAZRIFCLIESPED As String,  _
                    ByVal RAGCLIERIFSPED As String,  _
                    ByVal RIFERIMENTICLIENTE As String,  _
                    ByVal DATARIFERIMENTICLIENTE As Integer,  _
                    ByVal CODREFERENZA As String,  _
                    ByVal DESCLINGUAPROD As String,  _
                    ByVal ESENIVA As String,  _
                    ByVal CAUSINVERTIIMPORTOIMPOSTA As Boolean,  _
                    ByVal TIPORIGA As String,  _
                    ByVal NUMFATRIF As String,  _
                    ByVal DATAFATRIF As Integer,  _
                    ByVal CODDESCAGGIVARATA As String,  _
                    ByVal CAMBIO As Decimal,  _
                    ByVal WEB As String,  _
                    ByVal MAIL1 As String,  _
                    ByVal MAIL2 As String,  _
                    ByVal INTESTATARIO As String,  _
                    ByVal NUMEROLOTTO As String,  _
                    ByVal ORDINAMENTO As String) As DatiRow
            Dim rowDatiRow As DatiRow = CType(Me.NewRow,DatiRow)
            Dim columnValuesArray() As Object = New Object() {RAGIONESOCIALE, RECAPITO1, RECAPITO2, TELEFONO1, FAX, PARTITAIVA, CAPSOCIALE, CCIAA, DITTA, RAGCLIEFATT, INDIRIZZOFATT, CIVICOFATT, LOCALITAFATT, PROVINCIAFATT, CAPFAT, NUMEROFATTURA, DATAFATTURA, CLIENTEFATTURAZIONE, PARTITAIVAFATT, VALUTA, MODALITACONSEGNA, MODCONSDESC, MODALITAPAGAMENTO, MODPAGDESC, AGENTE, MODALITASPEDIZIONE, MODSPEDDESC, BANCAAPPOGGIO, BANCACLIENTE, DESCBANCACLIENTE, DESCBANCAAPPOGGIO, NOTATESTATA, DESCRIZIONEARTICOLO, UM, QUANTITA, UMVEN, QTAVEN, PRZVEN, SCONTO1, VATOT, CODICEIVA, ESENTECONAI, DESCRIZIONECONAI, CAUSALE, PESONETTO, PESOLORDO, TOTALE, NOTARIGHE, AGENTEDESC, NUMERODDT, DATADDT, NUMEROORDINE, DATAORDINE, NOTAFONDO, SIGLAUSER, SCONTOPAGAMENTO, VASCONTOPAG, CAUSALECODICE, TOTALEIMPOSTE, TIPOPAGAMENTOSCAD, IMPORTOSCAD, DATASCADENZASCAD, CODIVARATA, IMPORTORATA, IMPOSTARATA, COLLI, BIC, IBAN, CODICEFISCALEVETT, CODICECLIENTE, PESOCONAI, VALORENETTOCONAI, VALORETOTALECONAI, PREZUNICONAI, UNITAMISURAPESO, ESENIVAPROTOCOLLO, ESENIVADICHIARAZIONE, CODICEARTICOLO, INDIRIZZOSPED, CIVICOSPED, LOCALITASPED, PROVINCIASPED, DESCSPED, CLIENTEFATT, CLIENTESPED, CAPSPED, SCONTO2, SCONTO3, SCONTO4, SCONTO5, SCONTO6, SCONTO7, SCONTO8, SCONTO9, SCONTONC, OMAGGIO, SWIFT, TIPOCAUSALE, CODICEFISCALEFATT, PREFATTURA, NAZSPED, INDISPEDDESC, RAGCLIESPED, NAZFATT, INDIRIZZOCLIESPED, INDIRIZZOSPEDTEST, INDISPEDTESTDESC, CIVICOSPEDTEST, LOCALITASPEDTEST, PROVINCIASPEDTEST, CAPSPEDTEST, NAZSPEDTEST, RIFCLIESPED, INDIRIZZORIFCLIESPED, INDIRIFCLIESPEDDESC, CIVICORIFCLIESPED, LOCALITARIFCLIESPED, PROVINCIARIFCLIESPED, CAPRIFCLIESPED, NAZRIFCLIESPED, RAGCLIERIFSPED, RIFERIMENTICLIENTE, DATARIFERIMENTICLIENTE, CODREFERENZA, DESCLINGUAPROD, ESENIVA, CAUSINVERTIIMPORTOIMPOSTA, TIPORIGA, NUMFATRIF, DATAFATRIF, CODDESCAGGIVARATA, CAMBIO, WEB, MAIL1, MAIL2, INTESTATARIO, NUMEROLOTTO, ORDINAMENTO}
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
            Me.columnRAGIONESOCIALE = MyBase.Columns("RAGIONESOCIALE")
            Me.columnRECAPITO1 = MyBase.Columns("RECAPITO1")
            Me.columnRECAPITO2 = MyBase.Columns("RECAPITO2")
            Me.columnTELEFONO1 = MyBase.Columns("TELEFONO1")
            Me.columnFAX = MyBase.Columns("FAX")
            Me.columnPARTITAIVA = MyBase.Columns("PARTITAIVA")
            Me.columnCAPSOCIALE = MyBase.Columns("CAPSOCIALE")
            Me.columnCCIAA = MyBase.Columns("CCIAA")
            Me.columnDITTA = MyBase.Columns("DITTA")
            Me.columnRAGCLIEFATT = MyBase.Columns("RAGCLIEFATT")
            Me.columnINDIRIZZOFATT = MyBase.Columns("INDIRIZZOFATT")
            Me.columnCIVICOFATT = MyBase.Columns("CIVICOFATT")
            Me.columnLOCALITAFATT = MyBase.Columns("LOCALITAFATT")
            Me.columnPROVINCIAFATT = MyBase.Columns("PROVINCIAFATT")
            Me.columnCAPFAT = MyBase.Columns("CAPFAT")
            Me.columnNUMEROFATTURA = MyBase.Columns("NUMEROFATTURA")
            Me.columnDATAFATTURA = MyBase.Columns("DATAFATTURA")
            Me.columnCLIENTEFATTURAZIONE = MyBase.Columns("CLIENTEFATTURAZIONE")
            Me.columnPARTITAIVAFATT = MyBase.Columns("PARTITAIVAFATT")
            Me.columnVALUTA = MyBase.Columns("VALUTA")
            Me.columnMODALITACONSEGNA = MyBase.Columns("MODALITACONSEGNA")
            Me.columnMODCONSDESC = MyBase.Columns("MODCONSDESC")
            Me.columnMODALITAPAGAMENTO = MyBase.Columns("MODALITAPAGAMENTO")
            Me.columnMODPAGDESC = MyBase.Columns("MODPAGDESC")
            Me.columnAGENTE = MyBase.Columns("AGENTE")
            Me.columnMODALITASPEDIZIONE = MyBase.Columns("MODALITASPEDIZIONE")
            Me.columnMODSPEDDESC = MyBase.Columns("MODSPEDDESC")
            Me.columnBANCAAPPOGGIO = MyBase.Columns("BANCAAPPOGGIO")
            Me.columnBANCACLIENTE = MyBase.Columns("BANCACLIENTE")
            Me.columnDESCBANCACLIENTE = MyBase.Columns("DESCBANCACLIENTE")
            Me.columnDESCBANCAAPPOGGIO = MyBase.Columns("DESCBANCAAPPOGGIO")
            Me.columnNOTATESTATA = MyBase.Columns("NOTATESTATA")
            Me.columnDESCRIZIONEARTICOLO = MyBase.Columns("DESCRIZIONEARTICOLO")
            Me.columnUM = MyBase.Columns("UM")
            Me.columnQUANTITA = MyBase.Columns("QUANTITA")
            Me.columnUMVEN = MyBase.Columns("UMVEN")
            Me.columnQTAVEN = MyBase.Columns("QTAVEN")
            Me.columnPRZVEN = MyBase.Columns("PRZVEN")
            Me.columnSCONTO1 = MyBase.Columns("SCONTO1")
            Me.columnVATOT = MyBase.Columns("VATOT")
            Me.columnCODICEIVA = MyBase.Columns("CODICEIVA")
            Me.columnESENTECONAI = MyBase.Columns("ESENTECONAI")
            Me.columnDESCRIZIONECONAI = MyBase.Columns("DESCRIZIONECONAI")
            Me.columnCAUSALE = MyBase.Columns("CAUSALE")
            Me.columnPESONETTO = MyBase.Columns("PESONETTO")
            Me.columnPESOLORDO = MyBase.Columns("PESOLORDO")
            Me.columnTOTALE = MyBase.Columns("TOTALE")
            Me.columnNOTARIGHE = MyBase.Columns("NOTARIGHE")
            Me.columnAGENTEDESC = MyBase.Columns("AGENTEDESC")
            Me.columnNUMERODDT = MyBase.Columns("NUMERODDT")
            Me.columnDATADDT = MyBase.Columns("DATADDT")
            Me.columnNUMEROORDINE = MyBase.Columns("NUMEROORDINE")
            Me.columnDATAORDINE = MyBase.Columns("DATAORDINE")
            Me.columnNOTAFONDO = MyBase.Columns("NOTAFONDO")
            Me.columnSIGLAUSER = MyBase.Columns("SIGLAUSER")
            Me.columnSCONTOPAGAMENTO = MyBase.Columns("SCONTOPAGAMENTO")
            Me.columnVASCONTOPAG = MyBase.Columns("VASCONTOPAG")
            Me.columnCAUSALECODICE = MyBase.Columns("CAUSALECODICE")
            Me.columnTOTALEIMPOSTE = MyBase.Columns("TOTALEIMPOSTE")
            Me.columnTIPOPAGAMENTOSCAD = MyBase.Columns("TIPOPAGAMENTOSCAD")
            Me.columnIMPORTOSCAD = MyBase.Columns("IMPORTOSCAD")
            Me.columnDATASCADENZASCAD = MyBase.Columns("DATASCADENZASCAD")
            Me.columnCODIVARATA = MyBase.Columns("CODIVARATA")
            Me.columnIMPORTORATA = MyBase.Columns("IMPORTORATA")
            Me.columnIMPOSTARATA = MyBase.Columns("IMPOSTARATA")
            Me.columnCOLLI = MyBase.Columns("COLLI")
            Me.columnBIC = MyBase.Columns("BIC")
            Me.columnIBAN = MyBase.Columns("IBAN")
            Me.columnCODICEFISCALEVETT = MyBase.Columns("CODICEFISCALEVETT")
            Me.columnCODICECLIENTE = MyBase.Columns("CODICECLIENTE")
            Me.columnPESOCONAI = MyBase.Columns("PESOCONAI")
            Me.columnVALORENETTOCONAI = MyBase.Columns("VALORENETTOCONAI")
            Me.columnVALORETOTALECONAI = MyBase.Columns("VALORETOTALECONAI")
            Me.columnPREZUNICONAI = MyBase.Columns("PREZUNICONAI")
            Me.columnUNITAMISURAPESO = MyBase.Columns("UNITAMISURAPESO")
            Me.columnESENIVAPROTOCOLLO = MyBase.Columns("ESENIVAPROTOCOLLO")
            Me.columnESENIVADICHIARAZIONE = MyBase.Columns("ESENIVADICHIARAZIONE")
            Me.columnCODICEARTICOLO = MyBase.Columns("CODICEARTICOLO")
            Me.columnINDIRIZZOSPED = MyBase.Columns("INDIRIZZOSPED")
            Me.columnCIVICOSPED = MyBase.Columns("CIVICOSPED")
            Me.columnLOCALITASPED = MyBase.Columns("LOCALITASPED")
            Me.columnPROVINCIASPED = MyBase.Columns("PROVINCIASPED")
            Me.columnDESCSPED = MyBase.Columns("DESCSPED")
            Me.columnCLIENTEFATT = MyBase.Columns("CLIENTEFATT")
            Me.columnCLIENTESPED = MyBase.Columns("CLIENTESPED")
            Me.columnCAPSPED = MyBase.Columns("CAPSPED")
            Me.columnSCONTO2 = MyBase.Columns("SCONTO2")
            Me.columnSCONTO3 = MyBase.Columns("SCONTO3")
            Me.columnSCONTO4 = MyBase.Columns("SCONTO4")
            Me.columnSCONTO5 = MyBase.Columns("SCONTO5")
            Me.columnSCONTO6 = MyBase.Columns("SCONTO6")
            Me.columnSCONTO7 = MyBase.Columns("SCONTO7")
            Me.columnSCONTO8 = MyBase.Columns("SCONTO8")
            Me.columnSCONTO9 = MyBase.Columns("SCONTO9")
            Me.columnSCONTONC = MyBase.Columns("SCONTONC")
            Me.columnOMAGGIO = MyBase.Columns("OMAGGIO")
            Me.columnSWIFT = MyBase.Columns("SWIFT")
            Me.columnTIPOCAUSALE = MyBase.Columns("TIPOCAUSALE")
            Me.columnCODICEFISCALEFATT = MyBase.Columns("CODICEFISCALEFATT")
            Me.columnPREFATTURA = MyBase.Columns("PREFATTURA")
            Me.columnNAZSPED = MyBase.Columns("NAZSPED")
            Me.columnINDISPEDDESC = MyBase.Columns("INDISPEDDESC")
            Me.columnRAGCLIESPED = MyBase.Columns("RAGCLIESPED")
            Me.columnNAZFATT = MyBase.Columns("NAZFATT")
            Me.columnINDIRIZZOCLIESPED = MyBase.Columns("INDIRIZZOCLIESPED")
            Me.columnINDIRIZZOSPEDTEST = MyBase.Columns("INDIRIZZOSPEDTEST")
            Me.columnINDISPEDTESTDESC = MyBase.Columns("INDISPEDTESTDESC")
            Me.columnCIVICOSPEDTEST = MyBase.Columns("CIVICOSPEDTEST")
            Me.columnLOCALITASPEDTEST = MyBase.Columns("LOCALITASPEDTEST")
            Me.columnPROVINCIASPEDTEST = MyBase.Columns("PROVINCIASPEDTEST")
            Me.columnCAPSPEDTEST = MyBase.Columns("CAPSPEDTEST")
            Me.columnNAZSPEDTEST = MyBase.Columns("NAZSPEDTEST")
            Me.columnRIFCLIESPED = MyBase.Columns("RIFCLIESPED")
            Me.columnINDIRIZZORIFCLIESPED = MyBase.Columns("INDIRIZZORIFCLIESPED")
            Me.columnINDIRIFCLIESPEDDESC = MyBase.Columns("INDIRIFCLIESPEDDESC")
            Me.columnCIVICORIFCLIESPED = MyBase.Columns("CIVICORIFCLIESPED")
            Me.columnLOCALITARIFCLIESPED = MyBase.Columns("LOCALITARIFCLIESPED")
            Me.columnPROVINCIARIFCLIESPED = MyBase.Columns("PROVINCIARIFCLIESPED")
            Me.columnCAPRIFCLIESPED = MyBase.Columns("CAPRIFCLIESPED")
            Me.columnNAZRIFCLIESPED = MyBase.Columns("NAZRIFCLIESPED")
            Me.columnRAGCLIERIFSPED = MyBase.Columns("RAGCLIERIFSPED")
            Me.columnRIFERIMENTICLIENTE = MyBase.Columns("RIFERIMENTICLIENTE")
            Me.columnDATARIFERIMENTICLIENTE = MyBase.Columns("DATARIFERIMENTICLIENTE")
            Me.columnCODREFERENZA = MyBase.Columns("CODREFERENZA")
            Me.columnDESCLINGUAPROD = MyBase.Columns("DESCLINGUAPROD")
            Me.columnESENIVA = MyBase.Columns("ESENIVA")
            Me.columnCAUSINVERTIIMPORTOIMPOSTA = MyBase.Columns("CAUSINVERTIIMPORTOIMPOSTA")
            Me.columnTIPORIGA = MyBase.Columns("TIPORIGA")
            Me.columnNUMFATRIF = MyBase.Columns("NUMFATRIF")
            Me.columnDATAFATRIF = MyBase.Columns("DATAFATRIF")
            Me.columnCODDESCAGGIVARATA = MyBase.Columns("CODDESCAGGIVARATA")
            Me.columnCAMBIO = MyBase.Columns("CAMBIO")
            Me.columnWEB = MyBase.Columns("WEB")
            Me.columnMAIL1 = MyBase.Columns("MAIL1")
            Me.columnMAIL2 = MyBase.Columns("MAIL2")
            Me.columnINTESTATARIO = MyBase.Columns("INTESTATARIO")
            Me.columnNUMEROLOTTO = MyBase.Columns("NUMEROLOTTO")
            Me.columnORDINAMENTO = MyBase.Columns("ORDINAMENTO")
        End Sub
        
    End Class
    
End Class
