' Posts two kinds of journal registration for effects placed in a distinta: an unpaid-effect
' registration that covers a list of schedule rows, and a recall registration for a single
' schedule row. Both follow the same path. They check the company nation and load the accounting
' causal, reserve a protocol number when the causal counter is automatic, and resolve the currency
' and convert the amount with Cambio. They then take the next NUMREG as MAX+1 from dt_coge_lg,
' write a header row "T" whose key becomes the registration key, and add counterpart rows "C"
' linked to that key. Finally they either persist the automatic counter or build the protocol text
' and write it onto the header. Writes go through DBdata inside DBdataTran, most lookups go
' through DBDataRead, and neither method commits or rolls back, so the caller must do so when the
' result is -1.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Web.UI
Imports System.Web
Imports System.Web.UI.WebControls
Partial Public Class FunzioniContabilita
#Region "Dichiarazioni"
#Region "strutture"

    'contiene le funzioni accessorie che fanno anche l'accesso al db
#End Region 'strutture
#End Region 'dichiarazioni

#Region "Funzioni Specifiche Applicazione PatronWeb"

    ''' <summary>
    ''' Header row goes on the element's standard account for the absolute effect amount. Each key
    ''' in the comma-separated ListaScad adds a counterpart row on one account: a bank account when
    ''' StatoPagOriScad is "P", otherwise the account of the distinta's own registration. Each key
    ''' also adds a new schedule row linked to the header. ListaFatt only feeds the description.
    ''' Returns the header key, or -1 after logging.
    ''' </summary>
    Public Function PegasoWeb_InserisciRegInsolutoDaRespEffetto(ByRef Dbsys As OdbcConnection,
                                                               ByRef DBdata As OdbcConnection,
                                                               ByRef DBdataTran As OdbcTransaction,
                                                               ByRef DBDataRead As OdbcConnection,
                                                               ByVal ChiaveEffetto As Integer,
                                                               ByVal ListaScad As String,
                                                               ByVal ListaFatt As String,
                                                               ByVal Cambio As Decimal,
                                                               ByVal CodElemento As String,
                                                               ByVal DataReg As Integer,
                                                               ByVal DataDoc As Integer,
                                                               ByVal KDistinta As Integer,
                                                               StatoPagOriScad As String,
                                                               ByVal TipoModPagInsoluto As String) As Integer
        ' Every failure, including the explicit Throw checks below, ends in the Catch, which logs
        ' and returns -1; rows already written inside DBdataTran stay there until the caller
        ' decides.
        Try
            Dim ChiaveTestata As Integer = 0
            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim FunzioniAnagraficheCoge As New FunzioniAnagraficheCoge(Login)
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim FunzioniScadenziari As New FunzioniScadenziari(Login)
            Dim Dispcmd As OdbcCommand = Nothing
            Dim ObjScad As New FunzioniScadenziari.Scadenza
            Dim ObjCausVen As New FunzioniAnagrafiche.CausaleVendita

            ' Precondition: the company nation must be set, because its currency is the fallback
            ' when the effect carries none.
            If Login.NazioneAzienda = "" Then
                Throw New Exception("IMPOSTA login.NAZIONE!")
            End If
            Dim PegasoWeb_Nazione As FunzioniAnagrafiche.Nazione = FunzioniAnagrafiche.RecuperaNazione(DBDataRead, Login.NazioneAzienda)

            Dim CodCausRegInsoluto As String = FunzioniPegasoWeb.RecuperaValoreDefConfConta(DBDataRead, "CAUSALEINSOLUTI")
            ' A configured value that is Nothing, empty or blank falls back to the causal code
            ' "INS"; that same code is later stamped on each new schedule row.
            If If(CodCausRegInsoluto, "").Trim = "" Then CodCausRegInsoluto = "INS"

            Dim ObjCausCont As FunzioniAnagrafiche.CausaleContabile = FunzioniAnagrafiche.RecuperaCausaleContabile(DBDataRead, CodCausRegInsoluto)
            ' Lookups signal "not found" through an empty Codice or a non-positive Chiave, so each
            ' result is checked that way before use.
            If If(ObjCausCont.Codice, "").Trim() = "" Then Throw New Exception("er_RecuperaCausaleContabile_" & CodCausRegInsoluto)

            ' Read through the transaction connection, so it sees rows written earlier in the same
            ' transaction.
            Dim Record_Effetto As FunzioniScadenziari.Effetto = FunzioniScadenziari.PrelevaEffetto(DBdata, DBdataTran, ChiaveEffetto)
            If Record_Effetto.Chiave <= 0 Then Throw New Exception("er_PrelevaEffetto_" & ChiaveEffetto)

            Dim CampiLiberiTesta As ArrayList = Nothing
            'inserisco la registrazione di insoluto
            'RECUPERO IL NUMERO PROTOCOLLO
            Dim NumPro As String = ""
            ' The number is only reserved here; the counter itself is stored after all rows
            ' succeed, so a failed run does not advance it.
            If ObjCausCont.TipoContNumProto = FunzioniAnagrafiche.TipoContatore.Automatico Then
                NumPro = CalcolaNumProtocollo(DBdata, DBdataTran, ObjCausCont, DataReg, "", 0, "", True, False, CampiLiberiTesta, "")
            End If

            ' Both signs start from the causal sign; SegnoRiga stays for the header, while
            ' SegnoRigaIntestatario is recomputed per schedule in the loop.
            Dim SegnoRiga As SegnoRecord = ObjCausCont.Segno
            Dim SegnoRigaIntestatario As SegnoRecord = ObjCausCont.Segno

            Dim NumRiga As Integer = 1
            Dim Sql As String = ""
            Dim Codicevaluta As String = ""
            Dim DescConto As String = ""
            'MAPPARE I CAMPI DELLA TESTATA
            Dim Descrizione As String = "INS. FT. " & ListaFatt
            ' Currency priority is the effect currency, then the nation currency, otherwise an
            ' error.
            If If(Record_Effetto.Valuta, "").Trim <> "" Then
                Codicevaluta = Record_Effetto.Valuta
            ElseIf If(PegasoWeb_Nazione.CodiceValuta, "").Trim <> "" Then
                Codicevaluta = PegasoWeb_Nazione.CodiceValuta
            Else
                Throw New Exception("er_Valuta")
            End If
            Dim ImportoValutaTesta As Decimal = Math.Abs(Record_Effetto.Importo)
            Dim ImportoValutaAziendaTesta As Decimal = 0
            If Login.ValutaAzienda <> Codicevaluta Then
                ' Cambio divides the foreign amount: 1000.00 at Cambio 1.25 gives 800.00, and a
                ' half cent such as 10.005 rounds to 10.01. A zero Cambio throws and the method
                ' returns -1.
                ImportoValutaAziendaTesta = Math.Round(ImportoValutaTesta / Cambio, 2, MidpointRounding.AwayFromZero)
            Else
                ImportoValutaAziendaTesta = ImportoValutaTesta
            End If
            Dim NumReg As Integer = 1
            ' Next registration number is MAX+1 over the whole table, for example 42 when the
            ' highest is 41. An empty table gives DBNull, which keeps NumReg at 1.
            Sql = "Select MAX(NUMREG) FROM dt_coge_lg"
            Dispcmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            Dim ris As Object = Dispcmd.ExecuteScalar()
            Dispcmd.Dispose()
            If Not ris Is DBNull.Value Then NumReg = Integer.Parse(CStr(ris)) + 1
            ' The element comes from the CodElemento argument, not from the effect, and its
            ' addresses are not loaded.
            Dim ObjAnaElem As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, If(CodElemento, "").Trim(), FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            If If(ObjAnaElem.Codice, "").Trim() = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & If(CodElemento, "").Trim)
            ' The element must have financial attributes with a positive code and a non-blank
            ' standard account, because that account is used for the header row.
            If ObjAnaElem.AttributiFinanziari.Codice <= 0 OrElse (ObjAnaElem.AttributiFinanziari.Codice > 0 AndAlso If(ObjAnaElem.AttributiFinanziari.ContoStandard, "").Trim = "") Then Throw New Exception("er_Contoelemento_" & If(CodElemento, "").Trim)
            DescConto = FunzioniAnagraficheCoge.RecuperaDescrizioneConto(DBDataRead, If(ObjAnaElem.AttributiFinanziari.ContoStandard, "").Trim())

            ' Header row "T" with the causal sign and the absolute effect amount; the argument
            ' where counterpart rows pass ChiaveTestata is 0 here, since the header has no parent
            ' yet.
            ChiaveTestata = InserisciRecordGiornale(DBdata, DBdataTran, SegnoRiga, False, NumReg, NumRiga, If(ObjCausCont.Codice, "").Trim(), "T", Descrizione, Codicevaluta, ImportoValutaTesta, ImportoValutaAziendaTesta, Cambio, If(ObjAnaElem.AttributiFinanziari.ContoStandard, "").Trim(), DataDoc, ObjScad.NumeroFattura, DataReg, DataReg, "", 0, NumPro, "", "", "", "", 0, 0, 0, 0, "", 0, 0, False, SezRegistrazione.PrimaNota, DescConto, 0, If(ObjCausCont.CodContatoreNumProto, "").Trim)
            If ChiaveTestata <= 0 Then Throw New Exception("er_inserisciRecordGiornale_TESTATA")

            'calcolo chiave testata
            'FInita inserimento testata registrazione
            ' aggiornamento il k_reg testata
            If Not AttribuisciKregTestata(DBdata, DBdataTran, ChiaveTestata, ChiaveTestata) Then
                Throw New Exception("er_AttribuisciKregTestata_KREG_" & ChiaveTestata & "_KREGTESTATA_" & ChiaveTestata)
            End If
            'Fine aggiornamento il k_reg testata
            'inserimento tutte le scdenze per le fatture originali e il conto del banca
            NumRiga += 1
            'recupero la distinta
            Dim ObjDist As FunzioniScadenziari.Distinta = FunzioniScadenziari.RecuperaDistinta(DBdata, DBdataTran, KDistinta)
            If ObjDist.Chiave <= 0 Then Throw New Exception("er_RecuperaDistinta_" & KDistinta)
            Dim ObjRecGiornale As RecordGiornale = RecuperaRecordGiornale(DBDataRead, ObjDist.KRegCont)
            If ObjRecGiornale.Chiave <= 0 Then Throw New Exception("er_RecuperaRecordGiornale_" & ObjDist.KRegCont)
            Dim CodConto As String = ""
            ' Example: status "P" with AnticipoRiba uses ContoAccreditoRibaAnticipi, or ContoCoge
            ' if that is blank; without AnticipoRiba it uses ContoAccreditoRiba with the same
            ' fallback. Any other status reuses the account of the distinta's registration row.
            If StatoPagOriScad = "P" Then
                Dim ObjBancaAzienda As FunzioniPegasoWeb.StrutturaBancaAzienda = FunzioniPegasoWeb.RecuperaBancaAzienda(Dbsys, If(ObjDist.ContoCorrente, "").Trim(), True)
                If If(ObjBancaAzienda.CodiceBanca, "").Trim() = "" Then Throw New Exception("er_RecuperaBancaAzienda_" & If(ObjDist.ContoCorrente, "").Trim)
                If ObjDist.AnticipoRiba Then
                    CodConto = ObjBancaAzienda.ContoAccreditoRibaAnticipi
                    If If(CodConto, "").Trim() = "" Then CodConto = ObjBancaAzienda.ContoCoge
                Else
                    CodConto = ObjBancaAzienda.ContoAccreditoRiba
                    If If(CodConto, "").Trim() = "" Then CodConto = ObjBancaAzienda.ContoCoge
                End If
            Else
                CodConto = ObjRecGiornale.CodConto
            End If
            DescConto = FunzioniAnagraficheCoge.RecuperaDescrizioneConto(DBDataRead, If(CodConto, "").Trim())
            'carico gli importi a 0
            ImportoValutaAziendaTesta = 0
            ImportoValutaTesta = 0
            'riciclo sullo split listascadenza
            Dim ListaSplit() As String = ListaScad.Split(","c)
            For Each ElemScad As String In ListaSplit
                Dim KScad As Integer = CInt(ElemScad)
                ObjScad = FunzioniScadenziari.PrelevaScadenza(DBdata, DBdataTran, KScad)
                If ObjScad.Chiave <= 0 Then Throw New Exception("er_PrelevaScadenza_" & KScad)
                ' A non-blank TipoModPagInsoluto overrides the payment type of every new schedule
                ' row; otherwise each keeps its own.
                Dim ModPagam As String = If(If(TipoModPagInsoluto, "").Trim() <> "", If(TipoModPagInsoluto, "").Trim(), ObjScad.TipoPagamento)
                'qua ora devo recuperare il segno dall acausale della fattura
                If If(ObjScad.Causale, "").Trim = "ANT" Then
                    SegnoRigaIntestatario = SegnoRecord.Positivo
                Else
                    ObjCausVen = FunzioniAnagrafiche.RecuperaCausaleVendita(DBDataRead, ObjScad.Causale)
                    If If(ObjCausVen.Codice, "").Trim() = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & ObjScad.Causale)
                    'ora cosntriusco il valore di SegnoRigaIntestatario
                    If ObjCausVen.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                        SegnoRigaIntestatario = SegnoRecord.Positivo
                    Else
                        SegnoRigaIntestatario = SegnoRecord.Negativo
                    End If
                End If
                ' Each row uses the absolute schedule amount but the header's currency code and
                ' Cambio, converted the same way as the header.
                ImportoValutaTesta = Math.Abs(ObjScad.Importo)
                If Login.ValutaAzienda <> Codicevaluta Then
                    ImportoValutaAziendaTesta = Math.Round(ImportoValutaTesta / Cambio, 2, MidpointRounding.AwayFromZero)
                Else
                    ImportoValutaAziendaTesta = ImportoValutaTesta
                End If
                'inserisco la riga di insoluto
                If InserisciRecordGiornale(DBdata, DBdataTran, SegnoRigaIntestatario, False, NumReg, NumRiga, If(ObjCausCont.Codice, "").Trim(), "C", Descrizione, Codicevaluta, ImportoValutaTesta, ImportoValutaAziendaTesta, Cambio, CodConto, DataDoc, ObjScad.NumeroFattura, DataReg, DataReg, "", 0, NumPro, "", "", "", "", 0, 0, 0, 0, "", 0, ChiaveTestata, False, SezRegistrazione.PrimaNota, DescConto, 0, If(ObjCausCont.CodContatoreNumProto, "").Trim) <= 0 Then Throw New Exception("er_inserisciRecordGiornale_CONTROPARTITA")
                NumRiga += 1
                'INSERISCO IN SCADENZIARIO l'imperto scaduto
                Dim KScadNuovaRiga As Integer = FunzioniScadenziari.InserisciRigaScadenziario_Dati(DBdata, DBdataTran, 0, ModPagam, ObjScad.Valuta, ObjScad.Importo, DataReg, ObjScad.TipoRata, ObjScad.Intestatario, ObjScad.NumeroFattura, DataDoc, 0, ObjScad.Causale, ObjScad.Segno, "", ObjScad.BancaAppoggio, ObjScad.BancaCliente, CodCausRegInsoluto, ObjScad.TipoScadenziario, Cambio, False, ObjScad.Chiave, 0, ObjScad.DataScadenza)
                If KScadNuovaRiga <= 0 Then Throw New Exception("er_InserisciRigaScadenziarioFatturaVendita_Dati_" & ObjScad.Chiave)
                '18042013_AGGIORNO IL LEGAME CON LA REGISTRAZIONE PER IL SALDO
                If Not FunzioniScadenziari.LegaScadenzaAKRegContabile(DBdata, DBdataTran, KScadNuovaRiga, ChiaveTestata) Then Throw New Exception("er_LegaScadenzaAKRegContabile_" & KScadNuovaRiga & "_" & ChiaveTestata)
            Next
            ' inserimento tutte le scdenze per le fatture originali e il conto del banca fine
            'Setto o creo il contatore riferito a KTestata
            If ObjCausCont.TipoContNumProto = FunzioniAnagrafiche.TipoContatore.Automatico Then
                If Not SettaContatoreProtocollo(DBdata, DBdataTran, ObjCausCont.CodContatoreNumProto, NumPro, DataReg) Then Throw New Exception("er_SettaContatoreNumDoc_" & ObjCausCont.CodContatoreNumProto)
            Else
                '************************************************
                '************************************************
                'ok metodo economico
                'CREO IL NUMERO PROTOCOLLO CHE METTERO IN TESTATA
                PegasoWeb_CostruisciTestoRegistrazione(NumPro, ObjCausCont, ObjScad.NumeroFattura, If(ObjAnaElem.RagioneSociale, "").Trim, TipoSostituzioneTxtDef.Protocollo, DataReg.ToString().Substring(0, 4))
                '************************************************
                'ok metodo economico
                '************************************************
                If Not ModificaNumProtoTestata(DBdata, DBdataTran, ChiaveTestata, NumPro, If(ObjCausCont.CodContatoreNumProto, "").Trim) Then Throw New Exception("er_ModificaNumProtoTestata_" & ChiaveTestata)
            End If

            ' Positive header key on success; the caller still has to commit DBdataTran.
            Return ChiaveTestata
        Catch ex As Exception
            ' The error is only logged; -1 tells the caller the registration is incomplete and the
            ' transaction should not be committed.
            Utility.LogRecord(ex, "PegasoWeb_InserisciRegInsolutoDaRespEffetto")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' scrive una registrazione di Richiamo effetto da distine bloccata
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="DBDataRead"></param>
    ''' <param name="ObjScad"></param>
    ''' <param name="Cambio"></param>
    ''' <param name="CausaleCont"></param>
    ''' <param name="DataReg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PegasoWeb_InserisciRegRichiamoEffettiRiba(ByRef DBdata As OdbcConnection,
                                                             ByRef DBdataTran As OdbcTransaction,
                                                             ByRef DBDataRead As OdbcConnection,
                                                             ByVal ObjScad As FunzioniScadenziari.Scadenza,
                                                             ByVal Cambio As Decimal,
                                                             ByVal CausaleCont As String,
                                                             ByVal DataReg As Integer, ByVal DataDoc As Integer) As Integer
        ' As in the unpaid-effect method, every failure is logged and turned into -1 with no
        ' rollback here.
        Try
            Dim ChiaveTestata As Integer = 0
            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim FunzioniAnagraficheCoge As New FunzioniAnagraficheCoge(Login)
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim FunzioniScadenziari As New FunzioniScadenziari(Login)
            Dim Dispcmd As OdbcCommand = Nothing

            ' Precondition: the company nation is needed for the fallback currency.
            If Login.NazioneAzienda = "" Then
                Throw New Exception("IMPOSTA login.NAZIONE!")
            End If
            Dim PegasoWeb_Nazione As FunzioniAnagrafiche.Nazione = FunzioniAnagrafiche.RecuperaNazione(DBDataRead, Login.NazioneAzienda)

            ' The accounting causal comes from the caller, with no default code.
            Dim ObjCausCont As FunzioniAnagrafiche.CausaleContabile = FunzioniAnagrafiche.RecuperaCausaleContabile(DBDataRead, CausaleCont)
            If If(ObjCausCont.Codice, "").Trim() = "" Then Throw New Exception("er_RecuperaCausaleContabile_" & CausaleCont)

            ' Unlike the unpaid-effect method there is no "ANT" shortcut, so the schedule's sales
            ' causal must exist.
            Dim ObjCausVen As FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBDataRead, ObjScad.Causale)
            If If(ObjCausVen.Codice, "").Trim() = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & ObjScad.Causale)

            'inserisco la registrazione di insoluto
            'RECUPERO IL NUMERO PROTOCOLLO
            Dim CampiLiberiTesta As ArrayList = Nothing
            Dim NumPro As String = ""
            ' Protocol number is reserved only for an automatic counter, and is stored at the end.
            If ObjCausCont.TipoContNumProto = FunzioniAnagrafiche.TipoContatore.Automatico Then
                NumPro = CalcolaNumProtocollo(DBdata, DBdataTran, ObjCausCont, DataReg, "", 0, "", True, False, CampiLiberiTesta, "")
            End If

            Dim SegnoRiga As SegnoRecord = ObjCausCont.Segno
            Dim SegnoRigaIntestatario As SegnoRecord = ObjCausCont.Segno
            ' A credit note flips the header sign. For example, a Positivo causal gives a Negativo
            ' header on a credit note and a Positivo header otherwise.
            If ObjCausVen.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                Select Case SegnoRiga
                    Case SegnoRecord.Positivo
                        SegnoRiga = SegnoRecord.Negativo
                    Case SegnoRecord.Negativo
                        SegnoRiga = SegnoRecord.Positivo
                End Select
            End If

            ' Counterpart sign is always the opposite of the header sign; a sign that is neither
            ' value leaves both at the causal sign.
            Select Case SegnoRiga
                Case SegnoRecord.Positivo
                    SegnoRigaIntestatario = SegnoRecord.Negativo
                Case SegnoRecord.Negativo
                    SegnoRigaIntestatario = SegnoRecord.Positivo
            End Select

            Dim NumRiga As Integer = 1
            Dim Sql As String = ""
            Dim Codicevaluta As String = ""
            Dim DescConto As String = ""
            'MAPPARE I CAMPI DELLA TESTATA
            Dim Descrizione As String = "Richiamo Effetti FT. " & ObjScad.NumeroFattura & ""
            ' Same currency priority: schedule currency, then nation currency, otherwise an error.
            If If(ObjScad.Valuta, "").Trim <> "" Then
                Codicevaluta = ObjScad.Valuta
            ElseIf If(PegasoWeb_Nazione.CodiceValuta, "").Trim <> "" Then
                Codicevaluta = PegasoWeb_Nazione.CodiceValuta
            Else
                Throw New Exception("er_Valuta")
            End If

            ' Absolute schedule amount, converted by dividing by Cambio and rounding half away
            ' from zero to two decimals when the currency differs from the company one.
            Dim ImportoValutaTesta As Decimal = Math.Abs(ObjScad.Importo)
            Dim ImportoValutaAziendaTesta As Decimal = 0
            If Login.ValutaAzienda <> Codicevaluta Then
                ImportoValutaAziendaTesta = Math.Round(ImportoValutaTesta / Cambio, 2, MidpointRounding.AwayFromZero)
            Else
                ImportoValutaAziendaTesta = ImportoValutaTesta
            End If
            'MAPPARE I CAMPI DELLE RIGHE

            Dim NumReg As Integer = 1
            ' Same MAX+1 numbering read inside the transaction; 1 when the table is empty.
            Sql = "Select MAX(NUMREG) FROM dt_coge_lg"
            Dispcmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            Dim ris As Object = Dispcmd.ExecuteScalar()
            Dispcmd.Dispose()
            If Not ris Is DBNull.Value Then NumReg = Integer.Parse(CStr(ris)) + 1

            ' The element here is the schedule's holder, and its standard account receives the
            ' header row.
            Dim ObjAnaElem As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, ObjScad.Intestatario, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            If If(ObjAnaElem.Codice, "").Trim() = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & ObjScad.Intestatario)
            If ObjAnaElem.AttributiFinanziari.Codice <= 0 OrElse (ObjAnaElem.AttributiFinanziari.Codice > 0 AndAlso If(ObjAnaElem.AttributiFinanziari.ContoStandard, "").Trim = "") Then Throw New Exception("er_Contoelemento_" & ObjScad.Intestatario)
            DescConto = FunzioniAnagraficheCoge.RecuperaDescrizioneConto(DBDataRead, If(ObjAnaElem.AttributiFinanziari.ContoStandard, "").Trim())

            ' Header row "T" with SegnoRiga and 0 as parent; its key becomes the registration key
            ' just below.
            ChiaveTestata = InserisciRecordGiornale(DBdata, DBdataTran, SegnoRiga, False, NumReg, NumRiga, If(ObjCausCont.Codice, "").Trim(), "T", Descrizione, Codicevaluta, ImportoValutaTesta, ImportoValutaAziendaTesta, Cambio, If(ObjAnaElem.AttributiFinanziari.ContoStandard, "").Trim(), DataDoc, ObjScad.NumeroFattura, DataReg, DataReg, "", 0, NumPro, "", "", "", "", 0, 0, 0, 0, "", 0, 0, False, SezRegistrazione.PrimaNota, DescConto, 0, If(ObjCausCont.CodContatoreNumProto, "").Trim)
            If ChiaveTestata <= 0 Then Throw New Exception("er_inserisciRecordGiornale_TESTATA")

            ' Header references itself so the counterpart row can share the same registration key.
            If Not AttribuisciKregTestata(DBdata, DBdataTran, ChiaveTestata, ChiaveTestata) Then
                Throw New Exception("er_AttribuisciKregTestata_KREG_" & ChiaveTestata & "_KREGTESTATA_" & ChiaveTestata)
            End If
            'Fine aggiornamento il k_reg testata
            NumRiga += 1
            ' The distinta comes from the schedule itself, not from an argument.
            Dim ObjDist As FunzioniScadenziari.Distinta = FunzioniScadenziari.RecuperaDistinta(DBdata, DBdataTran, ObjScad.ChiaveDistinta)
            If ObjDist.Chiave <= 0 Then Throw New Exception("er_RecuperaDistinta_" & ObjScad.ChiaveDistinta)

            ' Only the distinta's registration row supplies the counterpart account and its
            ' description here; no bank lookup is made.
            Dim ObjRecGiornale As RecordGiornale = RecuperaRecordGiornale(DBDataRead, ObjDist.KRegCont)
            If ObjRecGiornale.Chiave <= 0 Then Throw New Exception("er_RecuperaRecordGiornale_" & ObjDist.KRegCont)
            ' Single counterpart row for the same amount as the header with the opposite sign.
            ' Unlike the unpaid-effect method, no new schedule row is created.
            If InserisciRecordGiornale(DBdata, DBdataTran, SegnoRigaIntestatario, False, NumReg, NumRiga, If(ObjCausCont.Codice, "").Trim(), "C", Descrizione, Codicevaluta, ImportoValutaTesta, ImportoValutaAziendaTesta, Cambio, ObjRecGiornale.CodConto, DataDoc, ObjScad.NumeroFattura, DataReg, DataReg, "", 0, NumPro, "", "", "", "", 0, 0, 0, 0, "", 0, ChiaveTestata, False, SezRegistrazione.PrimaNota, ObjRecGiornale.DescConto, 0, If(ObjCausCont.CodContatoreNumProto, "").Trim) <= 0 Then Throw New Exception("er_inserisciRecordGiornale_CONTROPARTITA")

            ' Stores the automatic counter, or builds the protocol text from the schedule's
            ' invoice number, the holder name and the first four characters of DataReg and writes
            ' it on the header. A DataReg shorter than four digits throws and returns -1.
            If ObjCausCont.TipoContNumProto = FunzioniAnagrafiche.TipoContatore.Automatico Then
                If Not SettaContatoreProtocollo(DBdata, DBdataTran, ObjCausCont.CodContatoreNumProto, NumPro, DataReg) Then Throw New Exception("er_SettaContatoreNumDoc_" & ObjCausCont.CodContatoreNumProto)
            Else
                '************************************************
                '************************************************
                'ok metodo economico
                'CREO IL NUMERO PROTOCOLLO CHE METTERO IN TESTATA
                PegasoWeb_CostruisciTestoRegistrazione(NumPro, ObjCausCont, ObjScad.NumeroFattura, If(ObjAnaElem.RagioneSociale, "").Trim, TipoSostituzioneTxtDef.Protocollo, DataReg.ToString().Substring(0, 4))
                '************************************************
                'ok metodo economico
                '************************************************
                If Not ModificaNumProtoTestata(DBdata, DBdataTran, ChiaveTestata, NumPro, If(ObjCausCont.CodContatoreNumProto, "").Trim) Then Throw New Exception("er_ModificaNumProtoTestata_" & ChiaveTestata)
            End If

            ' Header key on success; committing DBdataTran is left to the caller.
            Return ChiaveTestata
        Catch ex As Exception
            ' Logged under this method's name; -1 means the transaction holds partial rows.
            Utility.LogRecord(ex, "PegasoWeb_InserisciRegRichiamoEffettiRiba")
            Return -1
        End Try
    End Function

#End Region

End Class
