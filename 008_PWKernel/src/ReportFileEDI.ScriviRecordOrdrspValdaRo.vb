' Builds the text of each EDIFACT segment of an order response for the ValdaRo layout, with one
' public function per segment tag. Each function takes a filled segment record plus the separator
' and terminator characters. It returns the finished segment string, or an empty string after
' logging any exception with Login.Utente. The UNA function writes the separator characters
' themselves, and the same characters are passed into every other function, so one consistent set
' must be used for a whole interchange. Field values are concatenated verbatim, and each call is
' independent: none of these functions keeps state, orders segments or counts them.
Imports System.Xml.Serialization

Partial Public Class ReportFileEDI

#Region "Vendor ORDRSP"

#Region "3.2 ValdaRo"

    ''' <summary>
    ''' Writes the service string advice. The tag is followed directly by six single characters with
    ''' no separator between them: the separator the other functions use between sub-values, the one
    ''' they use between elements, the decimal mark, the escape character, a fixed space, and the
    ''' terminator. With ':', '+', '.', '?' and "'" the result is UNA:+.? '.
    ''' </summary>
    Public Function ScriviRecord_UNA_ORDRSP_ValdaRo(ByVal RecordUna As UNA_ORDRSP) As String
        ScriviRecord_UNA_ORDRSP_ValdaRo = ""
        Try
            ScriviRecord_UNA_ORDRSP_ValdaRo = "UNA" &
                                   RecordUna.SeparatoreDati &
                                   RecordUna.SeparatoreGruppo &
                                   RecordUna.SeparatoreDecimali &
                                   RecordUna.CarattereEscape &
                                   " " &
                                   RecordUna.CarattereTerminazione
        Catch ex As Exception
            ' On any failure the exception is logged with Login.Utente and the result falls back
            ' to "". An example is RecordUna being Nothing, which throws on the first property
            ' access. Callers then receive an empty string in place of a segment.
            Utility.LogRecord(ex, Login.Utente)
            ScriviRecord_UNA_ORDRSP_ValdaRo = ""
        End Try
    End Function

    ''' <summary>
    ''' Interchange header. The syntax identifier and version share one element, and the sender and
    ''' the recipient each form an element with an optional qualifier. The date and time come next,
    ''' then the control reference. With '+' and ':' and no qualifiers this gives
    ''' UNB+ID:VER+SENDER+RECIP+DATE:TIME+REF'.
    ''' </summary>
    Public Function ScriviRecord_UNB_ORDRSP_ValdaRo(ByVal RecordUnb As UNB_ORDRSP, ByVal SeparatoreGruppo As String, ByVal SeparatoreDati As String, ByVal CarattereTerminazione As String)
        Try
            Dim strUNB As String = "UNB"
            strUNB += SeparatoreGruppo
            strUNB += RecordUnb.SintaxIdentifier
            strUNB += SeparatoreDati
            strUNB += RecordUnb.SyntaxVersionNumber & SeparatoreGruppo
            strUNB += RecordUnb.InterchangeSenderIdentification
            ' Appending "" first turns Nothing into an empty string. A missing or whitespace-only
            ' qualifier is therefore skipped together with its data separator, instead of leaving
            ' a trailing ':'.
            If (RecordUnb.IdentificationCodeQualifier & "").Trim <> "" Then strUNB += SeparatoreDati & RecordUnb.IdentificationCodeQualifier
            strUNB += SeparatoreGruppo
            strUNB += RecordUnb.InterchangeRecipientID
            If (RecordUnb.IdentificationCodeQualifierInterRecipient & "").Trim <> "" Then strUNB += SeparatoreDati & RecordUnb.IdentificationCodeQualifierInterRecipient
            strUNB += SeparatoreGruppo
            ' Date and time are joined by the data separator inside one element and are appended
            ' exactly as supplied; no date formatting happens here.
            strUNB += RecordUnb.DatePreparation & SeparatoreDati
            strUNB &= RecordUnb.TimePreparation
            strUNB += SeparatoreGruppo
            strUNB += RecordUnb.InterchangeControlRef
            strUNB += CarattereTerminazione
            Return strUNB

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Message header. The reference number is its own element, followed by one element of five
    ''' sub-values: type, version, release, controlling agency and assigned code, giving
    ''' UNH+REF+TYPE:VER:REL:AG:CODE'. Every sub-value is written even when empty, so all separators
    ''' always appear.
    ''' </summary>
    Public Function ScriviRecord_UNH_ORDRSP_ValdaRo(ByVal RecordUnh As UNH_ORDRSP, ByVal SeparatoreGruppo As String, ByVal SeparatoreDati As String, ByVal CarattereTerminazione As String)
        Try
            Dim strUNH As String = "UNH"
            strUNH += SeparatoreGruppo
            strUNH += RecordUnh.NumeroRiferimentoMessaggio
            strUNH += SeparatoreGruppo
            strUNH += RecordUnh.IdentificatoreTipoMessaggio
            strUNH += SeparatoreDati
            strUNH += RecordUnh.NrVersioneTipoMessaggio
            strUNH += SeparatoreDati
            strUNH += RecordUnh.NrRealeaseTipoMessaggio
            strUNH += SeparatoreDati
            strUNH += RecordUnh.CodiceAgenziaControllo
            strUNH += SeparatoreDati
            strUNH += RecordUnh.CodiceAssegnatoIstituto
            strUNH += CarattereTerminazione
            Return strUNH

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The document code and number come from the record, but the third element is always the fixed
    ''' value "9", regardless of the record's contents.
    ''' </summary>
    Public Function ScriviRecord_BGM_ORDRSP_ValdaRo(ByVal RecordBgm As BGM_ORDRSP, ByVal SeparatoreGruppo As String, ByVal SeparatoreDati As String, ByVal CarattereTerminazione As String)
        Try
            Dim strBGM As String = "BGM"
            strBGM += SeparatoreGruppo
            strBGM += RecordBgm.NomeDocumentoCodificato
            strBGM += SeparatoreGruppo
            strBGM += RecordBgm.NumeroDocumento
            strBGM += SeparatoreGruppo
            strBGM += "9"
            strBGM += CarattereTerminazione
            Return strBGM

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    Public Function ScriviRecord_DTM_ORDRSP_ValdaRo(ByVal RecordDTM As DTM_ORDRSP, ByVal SeparatoreGruppo As String, ByVal SeparatoreDati As String, ByVal CarattereTerminazione As String)
        Try
            Dim strDTM As String = "DTM"
            strDTM += SeparatoreGruppo
            ' A qualifier of "076" or "76" is rewritten to "69". Any other value, including an
            ' empty one, is copied unchanged, and the date value and format qualifier follow as
            ' sub-values.
            Select Case RecordDTM.QualificatoreDataOra
                Case "076", "76"
                    strDTM += "69"
                Case Else
                    strDTM += RecordDTM.QualificatoreDataOra
            End Select
            strDTM += SeparatoreDati
            strDTM += RecordDTM.DataOraPeriodo
            strDTM += SeparatoreDati
            strDTM += RecordDTM.QualificatoreFormato
            strDTM += CarattereTerminazione
            Return strDTM

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    Public Function ScriviRecord_RFF_ORDRSP_ValdaRo(ByVal RecordRFF As RFF_ORDRSP, ByVal SeparatoreGruppo As String, ByVal SeparatoreDati As String, ByVal CarattereTerminazione As String)
        Try
            Dim strRFF As String = "RFF"
            strRFF += SeparatoreGruppo
            strRFF += RecordRFF.QualificatoreRiferimento
            strRFF += SeparatoreDati
            strRFF += RecordRFF.NumeroRiferimento
            ' The line number sub-value is optional. When it is Nothing or blank it is omitted
            ' along with its separator, giving RFF+Q:NUM' instead of RFF+Q:NUM:LINE'.
            If (RecordRFF.NumeroLinea & "").Trim <> "" Then strRFF += SeparatoreDati & RecordRFF.NumeroLinea
            strRFF += CarattereTerminazione
            Return strRFF

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Name-and-address segment. The party identification is followed by two data separators, which
    ''' leave an empty middle sub-value before the code-list agency. Two group separators follow the
    ''' agency, leaving an empty element before the name. A typical result is
    ''' NAD+BY+ID::AG++NAME1:NAME2+STREET1+CITY+PROV+ZIP+COUNTRY'.
    ''' </summary>
    Public Function ScriviRecord_NAD_ORDRSP_ValdaRo(ByVal RecordNAD As NAD_ORDRSP, ByVal SeparatoreGruppo As String, ByVal SeparatoreDati As String, ByVal CarattereTerminazione As String)
        Try
            Dim strNAD As String = "NAD"
            strNAD += SeparatoreGruppo
            ' A party qualifier of "UC" is replaced by "BY". The new value is assigned to the
            ' record's property before it is written, not only placed in the output.
            If RecordNAD.QualificatoreParte = "UC" Then RecordNAD.QualificatoreParte = "BY"
            strNAD += RecordNAD.QualificatoreParte
            strNAD += SeparatoreGruppo
            strNAD += RecordNAD.IdentificazioneParte
            strNAD += SeparatoreDati
            strNAD += SeparatoreDati
            strNAD += RecordNAD.AgenziaListaCodificato
            strNAD += SeparatoreGruppo
            strNAD += SeparatoreGruppo
            strNAD += RecordNAD.NomeParte1
            ' The first name part is always written, while parts 2 to 5 are each added only when
            ' non-blank. So a blank part 2 with a filled part 3 yields NAME1:NAME3, and the later
            ' parts shift left.
            If (RecordNAD.NomeParte2 & "").Trim <> "" Then strNAD += SeparatoreDati & RecordNAD.NomeParte2
            If (RecordNAD.NomeParte3 & "").Trim <> "" Then strNAD += SeparatoreDati & RecordNAD.NomeParte3
            If (RecordNAD.NomeParte4 & "").Trim <> "" Then strNAD += SeparatoreDati & RecordNAD.NomeParte4
            If (RecordNAD.NomeParte5 & "").Trim <> "" Then strNAD += SeparatoreDati & RecordNAD.NomeParte5
            strNAD += SeparatoreGruppo
            strNAD += RecordNAD.Via1
            If (RecordNAD.Via2 & "").Trim <> "" Then strNAD += SeparatoreDati & RecordNAD.Via2
            If (RecordNAD.Via3 & "").Trim <> "" Then strNAD += SeparatoreDati & RecordNAD.Via3
            If (RecordNAD.Via4 & "").Trim <> "" Then strNAD += SeparatoreDati & RecordNAD.Via4
            ' Locality, province, postcode and country are written as four separate elements even
            ' when empty, so their positions stay fixed. For example, an empty province gives
            ' CITY++ZIP.
            strNAD += SeparatoreGruppo
            strNAD += RecordNAD.Localita
            strNAD += SeparatoreGruppo
            strNAD += RecordNAD.Provincia
            strNAD += SeparatoreGruppo
            strNAD += RecordNAD.CodicePostale
            strNAD += SeparatoreGruppo
            strNAD += RecordNAD.Nazione
            strNAD += CarattereTerminazione
            Return strNAD

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The contact function forms one element. The coded department and the department name form
    ''' two sub-values of the next element.
    ''' </summary>
    Public Function ScriviRecord_CTA_ORDRSP_ValdaRo(ByVal RecordCTA As CTA_ORDRSP, ByVal SeparatoreGruppo As String, ByVal SeparatoreDati As String, ByVal CarattereTerminazione As String)
        Try
            Dim strCTA As String = "CTA"
            strCTA += SeparatoreGruppo
            strCTA += RecordCTA.FunzioneContatto
            strCTA += SeparatoreGruppo
            strCTA += RecordCTA.DivisioneCodificato
            strCTA += SeparatoreDati
            strCTA += RecordCTA.Divisione
            strCTA += CarattereTerminazione
            Return strCTA

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The communication number comes first, then the channel qualifier, as two sub-values of a
    ''' single element.
    ''' </summary>
    Public Function ScriviRecord_COM_ORDRSP_ValdaRo(ByVal RecordCOM As COM_ORDRSP, ByVal SeparatoreGruppo As String, ByVal SeparatoreDati As String, ByVal CarattereTerminazione As String)
        Try
            Dim strCOM As String = "COM"
            strCOM += SeparatoreGruppo
            strCOM += RecordCOM.CommunicationNumber
            strCOM += SeparatoreDati
            strCOM += RecordCOM.CommunicationChannelQualifier
            strCOM += CarattereTerminazione
            Return strCOM

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Currency details form one element of three sub-values: detail qualifier, currency and
    ''' currency qualifier. Each is present even if empty.
    ''' </summary>
    Public Function ScriviRecord_CUX_ORDRSP_ValdaRo(ByVal RecordCUX As CUX_ORDRSP, ByVal SeparatoreGruppo As String, ByVal SeparatoreDati As String, ByVal CarattereTerminazione As String)
        Try
            Dim strCUX As String = "CUX"
            strCUX += SeparatoreGruppo
            strCUX += RecordCUX.QualificatoreDettagliUnitaMonetaria
            strCUX += SeparatoreDati
            strCUX += RecordCUX.UnitaMonetaria
            strCUX += SeparatoreDati
            strCUX += RecordCUX.QualificatoreUnitaMonetaria
            strCUX += CarattereTerminazione
            Return strCUX

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Only the line number is written. It is appended with &amp;, which converts it to text if it
    ''' is not already a string.
    ''' </summary>
    Public Function ScriviRecord_LIN_ORDRSP_ValdaRo(ByVal RecordLIN As LIN_ORDRSP, ByVal SeparatoreGruppo As String, ByVal SeparatoreDati As String, ByVal CarattereTerminazione As String)
        Try
            Dim strLIN As String = "LIN"
            strLIN += SeparatoreGruppo
            strLIN &= RecordLIN.NumeroRiga
            strLIN += CarattereTerminazione
            Return strLIN

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Product identification: a fixed "5" as the first element, then the product code and a mapped
    ''' identification type as sub-values of the next element.
    ''' </summary>
    Public Function ScriviRecord_PIA_ORDRSP_ValdaRo(ByVal RecordPIA As PIA_ORDRSP, ByVal SeparatoreGruppo As String, ByVal SeparatoreDati As String, ByVal CarattereTerminazione As String)
        Try
            Dim strPIA As String = "PIA"
            strPIA += SeparatoreGruppo
            strPIA += "5"
            strPIA += SeparatoreGruppo
            strPIA += RecordPIA.CodiceProdotto
            strPIA += SeparatoreDati
            ' "SA" is kept, while "UP" and "In" both become "BP". For any other value no case
            ' matches and nothing is appended, so the segment ends with the data separator, as in
            ' PIA+5+CODE:'.
            Select Case RecordPIA.TipoIdentificazione
                Case "SA"
                    strPIA += "SA"
                Case "UP"
                    strPIA += "BP"
                Case "In"
                    strPIA += "BP"
            End Select
            strPIA += CarattereTerminazione
            Return strPIA

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Item description: type and characteristic are separate elements, followed by one element of
    ''' five sub-values. These are the coded description, identifier, code agency, description and
    ''' second description, all written even when empty.
    ''' </summary>
    Public Function ScriviRecord_IMD_ORDRSP_ValdaRo(ByVal RecordIMD As IMD_ORDRSP, ByVal SeparatoreGruppo As String, ByVal SeparatoreDati As String, ByVal CarattereTerminazione As String)
        Try
            Dim strIMD As String = "IMD"
            strIMD += SeparatoreGruppo
            strIMD += RecordIMD.TipoDescrizione
            strIMD += SeparatoreGruppo
            strIMD += RecordIMD.CaratteristicaArticolo
            strIMD += SeparatoreGruppo
            strIMD += RecordIMD.DescCodificato
            strIMD += SeparatoreDati
            strIMD += RecordIMD.Identificatore
            strIMD += SeparatoreDati
            strIMD += RecordIMD.AgenziaCodici
            strIMD += SeparatoreDati
            strIMD += RecordIMD.DescrizioneArticolo
            strIMD += SeparatoreDati
            strIMD += RecordIMD.DescrizioneArticolo2
            strIMD += CarattereTerminazione
            Return strIMD

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    Public Function ScriviRecord_QTY_ORDRSP_ValdaRo(ByVal RecordQTY As QTY_ORDRSP, ByVal SeparatoreGruppo As String, ByVal SeparatoreDati As String, ByVal CarattereTerminazione As String)
        Try
            Dim strQTY As String = "QTY"
            strQTY += SeparatoreGruppo
            ' A quantity qualifier of "21" is emitted as "12", and every other qualifier is copied
            ' as is. The quantity and specifier follow as further sub-values.
            Select Case RecordQTY.QualificatoreQuantita
                Case "21"
                    strQTY += "12" & SeparatoreDati
                Case Else
                    strQTY += RecordQTY.QualificatoreQuantita & SeparatoreDati
            End Select
            strQTY += RecordQTY.Quantita
            strQTY += SeparatoreDati
            strQTY += RecordQTY.Specificatore
            strQTY += CarattereTerminazione
            Return strQTY

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Monetary amount: the qualifier is always the fixed "66", followed by the amount as a
    ''' sub-value.
    ''' </summary>
    Public Function ScriviRecord_MOA_ORDRSP_ValdaRo(ByVal RecordMOA As MOA_ORDRSP, ByVal SeparatoreGruppo As String, ByVal SeparatoreDati As String, ByVal CarattereTerminazione As String)
        Try
            Dim strMOA As String = "MOA" & SeparatoreGruppo & "66" & SeparatoreDati
            ' The "N" standard format takes the decimal mark, group separator and number of
            ' decimals from the FormatoDecimali provider. That provider therefore decides whether
            ' thousands separators appear in the amount.
            strMOA += RecordMOA.Importo.ToString("N", FormatoDecimali)
            strMOA += CarattereTerminazione
            Return strMOA

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Price segment with the fixed qualifier "AAA". Three data separators follow the price,
    ''' leaving two empty sub-values before the base price, and then comes the unit of measure. With
    ''' ':' this gives PRI+AAA:12.50:::10.00:PCE'. Both prices use the same "N" formatting as the
    ''' amount segment.
    ''' </summary>
    Public Function ScriviRecord_PRI_ORDRSP_ValdaRo(ByVal RecordPRI As PRI_ORDRSP, ByVal SeparatoreGruppo As String, ByVal SeparatoreDati As String, ByVal CarattereTerminazione As String)
        Try
            Dim strPRI As String = "PRI"
            strPRI += SeparatoreGruppo
            strPRI += "AAA" & SeparatoreDati
            strPRI += RecordPRI.Prezzo.ToString("N", FormatoDecimali) & SeparatoreDati
            strPRI += SeparatoreDati
            strPRI += SeparatoreDati
            strPRI += RecordPRI.PrezzoBase.ToString("N", FormatoDecimali) & SeparatoreDati
            strPRI += RecordPRI.UM
            strPRI += CarattereTerminazione
            Return strPRI

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Section control segment: only the identifier from the record is written after the tag.
    ''' </summary>
    Public Function ScriviRecord_UNS_ORDRSP_ValdaRo(ByVal RecordUNS As UNS_ORDRSP, ByVal SeparatoreGruppo As String, ByVal SeparatoreDati As String, ByVal CarattereTerminazione As String)
        Try
            Dim strUNS As String = "UNS"
            strUNS += SeparatoreGruppo
            strUNS += RecordUNS.Identificatore
            strUNS += CarattereTerminazione
            Return strUNS

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Message trailer. The segment count and message reference are taken from the record as given;
    ''' nothing here counts segments or compares the reference with the header. The count is
    ''' appended with &amp;, which converts it to text.
    ''' </summary>
    Public Function ScriviRecord_UNT_ORDRSP_ValdaRo(ByVal RecordUNT As UNT_ORDRSP, ByVal SeparatoreGruppo As String, ByVal SeparatoreDati As String, ByVal CarattereTerminazione As String)
        Try
            Dim strUNT As String = "UNT"
            strUNT += SeparatoreGruppo
            strUNT &= RecordUNT.NumeroSegmenti
            strUNT += SeparatoreGruppo
            strUNT += RecordUNT.NumeroRiferimento
            strUNT += CarattereTerminazione
            Return strUNT

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Interchange trailer: the control count and the interchange reference become two elements,
    ''' both copied from the record unchanged.
    ''' </summary>
    Public Function ScriviRecord_UNZ_ORDRSP_ValdaRo(ByVal RecordUNZ As UNZ_ORDRSP, ByVal SeparatoreGruppo As String, ByVal SeparatoreDati As String, ByVal CarattereTerminazione As String)
        Try
            Dim strUNZ As String = "UNZ"
            strUNZ += SeparatoreGruppo
            strUNZ += RecordUNZ.ControlloInterscambio & SeparatoreGruppo
            strUNZ += RecordUNZ.ReferenzaInterscambio
            strUNZ += CarattereTerminazione
            Return strUNZ

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

#End Region

#End Region


End Class
