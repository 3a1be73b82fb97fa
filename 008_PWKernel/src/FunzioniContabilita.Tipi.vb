' Declares the record layouts and coded choices that FunzioniContabilita works with, as Structures
' and Enums, with behavior only in SaldoConto, whose three methods map an integer index 0 to 13
' onto the fields Valore00 to Valore13. Several enums, above all SegnoRecord, SezRegistrazione,
' Periodo and AvanzamentoContabilizzazione, are field types shared by many structures, so
' renumbering them changes the meaning of every record that stores them. Each Structure is a value
' type: assignment copies all its fields, and a mutating call such as SommaValore changes only the
' instance it runs on. Option Strict Off lets plain integers be assigned to these enum fields
' without an explicit cast.
Option Strict Off
Option Explicit On

Imports PWKernel.FunzioniListe
Imports PWKernel.FunzioniScadenziari
Imports PWKernel.FunzioniProgetto
Imports MySql.Data.MySqlClient
Imports D = System.Decimal
Imports PwMySql = Siberix.MySql.MySqlFacility.MySqlFacility
Imports PWKernel.FunzioniAnagraficheCoGe
Imports System.Xml.XPath
Imports System.Web.HttpUtility
Imports Ionic.Zip
Imports FileManager
Imports PWKernel.FunzioniConfigurazione
Imports Siberix.FunzioniGenerali
Imports PWKernel.FunzioniProgrammiEsterni
Imports PWKernel.FunzioniEncoding
Imports PWKernel.FunzioniAnnuario
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniMagazzino
Imports PWKernel.FunzioniFiscale
Imports PwSFTP
Imports Siberix.ConvalidaChiaveSeriale


Partial Public Class FunzioniContabilita

