' Holds one Structure per EDIFACT segment of an ORDRSP (order response) message. Each Structure's
' public fields are named after that segment's data elements, and a small enumeration sits
' alongside them, all in the partial ReportFileEDI class. The types carry no logic and only store
' values. In an interchange, EDIFACT places UNA and UNB first, then UNH, the message body, UNT and
' finally UNZ, so some references appear again in the trailers. These are value types: assigning
' one copies every field, and a new instance starts with Nothing strings and zero numbers.
Imports Siberix.ReportWriter
Imports Siberix.ReportWriter.Report

Imports Ionic


Imports PWDataManager
Imports ReportServices

Partial Public Class ReportFileEDI

#Region "Messaggi ORDRSP"
#Region "Struct messaggio"
  ''' <summary>
  ''' Holds the service characters that a UNA segment announces for the rest of the interchange: the
  ''' group and data separators, the decimal mark, the terminator and the escape character, each
  ''' kept as a String.
  ''' </summary>
  Public Structure UNA_ORDRSP
    Dim SeparatoreGruppo As String
    Dim SeparatoreDati As String
    Dim SeparatoreDecimali As String
    Dim CarattereTerminazione As String
    Dim CarattereEscape As String
  End Structure
  ''' <summary>
  ''' Interchange header. EDIFACT expects InterchangeControlRef to reappear unchanged as
  ''' ReferenzaInterscambio in the closing UNZ.
  ''' </summary>
  Public Structure UNB_ORDRSP
    Dim SintaxIdentifier As String
    Dim SyntaxVersionNumber As Integer
    Dim InterchangeSenderIdentification As String
    Dim IdentificationCodeQualifier As String
    Dim InterchangeRecipientID As String
    Dim IdentificationCodeQualifierInterRecipient As String
    Dim DatePreparation As Integer ' Date preparation (YYMMDD in mm.ff v2)
    ''' <summary>
    ''' An Integer drops leading zeros, so an HHMM time written 0930 is held as 930 and must be
    ''' padded back to four digits (six for HHMMSS) when turned into text.
    ''' </summary>
    Dim TimePreparation As Integer 'Time preparation (HHMM or HHMMSS in mm.ff v2)
    Dim InterchangeControlRef As String
    ''' <summary>
    ''' Being an Integer, it defaults to 0 when never assigned.
    ''' </summary>
    Dim TestIndicator As Integer
  End Structure

  ''' <summary>
  ''' Message header. EDIFACT expects NumeroRiferimentoMessaggio to be repeated as NumeroRiferimento
  ''' in the matching UNT.
  ''' </summary>
  Public Structure UNH_ORDRSP
    Dim NumeroRiferimentoMessaggio As String
    Dim IdentificatoreTipoMessaggio As String
    Dim NrVersioneTipoMessaggio As String
    Dim NrRealeaseTipoMessaggio As String
    Dim CodiceAgenziaControllo As String
    Dim CodiceAssegnatoIstituto As String
    Dim RiferimentoAccessoComune As String
    Dim SequenzaTraferimento As Integer
    Dim PrimoUltimoTrasferimento As String
  End Structure

  Public Structure BGM_ORDRSP
    Dim NomeDocumentoCodificato As String
    Dim IdentificatoreListaCodici As String
    Dim AgenziaListaCodici As String
    Dim NomeDocumento As String
    Dim NumeroDocumento As String
    Dim FunzioneMsg As String
    Dim TipoRisposta As String
  End Structure
  Public Structure DTM_ORDRSP
    Dim QualificatoreDataOra As String
    Dim DataOraPeriodo As String
    Dim QualificatoreFormato As String
  End Structure
  Public Structure FTX_ORDRSP
    Dim SoggettoTesto As String
    Dim FunzioneTesto As String
    Dim TestoLiberoCodificato As String
    Dim IdentificatoreCodificato As String
    Dim AgenziaControllo As String
    Dim TestoLibero1 As String
    Dim TestoLibero2 As String
    Dim TestoLibero3 As String
    Dim TestoLibero4 As String
    Dim TestoLibero5 As String
    Dim LinguaggioCodificato As String
  End Structure
  Public Structure RFF_ORDRSP
    Dim QualificatoreRiferimento As String
    Dim NumeroRiferimento As String
    Dim NumeroLinea As String
    Dim NumeroVersioneRiferimento As String
  End Structure
  Public Structure NAD_ORDRSP
    Dim QualificatoreParte As String
    Dim IdentificazioneParte As String
    Dim IdentificatoreCodificato As String
    Dim AgenziaListaCodificato As String
    Dim LineaIndirizzo1 As String
    Dim LineaIndirizzo2 As String
    Dim LineaIndirizzo3 As String
    Dim LineaIndirizzo4 As String
    Dim LineaIndirizzo5 As String
    Dim NomeParte1 As String
    Dim NomeParte2 As String
    Dim NomeParte3 As String
    Dim NomeParte4 As String
    Dim NomeParte5 As String
    Dim FormatoNomeParte As String
    Dim Via1 As String
    Dim Via2 As String
    Dim Via3 As String
    Dim Via4 As String
    Dim Localita As String
    Dim Provincia As String
    Dim CodicePostale As String
    Dim Nazione As String
  End Structure


  Public Structure FII_ORDRSP
    Dim QualificatoreParte As String
    Dim NumreoConto As String
    Dim NomeIntestatarioConto As String
    Dim NomeIntestatarioConto2 As String
    Dim Valuta As String
    Dim CodiceIstitutoFinanziario As String
    Dim IdentificatoreCodici As String
    Dim AgenziaCodici As String
    Dim CodiceFiliale As String
    Dim IdentificatoreCodiciFiliale As String
    Dim AgenziaCodiciFiliale As String
    Dim Nazione As String
  End Structure
  Public Structure COM_ORDRSP
    Dim CommunicationNumber As String
    Dim CommunicationChannelQualifier As String
  End Structure
  Public Structure CTA_ORDRSP
    Dim FunzioneContatto As String
    Dim DivisioneCodificato As String
    Dim Divisione As String
  End Structure
  ''' <summary>
  ''' Section control segment, which EDIFACT uses to separate the header part of a message from its
  ''' detail lines.
  ''' </summary>
  Public Structure UNS_ORDRSP
    Dim Identificatore As String
  End Structure
  ''' <summary>
  ''' Line item. NumeroRiga and the sub-line and configuration numbers are Integers, so an unset one
  ''' reads as 0, not as empty.
  ''' </summary>
  Public Structure LIN_ORDRSP
    Dim NumeroRiga As Integer
    Dim AzioneRichiesta As String
    Dim CodiceProdotto As String
    Dim TipoIdentificazione As String
    Dim IdentificatoreListaCodici As String
    Dim AgenziaCodici As String
    Dim IndicatoreSottoriga As String
    Dim NumeroSottoriga As Integer
    Dim LivelloConfigurazione As Integer
    Dim Configurazione As String
  End Structure

  Public Structure PIA_ORDRSP
    Dim FunzioneIdentificazione As String
    Dim CodiceProdotto As String
    Dim TipoIdentificazione As String
    Dim Identificatore As String
    Dim AgenziaCodici As String
    Dim CodiceProdotto2 As String
    Dim TipoIdentificazione2 As String
    Dim Identificatore2 As String
    Dim AgenziaCodici2 As String
    Dim CodiceProdotto3 As String
    Dim TipoIdentificazione3 As String
    Dim Identificatore3 As String
    Dim AgenziaCodici3 As String
    Dim CodiceProdotto4 As String
    Dim TipoIdentificazione4 As String
    Dim Identificatore4 As String
    Dim AgenziaCodici4 As String
    Dim CodiceProdotto5 As String
    Dim TipoIdentificazione5 As String
    Dim Identificatore5 As String
    Dim AgenziaCodici5 As String
  End Structure
  Public Structure IMD_ORDRSP
    Dim TipoDescrizione As String
    Dim CaratteristicaArticolo As String
    Dim DescCodificato As String
    Dim Identificatore As String
    Dim AgenziaCodici As String
    Dim DescrizioneArticolo As String
    Dim DescrizioneArticolo2 As String
    Dim Linguaggio As String
    Dim IndicatoreStrati As String
  End Structure


  ''' <summary>
  ''' Importo is Decimal, so amounts keep exact decimal digits without binary floating-point
  ''' rounding.
  ''' </summary>
  Public Structure MOA_ORDRSP
    Dim QualificatoreTipo As String
    Dim Importo As Decimal
    Dim UnitaMonetaria As String
    Dim QalificatoreUnitaMonetaria As String
    Dim Stato As String
  End Structure

  Public Structure CUX_ORDRSP
    Dim QualificatoreDettagliUnitaMonetaria As String
    Dim UnitaMonetaria As String
    Dim QualificatoreUnitaMonetaria As String
    Dim ValoreBase As Integer
  End Structure
  Public Structure PAI_ORDRSP
    Dim Condizioni As String
    Dim Garanzia As String
    Dim MezziPagamento As String
    Dim IdentificatoreListaCodici As String
    Dim AgenziaControllo As String
    Dim CanalePagamento As String
  End Structure
  ''' <summary>
  ''' Prezzo and PrezzoBase are Decimal, like MOA amounts, while UM and the qualifiers stay text.
  ''' </summary>
  Public Structure PRI_ORDRSP
    Dim Qualificatore As String
    Dim Prezzo As Decimal
    Dim TipoPrezzo As String
    Dim QualificatoreTipoPrezzo As String
    Dim PrezzoBase As Decimal
    Dim UM As String
    Dim CambiamentoPrezzo As String
  End Structure
  ''' <summary>
  ''' Quantita is a String, unlike the Decimal prices, so no numeric check or formatting happens
  ''' here; whatever text it holds is what it carries.
  ''' </summary>
  Public Structure QTY_ORDRSP
    Dim QualificatoreQuantita As String
    Dim Quantita As String
    Dim Specificatore As String
  End Structure
  ''' <summary>
  ''' Message trailer. In EDIFACT, NumeroSegmenti counts every segment from UNH to UNT inclusive: a
  ''' message of UNH, BGM, DTM and UNT gives 4.
  ''' </summary>
  Public Structure UNT_ORDRSP
    Dim NumeroSegmenti As Integer
    Dim NumeroRiferimento As String
  End Structure
  ''' <summary>
  ''' Interchange trailer. In EDIFACT, ControlloInterscambio is the number of messages in the
  ''' interchange: one UNH…UNT pair gives 1.
  ''' </summary>
  Public Structure UNZ_ORDRSP
    Dim ControlloInterscambio As Integer
    Dim ReferenzaInterscambio As String
  End Structure
#End Region

#Region "Costruttore"

#End Region

#Region "Public Methods"
  ''' <summary>
  ''' Nessuno is -1, so a variable of this type that is never assigned holds 0, which is Standard,
  ''' not Nessuno.
  ''' </summary>
  Enum TracciatoRisultante
    Nessuno = -1
    Standard = 0
    Wallstabe = 1
  End Enum

#End Region

#End Region

#Region "InvioEDIRISP"

#End Region

End Class
