' Holds the master-data record types and enums of FunzioniAnagrafiche and loads an EDI flow record
' by code. Every lookup overload reaches the three-argument RecuperaAnagraficaFlusso. It runs a
' parameterized ODBC query on an_tipiflussi, fills a DataTable and passes an enumerator positioned
' on each row to RiempiStrutturaAnagraficoFlusso, which copies the columns into an
' AnagraficaFlusso. Every method logs exceptions through Utility.LogRecord with Login.Utente and
' returns Nothing, which for a Structure is a default instance with empty strings and zero
' numbers. Callers therefore tell "not found or failed" apart only by checking a field such as
' Codice. Because these are Structures, every assignment or return hands over a copy, and changing
' it leaves the source unchanged.
Imports Ionic.Zip
Partial Public Class FunzioniAnagrafiche

#Region "Anagrafica Flussi EDI"

    ''' <summary>
    ''' One flow definition, one field per column of an_tipiflussi as mapped in
    ''' RiempiStrutturaAnagraficoFlusso. The mapping is by column name, so a new field needs both a
    ''' declaration here and an assignment there, or it stays at its default value.
    ''' </summary>
    Public Structure AnagraficaFlusso
        Dim Codice As String
        Dim Descrizione As String
        Dim TipoFlusso As TipoFlussoEDI
        Dim Modalita As String
        Dim IndirizzoUNBMitt As String
        Dim PercorsoCartellaFile As String
        Dim PercorsoCartellaFileCopia As String
        Dim MainPercorsoExport As String
        Dim SuddividiFolder As Boolean
        Dim ListaUtentiNotificaOk As String
        Dim ListaUtentiNotificaEr As String
        Dim InviaMailOk As FunzioniPegasoWeb.SendMail
        Dim InviaMailEr As FunzioniPegasoWeb.SendMail
        Dim Sftp As Boolean
        Dim FtpHost As String
        Dim FtpPort As Integer
        Dim FtpUsr As String
        Dim FtpPwd As String
        Dim KeyFileFtp As String
        Dim SftpFileCopia As Boolean
        Dim OrdineReferenze As String
        Dim CausaleOrdine As String
        Dim TipoInvio As String
        Dim FtpDest As String
        Dim FtpDestPort As Integer

        Dim UsrFtpDest As String
        Dim PwdFtpDest As String
        Dim KeyFileFtpDest As String

        Dim CultureInfo As String
        Dim NumberGroupSeparator As String
        Dim NumberDecimalSeparator As String
        Dim Marchio As String
        Dim NumListino As String
        Dim DataListino As String
        Dim EntitaRif As String
        Dim EstensioneFileIN As String

        Dim TipoCodiceProdotto As TipoCodiceProdotto

        Dim ControlliDoc As String

        Dim CausaleVendita As String
        Dim CausaleReso As String
    End Structure

    ''' <summary>
    ''' Copies the row that RigheDati.Current points at into a new AnagraficaFlusso, so the caller
    ''' must already have called MoveNext. Current is typed Object, so each column read and
    ''' conversion is late-bound. A column that cannot be converted to its field's type throws. The
    ''' whole row is then discarded and the default structure is returned after logging.
    ''' </summary>
    Public Function RiempiStrutturaAnagraficoFlusso(ByVal RigheDati As IEnumerator) As AnagraficaFlusso
        Try
            Dim Anagrafica As New AnagraficaFlusso

            Anagrafica.Codice = RigheDati.Current("CODICE")
            Anagrafica.Descrizione = RigheDati.Current("DESCRIZIONE")
            ' The column's value is converted to the numeric value of TipoFlussoEDI. A non-numeric
            ' value throws and lands in the Catch.
            Anagrafica.TipoFlusso = CType(RigheDati.Current("TIPOFLUSSO"), TipoFlussoEDI)
            Anagrafica.Modalita = RigheDati.Current("MODALITA")
            Anagrafica.PercorsoCartellaFile = RigheDati.Current("IMPORTFOLDER")
            Anagrafica.PercorsoCartellaFileCopia = RigheDati.Current("COPYIMPORTFOLDER")
            Anagrafica.MainPercorsoExport = RigheDati.Current("PERCORSOEXPORT")
            ' Boolean fields follow VB conversion rules: 0 gives False and any other number gives
            ' True, so a column holding 2 still turns the option on.
            Anagrafica.SuddividiFolder = RigheDati.Current("SUDDIVIINVIOFOLD")
            Anagrafica.ListaUtentiNotificaOk = RigheDati.Current("USERNOTOK")
            Anagrafica.ListaUtentiNotificaEr = RigheDati.Current("USERNOTER")
            ' Only a value that compares equal to "1" marks the mail as DaInviare. Any other value
            ' leaves InviaMailOk at the enum's zero value set by New.
            If RigheDati.Current("INVIAMAILOK") = "1" Then
                Anagrafica.InviaMailOk = FunzioniPegasoWeb.SendMail.DaInviare
            End If
            ' Same rule as InviaMailOk, applied to the error-notification flag.
            If RigheDati.Current("INVIAMAILER") = "1" Then
                Anagrafica.InviaMailEr = FunzioniPegasoWeb.SendMail.DaInviare
            End If
            Anagrafica.Sftp = RigheDati.Current("SFTP")
            Anagrafica.FtpHost = RigheDati.Current("FTPHOST")
            ' Port columns are converted to Integer; a non-numeric or out-of-range port throws and
            ' the whole row is discarded.
            Anagrafica.FtpPort = RigheDati.Current("FTPPORT")
            Anagrafica.FtpUsr = RigheDati.Current("FTPUSR")
            Anagrafica.FtpPwd = RigheDati.Current("FTPPWD")
            Anagrafica.KeyFileFtp = RigheDati.Current("KEYFILEFTP")
            Anagrafica.SftpFileCopia = RigheDati.Current("SFTPFILECOPY")
            Anagrafica.TipoInvio = RigheDati.Current("TIPOINVIO")
            Anagrafica.FtpDest = RigheDati.Current("FTPOUTHOST")
            Anagrafica.FtpDestPort = RigheDati.Current("FTPOUTPORT")
            Anagrafica.UsrFtpDest = RigheDati.Current("FTPOUTUSR")
            Anagrafica.PwdFtpDest = RigheDati.Current("FTPOUTPWD")
            Anagrafica.KeyFileFtpDest = RigheDati.Current("KEYFILEFTPOUT")
            Anagrafica.OrdineReferenze = RigheDati.Current("ORDINEREFERENZE")
            Anagrafica.CausaleOrdine = RigheDati.Current("CAUSALEORDINE")
            Anagrafica.CultureInfo = RigheDati.Current("CULTUREINFO")
            Anagrafica.NumberGroupSeparator = RigheDati.Current("NUMGROUPSEP")
            Anagrafica.NumberDecimalSeparator = RigheDati.Current("NUMDECSEP")
            Anagrafica.IndirizzoUNBMitt = RigheDati.Current("INDIRIZZOUNBMITT")
            Anagrafica.Marchio = RigheDati.Current("MARCHIO")
            Anagrafica.NumListino = RigheDati.Current("NUMLISTINO")
            Anagrafica.DataListino = RigheDati.Current("DATALISTINO")
            Anagrafica.EntitaRif = RigheDati.Current("ENTITARIF")
            Anagrafica.EstensioneFileIN = RigheDati.Current("ESTFILEIN")
            ' Unlike TipoFlusso, this enum field has no explicit CType. The late-bound assignment
            ' still converts the column to the enum's numeric value.
            Anagrafica.TipoCodiceProdotto = RigheDati.Current("TIPOCODPROD")
            Anagrafica.ControlliDoc = RigheDati.Current("CONTROLLIDOC")
            Anagrafica.CausaleVendita = RigheDati.Current("CAUSALEVENDITA")
            Anagrafica.CausaleReso = RigheDati.Current("CAUSALERESO")

            ' Reached only when every column converted; any failure above skips to the Catch and
            ' returns the default structure instead.
            Return Anagrafica
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Opens its own connection from Login.DBAziendaString, runs the query without a transaction
    ''' and closes the connection again. It suits one-off lookups outside any running database work.
    ''' </summary>
    Public Function RecuperaAnagraficaFlusso(ByVal Codice As String) As AnagraficaFlusso
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' Passing Nothing as the transaction makes the command run outside any transaction on
            ' this fresh connection.
            Dim Anagrafica As AnagraficaFlusso = RecuperaAnagraficaFlusso(DBdata, Nothing, Codice)
            DBdata.Close()
            Return Anagrafica
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Covers the exception path. If the query throws after Open, the connection would
            ' otherwise stay open, because the Close after the query is skipped.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the caller's connection, which it neither opens nor closes, and runs without a
    ''' transaction.
    ''' </summary>
    Public Function RecuperaAnagraficaFlusso(ByRef DBdata As Odbc.OdbcConnection, ByVal Codice As String) As AnagraficaFlusso
        Try
            Return RecuperaAnagraficaFlusso(DBdata, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Core lookup. It runs on the caller's connection and, when DBdataTran is not Nothing, inside
    ''' that transaction, so it sees rows written earlier in the same transaction.
    ''' </summary>
    Public Function RecuperaAnagraficaFlusso(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Codice As String) As AnagraficaFlusso
        Try
            Dim Anagrafica As New AnagraficaFlusso
            ' Besides CODICE, rows must also satisfy the condition that Utility.SQL_DittaStato
            ' builds for the DITTA column, so the same code can return different rows depending on
            ' that filter.
            Dim Sql As String = "SELECT * FROM an_tipiflussi WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "")
            ' ODBC binds parameters by position to each "?", so the parameter name added below is
            ' ignored and the order of AddWithValue calls must match the placeholders.
            Sql &= " AND CODICE=?"
            Dim Cmd As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            ' The code is trimmed before binding, so " EDI01 " looks up "EDI01"; a stored code
            ' with surrounding spaces would not match.
            Cmd.Parameters.AddWithValue("@CODICE", Trim(Codice))
            Dim Da As New Odbc.OdbcDataAdapter(Cmd)
            Dim DtMastro As New DataTable
            ' With an already open connection Fill leaves it open; with a closed one the adapter
            ' opens and closes it itself.
            Da.Fill(DtMastro)

            Dim RigheDati As IEnumerator
            RigheDati = DtMastro.Rows.GetEnumerator
            ' Each row overwrites the previous result, so with two matching rows A and B the
            ' function returns B. With no rows, Anagrafica stays the blank instance created by
            ' New.
            While RigheDati.MoveNext
                ' A row that fails to convert yields a blank structure and the loop keeps going. A
                ' bad last row therefore blanks the result even if an earlier row converted.
                Anagrafica = RiempiStrutturaAnagraficoFlusso(RigheDati)
            End While

            Return Anagrafica
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

        Return Nothing
    End Function

#End Region

#Region "Strutture e Enum"

    Public Structure GruppoImballi
        Dim Codice As String
        Dim Descrizione As String
        ''' <summary>
        ''' Marking the field Obsolete makes any code that reads or writes it raise a compiler
        ''' warning, but the field is still part of the structure and its copies.
        ''' </summary>
        <Obsolete("Non più gestito")> Dim TipoGruppoImballi As String
        Dim Capacita As Decimal
        Dim Nota As String
        Dim ScontoImballo As Decimal
    End Structure

    ''' <summary>
    ''' One component line of a packaging group, linked to GruppoImballi through
    ''' CodiceGruppoImballi. Chiave identifies the line itself.
    ''' </summary>
    Public Structure ComponenteGruppoImballi
        Dim Chiave As Integer
        Dim CodiceGruppoImballi As String
        Dim Componente As String
        Dim QuantitaComponente As Decimal
        Dim CapacitaComponente As Decimal
        Dim ScaricoComponente As ModalitaScaricoComponenteGruppoImballi
        Dim MultiploArrotondamento As Integer
        Dim TipoComponente As TipoComponenteGruppoImballi
    End Structure

    ''' <summary>
    ''' Only three distinct values exist (0, 1, 2); the other names are aliases. Nessuno and
    ''' NoScarico equal NonGestito, Sempre and ScaricoComponente equal Spedizione, and Variabile and
    ''' ScaricoContenuto equal Versamento. When several names share a value, ToString may return any
    ''' one of them, so compare values, never names.
    ''' </summary>
    Public Enum ModalitaScaricoComponenteGruppoImballi
        NonGestito = 0
        Versamento = 1
        Spedizione = 2
        ' codes N / S / V of SCARICOCOMPONENTE
        Nessuno = NonGestito : NoScarico = NonGestito : Sempre = Spedizione : ScaricoComponente = Spedizione : Variabile = Versamento : ScaricoContenuto = Versamento
    End Enum

    ''' <summary>
    ''' Fields of a VAT subjection code. A freshly created instance has EsigibilitàIVA set to 0,
    ''' which matches no EsigibilitaIVA member until assigned.
    ''' </summary>
    Public Structure AssoggettamentoFiscale
        Dim Codice As String
        Dim Descrizione As String
        Dim Aliquota As Decimal
        Dim Esenzione As String
        Dim DescrizioneAggiuntiva As String
        Dim ContoStandardAcquisti As String
        Dim ContoStandardVendite As String
        Dim SplitPayment As Decimal
        Dim CodXOmaggio As String
        Dim AliasCoge As String
        Dim CodNatura As String
        Dim PercIndetr As Integer
        Dim EscludiDaLiq As Boolean
        Dim Esportazioni As String
        Dim Importazioni As String
        Dim ReverseCharge As Boolean
        Dim OperazIntra As String
        Dim NoIva As Boolean
        Dim CodXStornoOmaggio As String
        Dim Lipe As Boolean
        Dim VersAutoUe As Boolean
        Dim ApplicaBolloVirtuale As Boolean
        Dim CausaleFattIntegr As String
        Dim AssoggIvaIntegr As String
        Dim VoceSpesaIntegr As String
        Dim DescrVoceIntegr As String
        ''' <summary>
        ''' The field name carries an accented letter while its enum type EsigibilitaIVA does not.
        ''' The two are different identifiers, so code must spell each exactly.
        ''' </summary>
        Dim EsigibilitàIVA As EsigibilitaIVA
        Dim QuadriIva As String
    End Structure

    Public Structure NaturaIva
        Dim Codice As String
        Dim Descrizione As String
        Dim RifAmminis As String
    End Structure

    Public Structure RegistroIVA
        Dim Codice As String
        Dim Descrizione As String
        Dim SentContabilita As Boolean
        Dim TipoRegistro As String
        ''' <summary>
        ''' The last print date is kept as an Integer, not a Date, so any comparison or display must
        ''' convert it explicitly.
        ''' </summary>
        Dim DataUltimaStampa As Integer
        Dim UltimaPagStampata As Integer
        Dim UltimaRigaStampata As Integer
        Dim ProgIvaVendite As Integer
        Dim ProgIvaAcquisti As Integer
        Dim Esterometro As Boolean
    End Structure

    Public Structure Colore
        Dim CodiceColore As String
        Dim DescrizioneColore As String
        Dim HexColore As String
    End Structure

    Public Structure PausaProduzione
        Dim Codice As String
        Dim Descrizione As String
        Dim TipoPausa As TipoPausaProduzione
    End Structure
    Public Structure AnagraficaFasediProduzione
        Dim Codice As String
        Dim Descrizione As String
        Dim TipoOperazione As TipoImpiantoProduzione
        Dim Impianto As String
        Dim CodiceAttrezzo As String
        Dim SingolaPassata As Boolean
        Dim VoceDiCosto As String
        Dim ChiusuraProduzione As Boolean
        Dim MagazzinoPrelievo As String
        Dim MagazzinoVersamento As String
        Dim SoggettaRilevazione As Boolean
        Dim SoggettaCoQu As Boolean
        Dim AutoProgramma As Boolean
        Dim NomePrgPrz As String
        Dim NoMovMaga As Boolean
        Dim QtaRilevazioneDefault As Decimal
        Dim TipoVersamento As TipoVersamento
        Dim isStoccaggio As Boolean
        Dim StoccaggioDefault As Boolean
        Dim isStampaggio As Boolean
    End Structure
    Public Structure CausaleAcquistoDefault
        Dim Chiave As Integer
        Dim LocaleEstero As LocaEst
        Dim Nazione As String
        Dim Causale As String
        Dim Sede As String
        ''' <summary>
        ''' The order type comes from the TelnoVan.TelnoVan namespace, not from the enums defined
        ''' here.
        ''' </summary>
        Dim TipoOrdine As TelnoVan.TelnoVan.TipoOrdine
        Dim UtilizzaCespite As UtilizzaCespite
    End Structure
    Public Structure Enasarco
        Dim Codice As String
        Dim Descrizione As String
        Dim Percentuale As Decimal
        Dim ContoCOGE As String
        Dim CausalePag As String
    End Structure
    ''' <summary>
    ''' Tutti and NoDefine both equal Nessuno (0), so "all" and "none" cannot be told apart by
    ''' value. Loca and Estera are aliases of Locale and Estero.
    ''' </summary>
    Public Enum LocaEst
        Nessuno = 0
        Locale = 1
        Estero = 2
        Cee = 3
        ExtraCee = 4
        Tutti = Nessuno
        NoDefine = Nessuno : Loca = Locale : Estera = Estero
    End Enum

    ''' <summary>
    ''' The range is -2 to 2, with NonSpecificata an alias of NonImpostata. A structure field of
    ''' this type starts at 0, which reads as Normale rather than NonImpostata; for example, a new
    ''' OrdInCoda has Urg = Normale.
    ''' </summary>
    Public Enum Priorita
        NonImpostata = -2
        Bassa = -1
        Normale = 0
        Urgente = 1
        Bloccante = 2
        NonSpecificata = NonImpostata
    End Enum
    Public Structure Nazione
        Dim Codice As Integer
        Dim Descrizione As String
        Dim DescrizioneLunga As String
        Dim Capitale As String
        Dim CodiceValuta As String
        Dim NomeValuta As String
        Dim CodiceLingua As String
        Dim NomeLingua As String
        Dim UE As Boolean
        Dim PrefissoNazione2 As String
        Dim ISO3166 As String
        Dim continente As String
        Dim areaGeo As String
        Dim IvaDefault As String
    End Structure
    Public Structure ModSpedizione
        Dim Stato As String
        Dim Codice As String
        Dim Descrizione As String
        Dim MagazzinoDefault As String
        Dim ModoTrasporto As String
    End Structure
    Public Structure Provincia
        Dim Codice As String
        Dim Descrizione As String
        Dim Regione As String 'id dell'anagrafica regione
        Dim QuadroVa As String
    End Structure
    Public Structure Regione
        Dim Codice As String
        Dim Descrizione As String
        Dim Popolazione As Integer
        Dim Superficie As Decimal
        Dim Densita As Integer
        Dim NumeroComuni As Integer
        Dim NumeroProvince As Integer
        Dim AreaNielsen As String
        Dim QuadroVa As String
    End Structure
    Public Structure Cassa
        Dim Codice As String
        Dim Descrizione As String
        Dim Percentuale As Decimal
        Dim CodVoceSpesa As String
        Dim TipoCassa As String
    End Structure
    Public Structure Motivazione
        Dim Codice As String
        Dim Descrizione As String
    End Structure
    Public Structure CausaleAcquisto
        Dim Codice As String
        Dim Descrizione As String
        Dim TipoCausale As TipoCausaleAcquisto
        Dim CentroDiCosto As String
        Dim MagazzinoDefault As String
        Dim TipoLottoDefault As String
        Dim ConsideraInStat As String
        Dim CausaleFiscale As String
        Dim ValorizzaPrezzi As Boolean
        Dim ModPagDef As String
        Dim DescTipoCausale As String
        Dim NaturaTransazione As String
        Dim CondizioniConsegna As String
        Dim TipoRigaDefault As TelnoVan.TelnoVan.TipoRigaCicloAttivo
        Dim ConsideraInFido As Boolean
        Dim Nota As String
    End Structure
    Public Structure CausaleContabile
        Dim Codice As String
        Dim Descrizione As String
        Dim TipoCausale As TipoCausaleContabile
        Dim Segno As SegnoCausale
        Dim CodRegIva As String
        Dim ObbRegIvainRegi As Boolean
        Dim TipoDoc As String
        Dim UtilizzaScadenze As Boolean
        Dim UtilizzaAssogIva As Boolean
        Dim DescRigaDefCont As String
        Dim ScadenzaAutomatica As Boolean
        ''' <summary>
        ''' A field of type TipoContatore is paired with each document/protocol suggestion string
        ''' and its counter code.
        ''' </summary>
        Dim NumDocDef As String 'Variabile $    Se Vuota nessun numero di documento da suggerire; altrimenti suggerisce l'ultimo+1
        Dim TipoContNumDoc As TipoContatore
        Dim CodRegIvaVenditeXIntra As String
        Dim CausaleFiscIntra As String
        Dim NumProtoDef As String 'Variabile $    Se Vuota nessun numero di protocollo da suggerire; altrimenti suggerisce l'ultimo+1
        Dim TipoContNumProto As TipoContatore
        Dim TipoContiTestata As FunzioniAnagraficheCoge.TipologiaConti
        Dim TipoContiContropart As FunzioniAnagraficheCoge.TipologiaConti
        Dim EscludiAnalitica As Boolean
        Dim CodContatoreNumProto As String
        Dim CodContatoreNumDoc As String
        Dim ObbProtocollo As Boolean
        Dim ObbNumDoc As Boolean
        Dim AutoFattExEU As Boolean
        Dim GestValuta As Boolean
        Dim NaturaTransazione As String
        Dim CondizioneConsegna As String
        Dim Esterometro As Boolean
        Dim EscludiCespiti As Boolean
        Dim InvertiImportoImposta As Boolean
        Dim GestScadColl As Boolean
        Dim Confidenziale As Boolean
    End Structure
    ''' <summary>
    ''' Values 0 to 4; the zero default Nessuno means no transmission flow.
    ''' </summary>
    Public Enum FlussoDocTrasm
        Nessuno = 0
        FattEle = 1
        FattEleSempl = 2
        Esterometro = 3
        FattEleEsterometro = 4
    End Enum
    ' flows of an_tipodoc_trasm.FLUSSO as the e-invoice callers name them
    Public Enum TipiDiFlusso
        ''' <summary>
        ''' Trasmitter has the same numeric value (1) as FlussoDocTrasm.FattEle, so a CType between
        ''' the two enums keeps the meaning.
        ''' </summary>
        Trasmitter = FlussoDocTrasm.FattEle
    End Enum
    Public Enum TipoFlussoTrasmissione
        ''' <summary>
        ''' FatturePA is likewise bound to FlussoDocTrasm.FattEle (1), so all three enums agree on
        ''' that value.
        ''' </summary>
        FatturePA = FlussoDocTrasm.FattEle
    End Enum
    Public Structure CausaleVendita
        Dim Codice As String
        Dim Descrizione As String
        Dim TipoCausale As TipoCausaleVendita
        Dim CausaleFiscale As String
        Dim CentroDiCosto As String
        Dim Nota As String
        Dim ConsideraInStat As Boolean
        Dim CausaleFatt As String
        Dim VoceDiCosto As String
        Dim NoMovMaga As Boolean
        Dim TipoDocTrasm As String
        Dim MagaDefault As String
        Dim RaggDDTInFattura As Boolean
        Dim RiportaNotaSuTipiDoc As String
        Dim ConsideraPremiAnnuali As Boolean
        Dim DataCompetenzaFix As Boolean
        Dim DescrizioneFattEle As String
        Dim NoFattEle As Boolean
        Dim ModPagDef As String
        Dim EscludiInvioVettAuto As Boolean
        Dim TipoCessioneEDI As String
        Dim ScadenzaImmediata As Boolean
        Dim InStatisticoNoQta As Boolean 'In statistico considera solo il valore e non la quantità
        Dim DescTipoCausale As String
        Dim NaturaTransazione As String
        Dim CondizioniConsegna As String
        Dim EscludiMRP As Boolean
        Dim InvertiImportoImposta As Boolean
        Dim IvaF24 As Boolean
        Dim ConsideraInProvvigioni As Boolean
        Dim EscludiDaPremi As Boolean
        Dim CodCausSpaccAutoVendita As String
        Dim AccorpaRigheUguali As Boolean
    End Structure
    Public Structure CausaleVenditaDefault
        Dim Chiave As Integer
        Dim LocaleEstero As LocaEst
        Dim Nazione As String
        Dim Causale As String
        Dim Cliente As String
    End Structure
    Public Structure Banca
        Dim Codice As String
        Dim Descrizione As String
        Dim Abi As String
        Dim Cab As String
        Dim Localita As String
        Dim Provincia As String
        Dim Indirizzo As String
        Dim Civico As String
        Dim Cap As String
        Dim Nazione As String
        Dim IDInternazionale As String
    End Structure
    Public Structure LineaProduzione
        Dim Codice As String
        Dim Descrizione As String
        Dim Stato As String
        Dim GiorniFissiProduzione As Integer
        Dim LottoStandard As Decimal
        Dim TempoProdLottoStandard As Decimal
        Dim GiorniAnticipo As Integer 'Giorni di anticipo con cui lanciare la produzione rispetto alla data inizio produzione
        Dim GeneraProposteOrdinePariFabbisogno As Boolean
        Dim GeneraProposteOrdineQuantitaFissa As Boolean
        Dim GeneraProposteOrdineConMinimoQuantita As Boolean
        Dim LottoMinimo As Decimal
        Dim UtilizzaSoloMultipliLotto As Boolean
        Dim GeneraProposteOrdineCoperturePeriodo As Boolean
        Dim PeriodoDiCopertura As Integer
        Dim TipoLinea As TipoLinea
        Dim Fornitore As String
        Dim Reparto As String
        Dim TempiConsegna As Integer
        Dim LineaAutomatica As Boolean
        Dim ConfermaAutomaticaOrdini As Boolean
        Dim ProdottoFinito As Boolean
        Dim AutoProgramma As Boolean
        Dim MonteOreSett As Decimal
        Dim PezziConf As Integer
        Dim PezziPallet As Integer
        Dim OperazioneLinea As TipoOperazione
        Dim MagaOperazione As String
        Dim FaseOperazione As String
        Dim NonAggiornareQuantitaCommessa As Boolean
        Dim PrelieviAutomaticiProduzione As Boolean
        Dim MantieniLotto As Boolean
        Dim EliminaOrdineDaVendita As Boolean
    End Structure
    Public Structure ModConsegna
        Dim Stato As String
        Dim Codice As String
        Dim Descrizione As String
        Dim CondizioneConsegna As String
    End Structure

    Public Structure RapprFiscale
        Dim Codice As String
        Dim RagioneSociale As String
        Dim Nazione As Integer
        Dim PartitaIVA As String
        Dim CodiceFiscale As String
        Dim Persona As String
        Dim Nome As String
        Dim Cognome As String
        Dim TitoloOno As String
        Dim CodEori As String
    End Structure
    Public Structure Intermediario
        Dim Codice As String
        Dim RagioneSociale As String
        Dim Nazione As Integer
        Dim PartitaIVA As String
        Dim CodiceFiscale As String
        Dim Persona As String
        Dim Nome As String
        Dim Cognome As String
        Dim TitoloOno As String
        Dim CodEori As String
    End Structure
    ''' <summary>
    ''' Prenotazioni is an alias of ConPrenotazione (1); the zero default is Normale.
    ''' </summary>
    Public Enum ModalitaVersamento
        Normale = 0
        ConPrenotazione = 1
        Prenotazioni = ConPrenotazione
    End Enum
    ''' <summary>
    ''' Five states from 0 to 4, with the remaining names as aliases. A zero-initialized field reads
    ''' as PowerOff, the same value as FermoMacchina and [Off].
    ''' </summary>
    Public Enum ModalitaOperativa
        PowerOff = 0
        Stopped = 1
        Running = 2
        PowerOn = 3
        Pause = 4
        ''' <summary>
        ''' Off and Stop are VB keywords, so they must be written in brackets wherever they are
        ''' referenced.
        ''' </summary>
        [Off] = PowerOff : [Stop] = Stopped : Pausa = Pause : Play = Running
        PlayQueue = Running : StopQueue = Stopped : PauseQueue = Pause : FermoMacchina = PowerOff : Manuale = PowerOn
    End Enum
    Public Structure ImpiantoProduzione
        Dim Stato As String
        Dim Codice As String
        Dim Descrizione As String
        Dim TipoImpianto As TipoImpiantoProduzione
        Dim LineaProduzione As String
        Dim FaseAssegnata As String
        Dim CodicePistola As String
        Dim CostoOrarioMacchina As Decimal
        Dim CostoOrarioManodopera As Decimal
        Dim CostoOrarioAttrezzaggio As Decimal
        Dim SpecificaDipendenti As Boolean
        Dim Controllo As Boolean
        Dim SommaOrdini As Boolean
        Dim PezziOra As Decimal
        Dim NumeroOperai As Decimal
        Dim TolleranzaQuantitaVersamento As Decimal
        Dim NumeroMacchine As Integer
        Dim Reparto As String
        Dim CodMagazzino As String
        Dim costoFisso As tipoValCostoProd
        Dim VersAuto As Boolean
        Dim AbilitaMES As Boolean
        Dim AutoQueue As Boolean
        Dim PesoMassimo As Decimal
        Dim MinRilevazioneDefault As Decimal
        Dim VersaAZero As Boolean
        Dim Sede As String
        Dim ModalitaVersamento As ModalitaVersamento
    End Structure
    ''' <summary>
    ''' The zero value GeneraImpegni is what any new structure or unassigned variable of this type
    ''' holds.
    ''' </summary>
    Public Enum GeneraImpegniCommessa
        GeneraImpegni = 0
        NoImpegniStazioni = 1
    End Enum
    ''' <summary>
    ''' Numbering starts at 1, so the default value 0 is not a member and Enum.IsDefined returns
    ''' False for it.
    ''' </summary>
    Public Enum EsigibilitaIVA
        Immediata = 1
        Differita = 2
        SplitPayment = 3
    End Enum
    Public Structure DataConsegnaOrdini
        Dim Chiave As Integer
        Dim NomeTabella As String
        Dim Ordine As Integer
        Dim Formula As String
        Dim GGDAAGG As Integer
        Dim FiltroCategProd As String
        Dim AlertProdMaga As String
        Dim CheckDispComp As String
        Dim TipoCalcDisp As FunzioniPegasoWeb.TipoCalcoloPrimaDisponibilita
        Dim ControllaQta As Boolean
        Dim DataInizioDef As Integer
    End Structure
    ''' <summary>
    ''' An entry in a plant's production queue. KPrgPrz, KOrd and KRilev hold integer keys, Urg uses
    ''' Priorita and ProdState uses StatoProduzione.
    ''' </summary>
    Public Structure OrdInCoda
        Dim KPrgPrz As Integer
        Dim CodImp As String
        Dim KOrd As Integer
        Dim Qta As Decimal
        Dim QtaOri As Decimal
        Dim Urg As Priorita
        Dim ProdState As StatoProduzione
        Dim InsTime As DateTime
        Dim Ordine As Integer
        Dim KRilev As Integer
        Dim PlayManuale As Boolean
        ''' <summary>
        ''' The nested enum is reached as OrdInCoda.EnStatoProd and is a separate type from
        ''' StatoProduzione, so values do not convert between them without CType.
        ''' </summary>
        Enum EnStatoProd
            ''' <summary>
            ''' End is a VB keyword, hence the brackets on the member name.
            ''' </summary>
            Ready = 0 : Running = 1 : [End] = 2
        End Enum
    End Structure

    Public Structure CaricoLinea
        Dim Codice As String
        Dim TipoLinea As TipoLinea
        Dim Anno As Integer
        Dim Settimana As Integer
        Dim CapacitaDisponibile As Decimal
        Dim CapacitaPrevista As Decimal
        Dim CapacitaAttuale As Decimal
    End Structure

    ''' <summary>
    ''' Connection settings for an automated plant task: two address and port pairs, a folder and
    ''' credentials.
    ''' </summary>
    Public Structure ConfigImpiantoAuto
        Dim CodiceTask As String
        Dim CodiceImpianto As String
        Dim IP As String
        Dim Porta As Integer
        Dim IP2 As String
        Dim Porta2 As Integer
        Dim PercorsoCartella As String
        Dim LanciaXComando As Boolean
        Dim DisabilitaComandi As Boolean
        Dim DisabilitaCoda As Boolean
        Dim Username As String
        Dim Password As String
        ''' <summary>
        ''' Task is not stored. Every read recomputes it from CodiceTask through
        ''' ConvertCodiceTaskToTipoTask, so changing CodiceTask changes Task at once.
        ''' </summary>
        ReadOnly Property Task As TipoTask
            Get
                Return ConvertCodiceTaskToTipoTask(CodiceTask)
            End Get
        End Property
    End Structure
    ''' <summary>
    ''' Describes one additional field of a generic table: its type, the lookup database and fields,
    ''' and the search condition format given below.
    ''' </summary>
    Public Structure ConfigurazioneCampiAggiuntivoTabellaGenerica
        Dim CodiceTabella As String
        Dim Campo As String
        Dim TipologiaCampo As TelnoVan.TelnoVan.TipologiaCampo
        Dim Valore As String
        Dim DataBase As String
        Dim CampoCodice As String
        Dim CampoDescrizione As String
        Dim CondizioneRicerca As String 'Separarre le condizioni con ';' es: "TESTO='PIPPO';CATEG='00003'"
        Dim Obbligatorio As Boolean
        Dim Ordine As Integer
        Dim UtilizzaComeFiltro As Boolean
        Dim Univoco As Boolean
        Dim Nota As String
        ''' <summary>
        ''' Typed Object, so copying the structure copies the reference and both copies point at the
        ''' same object when it is a reference type.
        ''' </summary>
        Dim ValoreInputato As Object 'Memorizzazione temporanea del valore inputato
    End Structure

#End Region
End Class