#Region " RecordGiornale "
    ''' <summary>
    ''' Flat bag of public fields for one giornale row, with no constructor and no checks. A new
    ''' instance has Nothing in every String, 0 in every number, False in every Boolean and 0 in
    ''' every enum field, whatever that 0 means for the enum concerned.
    ''' </summary>
    Public Structure RecordGiornale
        Public PWUtente As String
        Public Chiave As Integer
        ''' <summary>
        ''' Shares the SegnoRecord coding with the CoAn, Cesp and Intra rows below, so a sign
        ''' written into one type can be copied into another without translation.
        ''' </summary>
        Public SegnoRecord As SegnoRecord
        Public MovProvv As Boolean 'MOVIMENTO PROVVISORIO
        Public NumReg As Integer
        Public NumRegRow As Integer
        Public CausCont As String
        Public TipoRiga As String
        Public DescRiga As String
        Public Valuta As String
        ''' <summary>
        ''' Amounts and Cambio are Decimal, so sums of many rows keep exact decimal digits instead
        ''' of picking up binary floating-point rounding.
        ''' </summary>
        Public ImportoMov As Decimal
        Public ImportoMovValAz As Decimal
        Public Cambio As Decimal
        Public CodConto As String
        Public DescConto As String
        ''' <summary>
        ''' Held as Integer, like most dates in this file, whereas ConfRegAuto.DataUltimaEsecuz and
        ''' TestataRiepilogoCONAI.DataCreazione are Date; moving a value between the two kinds needs
        ''' an explicit conversion.
        ''' </summary>
        Public DataDoc As Integer
        Public NumDoc As String
        Public AnnoGiornale As Integer
        Public AnnoCoge As Integer
        Public DataRegistrazione As Integer
        Public DataCompetenza As Integer
        Public CodModPag As String
        Public KFatt As Integer
        Public NumPrIva As String
        Public NumSDI As String
        Public CodIva As String 'CODICE IVA COLLEGATO A TIPO RIGA (Senza Codice Iva vi è Tipo Riga = CNT)
        Public CodRegIva As String
        Public TipoRegIva As String 'Codice Causale di Iva
        Public ImponibileMov As Decimal
        Public ImpostaMov As Decimal
        Public ImponibileMovValAz As Decimal
        Public ImpostaMovValAz As Decimal
        Public StatoReg As String
        Public PercIndetr As Integer
        Public KregTestata As Integer 'KREG COLLEGAMENTO RIGA I.V.A CON TESTATA DI GIORNALE.
        Public NumRigaGiornaleIva As Integer 'KREG COLLEGAMENTO RIGA RIGA DI GIORNALE CON RIGA DI REGISTRO IVA. 
        Public NumRigaGiornale As Integer 'VOCE DI RIGA DEL DOCUMENTO GIORNALE
        Public UsaRatRis As Boolean
        ''' <summary>
        ''' Left unset, this reads as PrimaNota (0), not Nessuna (-1).
        ''' </summary>
        Public SezRegistrazione As SezRegistrazione
        ''' <summary>
        ''' A default InfoCespite is PresenteContoCespite (0), not Nessuna (-1), so code that means
        ''' "no information" must set it explicitly.
        ''' </summary>
        Public InfoCespite As InfoCespite
        Public PwInUser As String
        Public PwInDate As Integer
        Public LastPWModDate As Integer
        Public LastPWModUsr As String
        Public KConfRegAuto As Integer
        Public CodContatoreProtocollo As String
        Public KRegCollegatoAuto As Integer
        Public ListaChiaviGiroDaRiceEmett As String

    End Structure

    ''' <summary>
    ''' Same field names and types as RecordGiornale minus eleven: PWUtente, DescConto,
    ''' NumRigaGiornale, UsaRatRis, SezRegistrazione, InfoCespite, LastPWModDate, LastPWModUsr,
    ''' KConfRegAuto, KRegCollegatoAuto and ListaChiaviGiroDaRiceEmett. The two are distinct types,
    ''' so data moves between them field by field, and a field added to one is not picked up by the
    ''' other.
    ''' </summary>
    Public Structure RecordGiornaleSave
        Public Chiave As Integer
        Public SegnoRecord As SegnoRecord
        Public MovProvv As Boolean 'MOVIMENTO PROVVISORIO
        Public NumReg As Integer
        Public NumRegRow As Integer
        Public CausCont As String
        Public TipoRiga As String
        Public DescRiga As String
        Public Valuta As String
        Public ImportoMov As Decimal
        Public ImportoMovValAz As Decimal
        Public Cambio As Decimal
        Public CodConto As String
        Public DataDoc As Integer
        Public NumDoc As String
        Public AnnoGiornale As Integer
        Public AnnoCoge As Integer
        Public DataRegistrazione As Integer
        Public DataCompetenza As Integer
        Public CodModPag As String
        Public KFatt As Integer
        Public NumPrIva As String
        Public NumSDI As String
        Public CodIva As String 'CODICE IVA COLLEGATO A TIPO RIGA (Senza Codice Iva vi è Tipo Riga = CNT)
        Public CodRegIva As String
        Public TipoRegIva As String 'Codice Causale di Iva
        Public ImponibileMov As Decimal
        Public ImpostaMov As Decimal
        Public ImponibileMovValAz As Decimal
        Public ImpostaMovValAz As Decimal
        Public StatoReg As String
        Public PercIndetr As Integer
        Public KregTestata As Integer 'KREG COLLEGAMENTO RIGA I.V.A CON TESTATA DI GIORNALE.
        Public NumRigaGiornaleIva As Integer 'KREG COLLEGAMENTO RIGA RIGA DI GIORNALE CON RIGA DI REGISTRO IVA. 
        Public PwInUser As String
        Public PwInDate As Integer
        Public CodContatoreProtocollo As String


    End Structure

    ''' <summary>
    ''' Each instance carries its own SegnoRecord and CostoAggiuntivo flag; on a new instance these
    ''' read Positivo (Dare) and False. Unit and assigned amounts each come as a plain and a
    ''' Va-suffixed Decimal.
    ''' </summary>
    Public Structure RecordGiornaleCesp
        Public Chiave As Integer
        Public KReg As Integer
        Public Contropartita As String
        Public CespiteRif As String
        Public Qta As Decimal
        Public ImportoUnit As Decimal
        Public ImportoUnitVa As Decimal
        Public ImportoAss As Decimal
        Public ImportoAssVa As Decimal
        Public SegnoRecord As SegnoRecord
        Public CostoAggiuntivo As Boolean
        Public PwInUser As String
        Public PwInDate As Integer
    End Structure

    ''' <summary>
    ''' Differs from RecordGiornaleCoAnSave only by the two trailing strings Cig and Cup.
    ''' </summary>
    Public Structure RecordGiornaleCoAn

        Public Chiave As Integer
        Public KReg As Integer
        Public ContoDiCosto As String
        Public Contropartita As String
        Public CentroDiCosto As String
        Public VoceDiCosto As String
        Public Importo As Decimal
        Public ImportoVa As Decimal
        Public DataReg As Integer
        Public DataComp As Integer
        Public SegnoRecord As SegnoRecord
        Public PwInUser As String
        Public PwInDate As Integer
        Public Cig As String
        Public Cup As String

    End Structure

    ''' <summary>
    ''' Identical to RecordGiornaleCoAn minus Cig and Cup, so copying a CoAn row into this type
    ''' field by field drops those two values.
    ''' </summary>
    Public Structure RecordGiornaleCoAnSave

        Public Chiave As Integer
        Public KReg As Integer
        Public ContoDiCosto As String
        Public Contropartita As String
        Public CentroDiCosto As String
        Public VoceDiCosto As String
        Public Importo As Decimal
        Public ImportoVa As Decimal
        Public DataReg As Integer
        Public DataComp As Integer
        Public SegnoRecord As SegnoRecord
        Public PwInUser As String
        Public PwInDate As Integer

    End Structure

#End Region

#Region " REGISTRO IVA "

    ''' <summary>
    ''' All totals are Decimal and start at 0; Periodo starts at Selezionato (0), not NonImpostato
    ''' (-1), so an instance never assigned a period still reads as Selezionato.
    ''' </summary>
    Public Structure InfoLiquidazIva

        Public Chiave As Integer
        Public AnnoCont As Integer
        Public Periodo As Periodo
        Public DataDa As Integer
        Public DataA As Integer
        Public ImpoIvaEsigibile As Decimal
        Public ImpostaDetrEsigibile As Decimal
        Public ImpoIvaAcquisti As Decimal
        Public ImpostaDetrAcquisti As Decimal
        Public IvaCreditoDebito As Decimal
        Public CredDebPeriodoPrec As Decimal
        Public IvaCreditoDebitoPPeriodoPrec As Decimal
        Public CreditoAnnoPrec As Decimal
        Public CreditoCompensResiduoIniPer As Decimal
        Public IvaDedottaCredPrec As Decimal
        Public CreditoCompensResiduoFinePer As Decimal
        Public IvaDaVersare As Decimal
        Public UltimaPaginaStampata As Integer

    End Structure

    ''' <summary>
    ''' Pairs a register code, year, Periodo and date range with Decimal totals plus the integers
    ''' LastPagePrint and LastRowPrint, all 0 on a new instance.
    ''' </summary>
    Public Structure InfoRigaRegIvaDef
        Public Chiave As Integer
        Public CodRegIva As String
        Public AnnoCont As Integer
        Public Periodo As Periodo
        Public DataDa As Integer
        Public DataA As Integer
        Public CodIva As String
        Public Imponibile As Decimal
        Public Imposta As Decimal
        Public ImpostaDetr As Decimal
        Public CodNumeratore As String
        Public LastPagePrint As Integer
        Public LastRowPrint As Integer
    End Structure
#End Region

#Region " CONTI "

    ''' <summary>
    ''' Two parallel runs of fourteen Decimal slots, Saldo00 to Saldo13 and Fatt00 to Fatt13, with
    ''' no index accessor like SaldoConto's, so every slot has to be named in code and a loop over
    ''' slots needs its own Select Case.
    ''' </summary>
    Public Structure SaldoContoFatt
        Public CodConto As String
        Public SezRegistrazione As SezRegistrazione
        Public Valuta As String
        Public Anno As Integer
        Public Saldo00 As Decimal
        Public Saldo01 As Decimal
        Public Saldo02 As Decimal
        Public Saldo03 As Decimal
        Public Saldo04 As Decimal
        Public Saldo05 As Decimal
        Public Saldo06 As Decimal
        Public Saldo07 As Decimal
        Public Saldo08 As Decimal
        Public Saldo09 As Decimal
        Public Saldo10 As Decimal
        Public Saldo11 As Decimal
        Public Saldo12 As Decimal
        Public Saldo13 As Decimal


        Public Fatt00 As Decimal
        Public Fatt01 As Decimal
        Public Fatt02 As Decimal
        Public Fatt03 As Decimal
        Public Fatt04 As Decimal
        Public Fatt05 As Decimal
        Public Fatt06 As Decimal
        Public Fatt07 As Decimal
        Public Fatt08 As Decimal
        Public Fatt09 As Decimal
        Public Fatt10 As Decimal
        Public Fatt11 As Decimal
        Public Fatt12 As Decimal
        Public Fatt13 As Decimal

    End Structure

    ''' <summary>
    ''' Same header fields as SaldoContoFatt but a single run of fourteen slots, reachable by number
    ''' through ImpostaValore, SommaValore and RecuperaValore, which all use the same 0 to 13
    ''' mapping.
    ''' </summary>
    Public Structure SaldoConto
        Public CodConto As String
        Public SezRegistrazione As SezRegistrazione
        Public Valuta As String
        Public Anno As Integer
        Public Valore00 As Decimal
        Public Valore01 As Decimal
        Public Valore02 As Decimal
        Public Valore03 As Decimal
        Public Valore04 As Decimal
        Public Valore05 As Decimal
        Public Valore06 As Decimal
        Public Valore07 As Decimal
        Public Valore08 As Decimal
        Public Valore09 As Decimal
        Public Valore10 As Decimal
        Public Valore11 As Decimal
        Public Valore12 As Decimal
        Public Valore13 As Decimal

        ''' <summary>
        ''' Overwrites the slot whose two-digit suffix equals indxValore: ImpostaValore(7, 5D) sets
        ''' Valore07 to 5. Any index outside 0 to 13, such as -1 or 14, falls to Case Else and
        ''' throws a plain Exception whose message is er_indx_saldo_ followed by the index, e.g.
        ''' er_indx_saldo_14, leaving every slot unchanged.
        ''' </summary>
        Public Sub ImpostaValore(ByVal indxValore As Integer, ByVal valore As Decimal)
            Select Case indxValore
                Case 0
                    Valore00 = valore
                Case 1
                    Valore01 = valore
                Case 2
                    Valore02 = valore
                Case 3
                    Valore03 = valore
                Case 4
                    Valore04 = valore
                Case 5
                    Valore05 = valore
                Case 6
                    Valore06 = valore
                Case 7
                    Valore07 = valore
                Case 8
                    Valore08 = valore
                Case 9
                    Valore09 = valore
                Case 10
                    Valore10 = valore
                Case 11
                    Valore11 = valore
                Case 12
                    Valore12 = valore
                Case 13
                    Valore13 = valore
                Case Else
                    Throw New Exception("er_indx_saldo_" & indxValore)
            End Select

        End Sub
        ''' <summary>
        ''' Adds instead of replacing: ImpostaValore(3, 10D) then SommaValore(3, -4D) leaves
        ''' Valore03 at 6. Because it changes the structure's own fields, calling it on a temporary
        ''' copy, such as the value returned by a List(Of SaldoConto) indexer or a property, updates
        ''' only that copy, while an array element or a local variable is updated in place. A sum
        ''' past the Decimal range raises OverflowException.
        ''' </summary>
        Public Sub SommaValore(ByVal indxValore As Integer, ByVal valore As Decimal)
            Select Case indxValore
                Case 0
                    Valore00 += valore
                Case 1
                    Valore01 += valore
                Case 2
                    Valore02 += valore
                Case 3
                    Valore03 += valore
                Case 4
                    Valore04 += valore
                Case 5
                    Valore05 += valore
                Case 6
                    Valore06 += valore
                Case 7
                    Valore07 += valore
                Case 8
                    Valore08 += valore
                Case 9
                    Valore09 += valore
                Case 10
                    Valore10 += valore
                Case 11
                    Valore11 += valore
                Case 12
                    Valore12 += valore
                Case 13
                    Valore13 += valore
                Case Else
                    Throw New Exception("er_indx_saldo_" & indxValore)
            End Select


        End Sub
        ''' <summary>
        ''' Reads with the same 0 to 13 mapping and the same er_indx_saldo_ exception, so For i = 0
        ''' To 13 visits every slot exactly once; a slot never written returns 0.
        ''' </summary>
        Public Function RecuperaValore(ByVal indxValore As Integer) As Decimal

            Select Case indxValore
                Case 0
                    Return Valore00
                Case 1
                    Return Valore01
                Case 2
                    Return Valore02
                Case 3
                    Return Valore03
                Case 4
                    Return Valore04
                Case 5
                    Return Valore05
                Case 6
                    Return Valore06
                Case 7
                    Return Valore07
                Case 8
                    Return Valore08
                Case 9
                    Return Valore09
                Case 10
                    Return Valore10
                Case 11
                    Return Valore11
                Case 12
                    Return Valore12
                Case 13
                    Return Valore13
                Case Else
                    Throw New Exception("er_indx_saldo_" & indxValore)
            End Select

        End Function

    End Structure

    ''' <summary>
    ''' Keeps fourteen Valore slots like SaldoConto but has none of its index methods, so slots are
    ''' addressed by field name. It adds SezConto, CodContoClie, CentroDiCosto, VoceDiCosto, Cig and
    ''' Cup beside the account code.
    ''' </summary>
    Public Structure SaldoContoCoAn
        Public CodConto As String
        Public SezRegistrazione As SezRegistrazione
        Public SezConto As SezConto
        Public CodContoClie As String
        Public CentroDiCosto As String
        Public VoceDiCosto As String
        Public Cig As String
        Public Cup As String
        Public Anno As Integer
        Public Valuta As String
        Public Valore00 As Decimal
        Public Valore01 As Decimal
        Public Valore02 As Decimal
        Public Valore03 As Decimal
        Public Valore04 As Decimal
        Public Valore05 As Decimal
        Public Valore06 As Decimal
        Public Valore07 As Decimal
        Public Valore08 As Decimal
        Public Valore09 As Decimal
        Public Valore10 As Decimal
        Public Valore11 As Decimal
        Public Valore12 As Decimal
        Public Valore13 As Decimal

    End Structure
#End Region

#Region " CONFREGAUTO "
    ''' <summary>
    ''' On a new instance TipoImporto reads Imponibile, PeriodoRegAuto SingoloMovimento and both
    ''' SezRegistrazione fields PrimaNota, all 0, rather than their -1 Nessuno/Nessuna values.
    ''' DataUltimaEsecuz is a Date and starts at Date.MinValue.
    ''' </summary>
    Public Structure ConfRegAuto
        Public Chiave As Integer
        Public FitrCausCont As String
        Public FiltrControPart As String
        Public FiltrSezReg As SezRegistrazione
        Public ContoDare As String
        Public ContoAvere As String
        Public TipoImporto As TipoImporto
        Public PeriodoRegAuto As PeriodoRegAuto
        Public SezReg As SezRegistrazione
        Public DescMov As String
        Public DataUltimaEsecuz As Date
    End Structure
#End Region

#Region " LIPE "

    ''' <summary>
    ''' Header fields followed by three identical blocks of eight fields suffixed 01, 02 and 03
    ''' (SubForn, EventEcc, OperazStraord, CreditoIvaAnnoPrec, CreditiImposta, AccontoDovuto,
    ''' DebitoIva, CreditoIvaPerPrec). With no indexer, code handling block n picks the suffixed
    ''' fields by name, and a new field belongs in all three blocks.
    ''' </summary>
    Public Structure Lipe
        Public Chiave As Integer
        Public Anno As Integer
        Public Periodo As Periodo
        Public ValiditaDa As Integer
        Public ValiditaA As Integer
        ''' <summary>
        ''' MetodoAcconto, ImpegnoTrasmissione and EventiEccezionaliLIPE use 0 for Nessuno, so a new
        ''' Lipe starts with all three at Nessuno, unlike the -1-based enums elsewhere.
        ''' </summary>
        Public MetodoAcconto As MetodoAcconto
        Public Inviato As Boolean
        Public PIvaContr As String
        Public CFContr As String
        Public FirmaContr As Boolean
        Public CFDichiarante As String
        Public CodCarica As Integer
        Public CFSocDich As String
        Public CFIncaricato As String
        Public ImpegnoTrasmissione As ImpegnoTrasmissione
        Public DataImpegno As Integer
        Public FirmaImpegno As Boolean
        Public SubForn01 As Boolean
        Public EventEcc01 As EventiEccezionaliLIPE
        Public OperazStraord01 As Boolean
        Public CreditoIvaAnnoPrec01 As Decimal
        Public CreditiImposta01 As Decimal
        Public AccontoDovuto01 As Decimal
        Public DebitoIva01 As Decimal
        Public CreditoIvaPerPrec01 As Decimal
        Public SubForn02 As Boolean
        Public EventEcc02 As EventiEccezionaliLIPE
        Public OperazStraord02 As Boolean
        Public CreditoIvaAnnoPrec02 As Decimal
        Public CreditiImposta02 As Decimal
        Public AccontoDovuto02 As Decimal
        Public DebitoIva02 As Decimal
        Public CreditoIvaPerPrec02 As Decimal
        Public SubForn03 As Boolean
        Public EventEcc03 As EventiEccezionaliLIPE
        Public OperazStraord03 As Boolean
        Public CreditoIvaAnnoPrec03 As Decimal
        Public CreditiImposta03 As Decimal
        Public AccontoDovuto03 As Decimal
        Public DebitoIva03 As Decimal
        Public CreditoIvaPerPrec03 As Decimal
        Public PwInUser As String
        Public PwInDate As Integer
    End Structure

    ''' <summary>
    ''' PeriodoIva starts at Periodo.Selezionato (0) and every Decimal total at 0 until assigned.
    ''' </summary>
    Public Structure LipeTotali
        Public Chiave As Integer
        Public KEstrazione As Integer
        Public PeriodoIva As Periodo
        Public TotaleOperazAttive As Decimal
        Public TotaleOperazPassive As Decimal
        Public IvaEsigibile As Decimal
        Public IvaDetratta As Decimal
        Public VersamentiAutoUE As Decimal
        Public PwInUser As String
        Public PwInDate As Integer
    End Structure

#End Region

#Region " SPESOMETRO "

    Public Structure Spesometro
        Public Chiave As Integer
        Public Periodo As Periodo
        Public ValiditaDa As Integer
        Public ValiditaA As Integer
        Public Inviato As Boolean
        Public Identificativo As String
        Public CFDelegato As String
        Public CodCarica As Integer
        Public PwInUser As String
        Public PwInDate As Integer
    End Structure

    ''' <summary>
    ''' The four RF-prefixed strings repeat RagioneSociale, CodIsoNazione, PartitaIva and Persona as
    ''' a second set stored next to the KRapprFisc integer.
    ''' </summary>
    Public Structure TestataSpesometro
        Public Chiave As Integer
        Public KEstrazione As Integer
        Public TipoEstr As TipoScadenziario
        Public Elemento As String
        Public RagioneSociale As String
        Public CodIsoNazione As String
        Public PartitaIva As String
        Public Persona As String
        Public Indirizzo As String
        Public Civico As String
        Public Localita As String
        Public Provincia As String
        Public Cap As String
        Public Nazione As Integer
        Public KRapprFisc As Integer
        Public RFRagioneSociale As String
        Public RFCodIsoNazione As String
        Public RFPartitaIva As String
        Public RFPersona As String
        Public PwInUser As String
        Public PwInDate As Integer
    End Structure

    ''' <summary>
    ''' Aliquota is Decimal while PercIndetr is Integer, so the two percentages cannot hold the same
    ''' precision; Esigibilita starts as False.
    ''' </summary>
    Public Structure RigaSpesometro
        Public Chiave As Integer
        Public KTestata As Integer
        Public NumDoc As String
        Public CodTipoDocTrasm As String
        Public DataDoc As Integer
        Public DataReg As Integer
        Public Imponibile As Decimal
        Public Imposta As Decimal
        Public CodIva As String
        Public Aliquota As Decimal
        Public PercIndetr As Integer
        Public Esigibilita As Boolean
        Public CodNatura As String
        Public CodRegIva As String
        Public TipoRegistro As String
        Public PwInUser As String
        Public PwInDate As Integer
    End Structure

#End Region

#Region " PROPOSTA ESTEROMETRO "
    Public Structure PropostaEsterometro
        Public Chiave As Integer
        Public ChiaveFatt As Integer
        Public NumeroFatt As String
        Public DataFatt As Integer
        Public IdSdi As String
        Public Fornitore As String
        Public CodIva As String
        Public RegistroIva As String
        Public Imponibile As Decimal
        Public Imposta As Decimal
        Public NumFattProposta As String
        Public KReg As Integer
        Public DataRegistrazione As Integer

        'Utilizzati sono in alcune query di lettura per valorizzare una parte di record
        Public KFattProposta As Integer
    End Structure
#End Region

#Region " ESTRAZIONE INTRA "

    ''' <summary>
    ''' TipoEstrazione starts at Cessione (0), not Nessuno (-1), so an extraction whose type was
    ''' never set is indistinguishable from a Cessione one.
    ''' </summary>
    Public Structure EstrazioneIntra
        Public Chiave As Integer
        Public TipoEstrazione As TipoEstrazioneIntra

        Public Periodo As Periodo
        Public ValiditaDa As Integer
        Public ValiditaA As Integer
        Public RegConfermata As Boolean
        Public NumRiferimento As String
        Public CessBeniSMarino As Boolean
        Public PwInUser As String
        Public PwInDate As Integer
    End Structure

    Public Structure TestataRecordIntra
        Public Chiave As Integer
        Public KEstrazione As Integer
        Public KRegConta As Integer
        Public NumRegConta As Integer              'NUMERO DI REGISTRAZIONE DEL MOVIMENTO DI GIORNALE.
        Public CodCausCont As String               'ORDINAMENTO  N. INTERNO
        Public CodRegIva As String
        Public KFatt As Integer
        Public NumFattura As String
        Public NumProtocollo As String
        Public DataDoc As Integer
        Public DataCompetenza As Integer
        Public CodElemento As String               'CODICE ANAGRAFICA
        Public RagioneSocialeEle As String
        Public CodIsoNazioneEle As String
        Public PartitaIva As String
        Public ValutaStatoForn As String
        Public ValutaDoc As String
        Public CambioDoc As Decimal
        Public CodNaturaTransazione As String
        Public CodCondConsegna As String
        Public CodModoTrasporto As String
        Public CosIsoEleOrigine As String
        Public ProvinciaOrigine As String
        Public CodCausVenAcq As String          'CAUSALE TRASPORTO(Codice non obligatorio)
        Public ImportoTotale As Decimal           'IMPORTO TOTALE ( importo della fattura in Euro(arrotondato))
        Public ImportoTotaleVa As Decimal
        Public CodiceServizio As Integer
        Public ModErogazione As String ' N.D. Campo rilevato ad inizio Gennaio 2018
        Public ModIncasso As String ' N.D. Campo rilevato ad inizio Gennaio 2018
        Public Rettifica As Boolean   ' N.D. Campo rilevato ad inizio Gennaio 2018
        Public AnnoRifRett As Integer
        Public MeseRiffRett As Integer
        Public ProtocolloRett As String
        Public CodSezDoganaRett As String
        Public PwInUser As String
        Public PwInDate As Integer
    End Structure

    ''' <summary>
    ''' VaTot and VaTotVa come with their own comments; IsServizi starts False on a new row.
    ''' </summary>
    Public Structure RigaRecordIntra
        Public Chiave As Integer
        Public KTestataIntra As Integer
        Public CodiceTariffa As String
        Public IsoOrigineMerce As String
        Public Qta As Decimal
        Public PesoNetto As Decimal
        Public PesoLordo As Decimal
        Public ValoreStat As Decimal
        Public VaTot As Decimal              'IMPORTO ONERE LAVORAZIONE (Non trattato in elaborazione)
        Public VaTotVa As Decimal            'IMPORTO AGGIUNTIVO ( Non trattato in elaborazione)
        Public IsServizi As Boolean 'SIGNIFICA RIGA DI SERVIZI
        ''' <summary>
        ''' Typed SegnoRecord, so it uses the same Dare/Positivo = 0 and Avere/Negativo = 1 coding
        ''' as the giornale records.
        ''' </summary>
        Public SegnoOperazioneRett As SegnoRecord
        Public PwInUser As String
        Public PwInDate As Integer
    End Structure

#End Region

#Region " RATEI_RISCONTI "
    ''' <summary>
    ''' Its enum fields start at 0: Tipo = Rateo, AvanzConta = NonIniziata, VersioneCalcolo =
    ''' RettificaAnnoChiusura and ModRilevazRatRis = Annuale. The insert fields are spelled PwInsUsr
    ''' and PwInsDate here, not PwInUser and PwInDate as in the other structures.
    ''' </summary>
    Public Structure TestataRateoRisconto
        Public Chiave As Integer
        Public Numero As String
        Public Tipo As TipoRateoRisconto
        Public DataIniComp As Integer
        Public DataFinComp As Integer
        Public Conto As String
        Public Valuta As String
        Public Cambio As Decimal
        Public Importo As Decimal
        Public ImportoVa As Decimal
        Public KFattura As Integer
        Public KRegContFatt As Integer  'Sola fatture
        Public Ciclo As TipoCausale
        Public NumeroFattura As String
        Public AvanzConta As AvanzamentoContabilizzazione
        Public Descrizione As String
        Public PwInsUsr As String
        Public PwInsDate As Integer
        Public VersioneCalcolo As VersioneCalcolo
        Public UsaAnalitica As Boolean
        Public KRegExtraContRipAnal As Integer
        Public ModRilevazRatRis As ModRilevazRatRis
    End Structure
    ''' <summary>
    ''' A row has its own AvanzConta, so the header and each of its rows carry separate
    ''' AvanzamentoContabilizzazione values that can differ.
    ''' </summary>
    Public Structure RigaRateoRisconto
        Public Chiave As Integer
        Public KRateoRisconto As Integer
        Public NumScaglione As Integer
        Public DataIniComp As Integer
        Public DataFinComp As Integer
        Public Importo As Decimal
        Public ImportoVa As Decimal
        Public AvanzConta As AvanzamentoContabilizzazione
        Public KregCont As Integer
        Public KregExtraRilev As Integer
    End Structure
#End Region

#Region " TESTATA CONAI "

    ''' <summary>
    ''' DataCreazione is a Date while DataDa and DataA are Integer; Inviato starts False.
    ''' </summary>
    Public Structure TestataRiepilogoCONAI
        Public Chiave As Integer
        Public Descrizione As String
        Public DataDa As Integer
        Public DataA As Integer
        Public DataCreazione As Date
        Public UserCreazione As String
        Public ChiaveDoc As Integer
        Public Inviato As Boolean
    End Structure


#End Region

#Region " MOvimentazioneIntraExcel "


#End Region

#Region " Info Giornale Def "

    Public Structure InfoGiornaleDef
        Public Chiave As Integer
        Public AnnoCont As Integer
        Public LastRowPrint As Integer
        Public BolliApplicati As Integer
    End Structure

#End Region

#Region " Recupero movimenti giroconto per Comunicaz. Ricevute "


#End Region


#Region " Sblocco programmazione RegAuto "

    Public Structure UsrSblocControls
        Public Chiave As Integer
        Public UserSblocco As String
        Public DataSblocco As Integer
    End Structure

#End Region

#Region " ENUM "

    ''' <summary>
    ''' Contabilizzato and ContabilizzatoExtra are aliases sharing 2 and 3 with Completata and
    ''' RilevazioneExtra, so they compare equal; Enum.ToString on 2 or 3 may return either name, so
    ''' storing the number keeps a value unambiguous where storing the name does not.
    ''' </summary>
    Public Enum AvanzamentoContabilizzazione
        Nessuno = -1
        NonIniziata = 0
        Parziale = 1
        Completata = 2
        RilevazioneExtra = 3 : Contabilizzato = Completata : ContabilizzatoExtra = RilevazioneExtra
    End Enum

    ''' <summary>
    ''' Values run from -1 to 6 with no gaps and no aliases; a field of this type starts at
    ''' DataFattura (0).
    ''' </summary>
    Public Enum DataCompIvaCalc
        Nessuno = -1
        DataFattura = 0
        DataRegistrazione = 1
        DataCompetenza = 2
        DataFatt10Mese = 3
        FineMeseCalc15 = 4
        DataFatt15Mese = 5
        FineMeseDataReg = 6
    End Enum

    Public Enum EventiEccezionaliLIPE
        Nessuno = 0
        VittimaUsuraRichiesteEstorsive = 1
        Altro = 2
    End Enum

    Public Enum ImpegnoTrasmissione
        Nessuno = 0
        Contribuente = 1
        Dichiarante = 2
    End Enum

    Public Enum InfoCespite
        Nessuna = -1
        PresenteContoCespite = 0
        CespiteDaAssegnare = 1
    End Enum

    Public Enum MetodoAcconto
        Nessuno = 0
        Storico = 1
        Previsionale = 2
        AnaliticoEffettivo = 3
        SettoriSpeciali = 4
    End Enum

    ''' <summary>
    ''' NonSpecificata is an alias of Nessuno, both -1, so they compare equal; Pagamento takes 0 and
    ''' is therefore what an unset field reads as.
    ''' </summary>
    Public Enum ModRilevRitenuta
        Nessuno = -1
        NonSpecificata = Nessuno
        Pagamento = 0
        RegFattura = 1
    End Enum

    Public Enum ModRilevazRatRis
        Nessuno = -1
        Annuale = 0
        MensilePrimaNota = 1
        MensileExtraCont = 2
    End Enum

    ''' <summary>
    ''' Values 1 to 12 are Periodo01 to Periodo12, 13 is skipped, the four trimestre values take 14
    ''' to 17 and Annuale 18. Selezionato is 0 and is the default for every Periodo field.
    ''' CInt(Periodo.PrimoTrimestre) is 14, outside the 0 to 13 range SaldoConto's index methods
    ''' accept.
    ''' </summary>
    Public Enum Periodo
        NonImpostato = -1
        Selezionato = 0
        Periodo01 = 1
        Periodo02 = 2
        Periodo03 = 3
        Periodo04 = 4
        Periodo05 = 5
        Periodo06 = 6
        Periodo07 = 7
        Periodo08 = 8
        Periodo09 = 9
        Periodo10 = 10
        Periodo11 = 11
        Periodo12 = 12
        PrimoTrimestre = 14
        SecondoTrimestre = 15
        TerzoTrimestre = 16
        QuartoTrimestre = 17
        Annuale = 18
    End Enum

    Public Enum PeriodoRegAuto
        Nessuno = -1
        SingoloMovimento = 0
        Giornaliero = 1
        Mensile = 2
        Trimestrale = 3
        Semestrale = 4
    End Enum

    ''' <summary>
    ''' Dare and Positivo share 0 and Avere and Negativo share 1, so either name reads the same
    ''' stored value. An unset field reads as Positivo/Dare, never as Nessuno (-1).
    ''' </summary>
    Public Enum SegnoRecord
        Nessuno = -1
        Positivo = 0
        Negativo = 1
        Dare = Positivo
        Avere = Negativo
    End Enum

    ''' <summary>
    ''' The default 0 is PrimaNota, so every structure holding this type starts there unless set to
    ''' Nessuna.
    ''' </summary>
    Public Enum SezRegistrazione
        Nessuna = -1
        PrimaNota = 0
        RegExtraContabile = 1
        RegProvvisoria = 2
        RegPareggio = 3
    End Enum

    ''' <summary>
    ''' The last line packs two new values, 7 and 8, and four aliases separated by colons; value 0
    ''' then has three names and 1 and 5 two each, so Enum.GetName on those numbers may return any
    ''' name bound to them.
    ''' </summary>
    Public Enum SoftwareContabilita
        Nessuno = -1
        MELLALIA_TeamSystem = 0
        GALDANEX_IbmACG = 1
        GALDANEX_WinLine = 2
        GARROREL_WinLine = 3
        Evtebex_LEMCO = 4
        Lorrenix_jGalileo = 5
        PegasoWeb = 6
        AS400_ACG = 7 : Evtebex_MIRONO = 8 : GALDANEX_BMACG = GALDANEX_IbmACG : MELLALIA_TEAMSYS = MELLALIA_TeamSystem : ELOS_TEAMSYS = MELLALIA_TeamSystem : LOMB_JGALILEO = Lorrenix_jGalileo
    End Enum

    ''' <summary>
    ''' Values -1 to 5 with no aliases; the default 0 is Cessione.
    ''' </summary>
    Public Enum TipoEstrazioneIntra
        Nessuno = -1
        Cessione = 0
        Acquisti = 1
        CessioneBeni = 2
        AcquistiBeni = 3
        ServiziResi = 4
        ServiziRicevuti = 5
    End Enum

    ''' <summary>
    ''' Has no Nessuno member, so an unset field of this type reads as Store (0).
    ''' </summary>
    Public Enum TipoImportIncasso
        Store = 0
        Service = 1
    End Enum

    ''' <summary>
    ''' Used by ConfRegAuto.TipoImporto; an unset field reads as Imponibile (0), and values run
    ''' without gaps from -1 to 9.
    ''' </summary>
    Public Enum TipoImporto
        Nessuno = -1
        Imponibile = 0
        CostoEffettivo = 1
        CostoStandard = 2
        ProvvigioneAgente = 3
        PremiPromo = 4
        RateiRisconti = 5
        Ammortamenti = 6
        ProvvigioneCapozona = 7
        ProvvigioneNegozio = 8
        Budget = 9
    End Enum

    ''' <summary>
    ''' Nessuno is 0 here, so an unset field already reads as Nessuno.
    ''' </summary>
    Public Enum TipoLiquidazione
        Nessuno = 0
        Mensile = 1
        Trimestrale = 2
    End Enum

    ''' <summary>
    ''' Private, so it can be used only inside FunzioniContabilita, across all its partial
    ''' declarations, and cannot appear in the signature of any public member.
    ''' </summary>
    Private Enum TipoMovContabile
        Testata = 0
        Contropartite = 1
        IVA = 2
        AutoFatture = 3
    End Enum

    ''' <summary>
    ''' An unset field reads as Rateo (0), not Nessuno (-1).
    ''' </summary>
    Public Enum TipoRateoRisconto
        Nessuno = -1
        Rateo = 0
        Risconto = 1
    End Enum

    ''' <summary>
    ''' Has no none member; the default 0 is DescRiga.
    ''' </summary>
    Public Enum TipoSostituzioneTxtDef
        DescRiga = 0
        NumDoc = 1
        Protocollo = 2
    End Enum

    ''' <summary>
    ''' An unset field reads as RettificaAnnoChiusura (0), not Nessuno (-1).
    ''' </summary>
    Public Enum VersioneCalcolo
        Nessuno = -1
        RettificaAnnoChiusura = 0
        SoloMovimentoApertura = 1
    End Enum

#End Region

End Class
