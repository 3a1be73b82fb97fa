' Posts double-entry journal registrations in dt_coge_lg for bank advances on transfers. One
' method records a single advance against a customer's receivable; the other closes a list of
' advances against a company bank account. Both resolve a causale from configuration, take a
' provisional number as MAX(NUMREG)+1 inside the caller's transaction, write a header row ("T")
' through InserisciRecordGiornale, mark it as its own header with AttribuisciKregTestata, then
' write counterpart rows ("C") that carry the header key. Amounts are rounded to two decimals away
' from zero and, for foreign currency, divided by the exchange rate into a second amount. The
' causale's description template then becomes the registration note, and the registration is
' linked to the advance or payment; any failure is logged and returned as False, and nothing here
' commits or rolls back the transaction.
Imports System.Data.Odbc

Partial Public Class FunzioniContabilita


    ''' <summary>
    ''' Records one advance KAntBon: a header on the customer's standard account for the full
    ''' instalment amount of ObjScad, a counterpart on ContoAnt for the advanced amount and, for a
    ''' partial advance, a second counterpart on ContoTransAnt for the rest. DBdata with DBdataTran
    ''' carries the writes and the reads that must see uncommitted rows; DBDataRead serves reference
    ''' lookups. Returns True only if every step succeeded.
    ''' </summary>
    Public Function PegasoWeb_InserisciRegAntBon(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBDataRead As Odbc.OdbcConnection, ByVal KAntBon As Integer,
                                                 ByVal ObjScad As FunzioniScadenziari.Scadenza, ByVal ObjBancaAz As FunzioniPegasoWeb.StrutturaBancaAzienda,
                                                 ByVal ContoAnt As String, ByVal ContoTransAnt As String) As Boolean
        Try

            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim FunzioniScadenziari As New FunzioniScadenziari(Login)
            Dim FunzioniAnagraficheCoge As New FunzioniAnagraficheCoge(Login)

            Dim NumRegTestata As Integer = 0
            Dim DescrizioneConto As String = ""

            Dim ObjAntBon As FunzioniScadenziari.AnticipoBonificoBanca = FunzioniScadenziari.PrelevaAnticipoBonificoBanca(DBdata, DBdataTran, KAntBon)
            ' A non-positive key means the advance was not found; no row has been written yet, so
            ' stopping here leaves the transaction untouched.
            If ObjAntBon.Chiave <= 0 Then
                Throw New Exception("er_PrelevaAnticipoBonificoBanca_" & KAntBon)
            End If

            Dim ParamConta As Dictionary(Of String, String) = Utility.GetParameters("Coge", "", True)
            Dim CmdRead As OdbcCommand = Nothing

            'Valuto gli import
            Dim HashNazioni = Me.FunzioniAnagrafiche.RecuperaHashNazioni(DBDataRead)
            ' The company nation must be set; this check runs before the causale lookup and before
            ' any insert.
            If Login.NazioneAzienda = "" Then
                Throw New Exception("IMPOSTA login.NAZIONE!")
            End If

            'Calcolo il numero di registrazione
            'Causale contabile di registrazione
            Dim CausaleDefRegPag As String = FunzioniPegasoWeb.RecuperaValoreDefConfConta(DBDataRead, "CANTB")
            ' The causale code comes from configuration key CANTB; an empty Codice means the
            ' configured causale was not found, and the method stops before writing.
            Dim ObjCausale As FunzioniAnagrafiche.CausaleContabile = Me.FunzioniAnagrafiche.RecuperaCausaleContabile(DBDataRead, CausaleDefRegPag)
            If (ObjCausale.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaCausaleContabile_" & CausaleDefRegPag)
            End If

            Dim UltimaNazione As FunzioniAnagrafiche.Nazione = CType(HashNazioni.Item(Login.NazioneAzienda), FunzioniAnagrafiche.Nazione)
            ' The header takes the causale's sign and the counterparts the opposite one so the
            ' rows balance; a sign other than Positivo or Negativo matches neither Case and stays
            ' the same for both.
            Dim SegnoTest As FunzioniContabilita.SegnoRecord = CType(ObjCausale.Segno, FunzioniContabilita.SegnoRecord)
            Dim SegnoCont As FunzioniContabilita.SegnoRecord = CType(ObjCausale.Segno, FunzioniContabilita.SegnoRecord)

            Select Case SegnoTest
                Case FunzioniContabilita.SegnoRecord.Positivo
                    SegnoCont = FunzioniContabilita.SegnoRecord.Negativo
                Case FunzioniContabilita.SegnoRecord.Negativo
                    SegnoCont = FunzioniContabilita.SegnoRecord.Positivo
            End Select


            Dim RigaReg As Integer = 1

            Dim SqlString As String = ""
            ' Importo starts as the instalment amount for the header row; Imponibile is its
            ' company-currency equivalent.
            Dim Importo As Decimal = Math.Round(ObjScad.Importo, 2, MidpointRounding.AwayFromZero)
            Dim Imponibile As Decimal = Importo

            Dim Cambio As Decimal = 0
            ' Cambio is filled by reference from the company currency, the advance currency and
            ' the advance's registration date; same-currency advances use a rate of 1.
            If ObjAntBon.Valuta <> Login.ValutaAzienda Then
                'Flusso previsto:     da valuta documento a valuta azienda
                Utility.CambioValuta(DBDataRead, Login.ValutaAzienda, ObjAntBon.Valuta, ObjAntBon.DataRegistrazione, 1, Cambio)
            Else
                Cambio = 1
            End If

            ' A zero rate would make the divisions below fail, so it is rejected before any row is
            ' written.
            If Cambio = 0 Then Throw New Exception("er_CambioReg_AntBon")

            If Login.ValutaAzienda <> ObjAntBon.Valuta Then
                ' Example: an instalment of 1100.00 at Cambio 1.1 gives Imponibile 1000.00.
                Imponibile = Math.Round(Importo / Cambio, 2, MidpointRounding.AwayFromZero)
            End If

            ' TotaleCor keeps the instalment amount because Importo is overwritten with the
            ' advanced amount before the residual is computed.
            Dim TotaleCor As Decimal = Importo

            Dim TotaleImCorrispettivo As Decimal = Imponibile

            Dim NumRegProt As Integer = 1

            ' The provisional number is the highest NUMREG plus one, read through the transaction
            ' so rows already inserted in it count. Example: MAX 57 gives 58; an empty table
            ' returns DBNull and the number stays 1.
            SqlString = "Select MAX(NUMREG) FROM dt_coge_lg"
            CmdRead = New OdbcCommand(SqlString, DBdata, DBdataTran)
            Dim Rs As Object = CmdRead.ExecuteScalar
            If Not Rs Is System.DBNull.Value Then
                NumRegProt = Integer.Parse(Rs) + 1
            End If

            'Leggo l'anagrafica del cliente
            Dim AnagraficaElementi As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, (ObjAntBon.Cliente & "").Trim,
                                                                                                                    FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare,
                                                                                                                    False, True, False, False, False)
            ' The customer must exist and have financial parameters with a standard account, which
            ' becomes the header account; each missing piece throws with its own code.
            If (AnagraficaElementi.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & (ObjAntBon.Cliente & "").Trim)
            End If

            'Leggo i parametri finanziari
            Dim ParamFinElem As FunzioniElementi.ParametriFinanziari = AnagraficaElementi.AttributiFinanziari
            If (ParamFinElem.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaPfin_" & AnagraficaElementi.Codice)
            End If

            Dim Contoelemento As String = ""
            If (ParamFinElem.ContoStandard & "").Trim <> "" Then
                Contoelemento = ParamFinElem.ContoStandard
            Else
                Throw New Exception("er_contoelemento_" & AnagraficaElementi.Codice)
            End If

            DescrizioneConto = FunzioniAnagraficheCoge.RecuperaDescrizioneConto(DBDataRead, (Contoelemento & "").Trim)

            ' The header row posts the full instalment amount with the header sign on the customer
            ' account, numbered with the advance's document number; its return value is the
            ' registration key used by every later step.
            NumRegTestata = InserisciRecordGiornale(DBdata, DBdataTran, SegnoTest, False, NumRegProt, RigaReg, (ObjCausale.Codice & "").Trim, "T", "",
                                                    ObjAntBon.Valuta, Importo, Imponibile, Cambio, Contoelemento,
                                                    ObjAntBon.DataRegistrazione, ObjAntBon.NumDoc, ObjAntBon.DataRegistrazione, ObjAntBon.DataRegistrazione, "",
                                                    0, "", "", "", "", "",
                                                    Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, "", 0, 0, False,
                                                    SezRegistrazione.PrimaNota, DescrizioneConto, 0, (ObjCausale.CodContatoreNumProto & "").Trim)

            If NumRegTestata <= 0 Then
                Throw New Exception("er_inserisciRecordGiornale_TESTATA")
            End If

            ' The header is marked as its own header key; the counterparts below pass
            ' NumRegTestata in the argument that is 0 for the header, which ties them to it.
            If Not AttribuisciKregTestata(DBdata, DBdataTran, NumRegTestata, NumRegTestata) Then
                Throw New Exception("er_AttribuisciKregTestata_KREG_" & NumRegTestata & "_KREGTESTATA_" & NumRegTestata)
            End If

            RigaReg += 1

            DescrizioneConto = FunzioniAnagraficheCoge.RecuperaDescrizioneConto(DBDataRead, (ContoAnt & "").Trim)

            ' From here Importo is the advanced amount, which is lower than the instalment when
            ' PercAnt is below 100.
            Importo = Math.Round(ObjAntBon.Importo, 2, MidpointRounding.AwayFromZero)
            Imponibile = Importo

            If Login.ValutaAzienda <> ObjAntBon.Valuta Then
                Imponibile = Math.Round(ObjAntBon.Importo / Cambio, 2, MidpointRounding.AwayFromZero)
            End If

            ' First counterpart on ContoAnt for the advanced amount with the opposite sign,
            ' referenced to the instalment's invoice number.
            If InserisciRecordGiornale(DBdata, DBdataTran, SegnoCont, False, NumRegProt, RigaReg, (ObjCausale.Codice & "").Trim, "C", "",
                                       ObjAntBon.Valuta, Importo, Imponibile, Cambio, (ContoAnt & "").Trim,
                                       ObjAntBon.DataRegistrazione, ObjScad.NumeroFattura, ObjAntBon.DataRegistrazione, ObjAntBon.DataRegistrazione, "",
                                       0, "", "", "", "", "",
                                       Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, "", 0, NumRegTestata, False,
                                       SezRegistrazione.PrimaNota, DescrizioneConto, 0, (ObjCausale.CodContatoreNumProto & "").Trim) <= 0 Then

                Throw New Exception("er_inserisciRecordGiornale_CONTROPARTITA")
            End If


            RigaReg += 1

            'Se la percentuale di anticipo non è al 100% registro la differenza sul conto transitorio
            If ObjAntBon.PercAnt <> 100 Then
                ' The residual is instalment minus advance. Example: instalment 1000.00, advance
                ' 800.00 with PercAnt 80 gives 200.00 on ContoTransAnt, so the header 1000.00
                ' equals counterparts 800.00 + 200.00. With PercAnt 100 no third row is written.
                Dim ImponibileInverso As Decimal = Math.Round(TotaleCor - Importo, 2, MidpointRounding.AwayFromZero)
                If Login.ValutaAzienda <> ObjAntBon.Valuta Then
                    Imponibile = Math.Round(ImponibileInverso / Cambio, 2, MidpointRounding.AwayFromZero)
                Else
                    Imponibile = ImponibileInverso
                End If

                DescrizioneConto = FunzioniAnagraficheCoge.RecuperaDescrizioneConto(DBDataRead, (ContoTransAnt & "").Trim)
                If InserisciRecordGiornale(DBdata, DBdataTran, SegnoCont, False, NumRegProt, RigaReg, (ObjCausale.Codice & "").Trim, "C", "",
                                           ObjAntBon.Valuta, ImponibileInverso, Imponibile, Cambio, (ContoTransAnt & "").Trim,
                                           ObjAntBon.DataRegistrazione, ObjScad.NumeroFattura, ObjAntBon.DataRegistrazione, ObjAntBon.DataRegistrazione, "",
                                           0, "", "", "", "", "",
                                           Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, "", 0, NumRegTestata, False,
                                           SezRegistrazione.PrimaNota, DescrizioneConto, 0, (ObjCausale.CodContatoreNumProto & "").Trim) <= 0 Then

                    Throw New Exception("er_inserisciRecordGiornale_CONTROPARTITA_CONTOTRANS")
                End If
            End If

            'Inserisco la descrizione del movimento
            Dim DesRigaDefCont As String = ObjCausale.DescRigaDefCont

            ' The causale's row-description template is filled in place with the invoice number;
            ' the year argument is the first four characters of the advance's registration date.
            PegasoWeb_CostruisciTestoRegistrazione(DesRigaDefCont, ObjCausale, ObjScad.NumeroFattura, "",
                                                   FunzioniContabilita.TipoSostituzioneTxtDef.DescRiga,
                                                   CInt(ObjAntBon.DataRegistrazione.ToString.Substring(0, 4)))

            ' The filled text becomes the note of the header registration.
            If Not ModificaNotaRegistrazione(DBdata, DBdataTran, NumRegTestata, DesRigaDefCont) Then
                Throw New Exception("er_ModificaNotaRegistrazione_" & NumRegTestata)
            End If

            'Lego la registrazione al movimento di anticipo
            If Not FunzioniScadenziari.LegaRegistrazioneAnticipoBanca(DBdata, DBdataTran, ObjAntBon.Chiave, NumRegTestata, (ContoAnt & "").Trim, (ContoTransAnt & "").Trim) Then
                ' Linking stores the header key and both accounts on the advance; when it fails
                ' the journal rows are already inserted, so the caller's handling of the
                ' transaction decides what happens to them.
                Throw New Exception("er_LegaRegistrazioneAnticipoBanca" & ObjAntBon.Chiave)
            End If
            Return True

        Catch ex As Exception
            ' Every exception above, including the deliberate ones, ends here: it is logged under
            ' this method's code and reported as False.
            Utility.LogRecord(ex, "er_PegasoWeb_InserisciRegAntBon")
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Records one registration that closes the advances in ListaAntBon against ObjBancaApp's bank
    ''' account: a header for ImportoTestata on that account, then per advance a counterpart on its
    ''' advance account and, for a partial advance, one on its transitory account. Valuta and Cambio
    ''' come from the caller rather than from a lookup, and a positive KtestataPag links the result
    ''' to a payment header.
    ''' </summary>
    Public Function PegasoWeb_InserisciRegPagAntBon(ByRef DBSys As OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBDataRead As Odbc.OdbcConnection, ByVal DataRegistrazione As Integer, ByVal KtestataPag As Integer,
                                                 ByVal ListaAntBon As ArrayList, ByVal ObjBancaApp As FunzioniPegasoWeb.StrutturaBancaAzienda, ByVal Valuta As String, ByVal Cambio As Decimal,
                                                 ByVal ImportoTestata As Decimal) As Boolean

        Try

            Dim NumRegTestata As Integer = 0
            Dim DescrizioneConto As String = ""

            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim FunzioniScadenziari As New FunzioniScadenziari(Login)
            Dim FunzioniAnagraficheCoge As New FunzioniAnagraficheCoge(Login)

            Dim ParamConta As Dictionary(Of String, String) = Utility.GetParameters("Coge", "", True)
            Dim CmdRead As OdbcCommand = Nothing

            'Valuto gli import
            Dim HashNazioni = Me.FunzioniAnagrafiche.RecuperaHashNazioni(DBDataRead)
            If Login.NazioneAzienda = "" Then
                Throw New Exception("IMPOSTA login.NAZIONE!")
            End If

            'Calcolo il numero di registrazione
            'Causale contabile di registrazione
            Dim CausaleDefRegPag As String = FunzioniPegasoWeb.RecuperaValoreDefConfConta(DBDataRead, "CACCANTBAN")
            ' The causale comes from configuration key CACCANTBAN; an empty Codice stops the
            ' method before any write.
            Dim ObjCausale As FunzioniAnagrafiche.CausaleContabile = Me.FunzioniAnagrafiche.RecuperaCausaleContabile(DBDataRead, CausaleDefRegPag)
            If (ObjCausale.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaCausaleContabile_CACCANTBAN")
            End If

            Dim UltimaNazione As FunzioniAnagrafiche.Nazione = CType(HashNazioni.Item(Login.NazioneAzienda), FunzioniAnagrafiche.Nazione)
            ' Unlike the single-advance posting, signs here are fixed: header positive, every
            ' counterpart negative.
            Dim SegnoTest As FunzioniContabilita.SegnoRecord = FunzioniContabilita.SegnoRecord.Positivo
            Dim SegnoCont As FunzioniContabilita.SegnoRecord = FunzioniContabilita.SegnoRecord.Negativo
            Dim RigaReg As Integer = 1
            Dim SqlString As String = ""

            'carico la testata da attribuire i documenti
            Dim DocAnt As String = ""
            ' The bank account is mandatory; it is the header account and also the account each
            ' advance account is compared with below.
            Dim ContoBanca As String = (ObjBancaApp.ContoCoge & "").Trim

            If (ContoBanca & "").Trim = "" Then
                Throw New Exception("er_ContoBanca_" & (ObjBancaApp.ContoCoge & "").Trim)
            End If
            DescrizioneConto = FunzioniAnagraficheCoge.RecuperaDescrizioneConto(DBDataRead, (ContoBanca & "").Trim)

            Dim ImponibileTestata As Decimal
            ImponibileTestata = ImportoTestata
            ' ImportoTestata is converted with the caller's Cambio; a zero rate raises a division
            ' exception here, which the Catch turns into False.
            If Login.ValutaAzienda <> Valuta Then
                ImponibileTestata = Math.Round(ImportoTestata / Cambio, 2, MidpointRounding.AwayFromZero)
            End If

            Dim NumRegProvvisorio As Integer = 1
            ' Same numbering rule as the single-advance posting: MAX(NUMREG)+1 read inside the
            ' transaction, 1 on an empty table.
            SqlString = "Select MAX(NUMREG) FROM dt_coge_lg"
            CmdRead = New OdbcCommand(SqlString, DBdata, DBdataTran)
            Dim Rs As Object = CmdRead.ExecuteScalar
            If Not Rs Is System.DBNull.Value Then
                NumRegProvvisorio = Integer.Parse(Rs) + 1
            End If

            ' Header row on the bank account with an empty document number; the first date
            ' argument is today's date as an integer, the other two are DataRegistrazione.
            NumRegTestata = InserisciRecordGiornale(DBdata, DBdataTran, SegnoTest, False, NumRegProvvisorio, RigaReg, (ObjCausale.Codice & "").Trim, "T", "",
                                                    Valuta, ImportoTestata, ImponibileTestata, Cambio, ContoBanca,
                                                    CInt(Date.Now.ToString("yyyyMMdd")), "", DataRegistrazione, DataRegistrazione, "",
                                                    0, "", "", "", "", "",
                                                    Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, "", 0, 0, False,
                                                    SezRegistrazione.PrimaNota, DescrizioneConto, 0, (ObjCausale.CodContatoreNumProto & "").Trim)

            If NumRegTestata <= 0 Then
                Throw New Exception("er_inserisciRecordGiornale_TESTATA")

            End If

            'aggiorno la registrazione contabile della testata in modo da avere i riferimenti nostro N° doc
            'aggiorno la generazione della contropartita per attribuire i documenti
            If Not AttribuisciKregTestata(DBdata, DBdataTran, NumRegTestata, NumRegTestata) Then
                Throw New Exception("er_AttribuisciKregTestata_KREG_" & NumRegTestata & "_KREGTESTATA_" & NumRegTestata)

            End If

            Dim ContoAntBaseApp As String = ""
            Dim ImportoBase As Decimal = 0
            Dim ImportoApp As Decimal = 0
            Dim ImportoAppApp As Decimal = 0

            Dim NumDocPass As String = (ObjCausale.NumDocDef & "").Trim
            Dim ObjScad As FunzioniScadenziari.Scadenza = Nothing
            ' ListaAntBon is an untyped ArrayList, and For Each casts each item to
            ' AnticipoBonificoBanca. An empty list leaves a header with no counterparts and an
            ' empty document list.
            For Each AntBan As FunzioniScadenziari.AnticipoBonificoBanca In ListaAntBon


                ' The instalment is found from the advance key through the transaction; a missing
                ' one aborts the whole registration.
                ObjScad = FunzioniScadenziari.PrelevaScadenzaDaKAntBon(DBdata, DBdataTran, AntBan.Chiave)

                If ObjScad.Chiave <= 0 Then

                    Throw New Exception("er_PrelevaScadenzaDaKAntBon_" & AntBan.Chiave)

                End If

                ' Reset for each advance because the template call fills NumDocPass in place;
                ' without it the next advance would start from the previous text. An empty
                ' NumDocDef falls back to the plain invoice number.
                NumDocPass = (ObjCausale.NumDocDef & "").Trim
                If (ObjCausale.NumDocDef & "").Trim <> "" Then
                    PegasoWeb_CostruisciTestoRegistrazione(NumDocPass, ObjCausale, ObjScad.NumeroFattura, "", PWKernel.FunzioniContabilita.TipoSostituzioneTxtDef.NumDoc, CInt(DataRegistrazione.ToString.Substring(0, 4)))
                Else
                    NumDocPass = ObjScad.NumeroFattura
                End If

                ' ImportoTestata is reused per advance as that advance's instalment amount; the
                ' header is already written, so it is not affected. When the advance sits on the
                ' bank account itself, the advanced part is subtracted, leaving only the residual.
                ImportoTestata = Math.Round(ObjScad.Importo, 2, MidpointRounding.AwayFromZero)

                If (AntBan.ContoAnt & "").Trim = (ObjBancaApp.ContoCoge & "").Trim Then
                    ImportoTestata = ImportoTestata - Math.Round(AntBan.Importo, 2, MidpointRounding.AwayFromZero)
                End If

                ContoAntBaseApp = (AntBan.ContoAnt & "").Trim
                If (ContoAntBaseApp & "").Trim = "" Then
                    Throw New Exception("er_ContoAnticipi_" & (AntBan.ContoAnt & "").Trim)
                End If

                ' ImportoBase and ImportoApp hold the advanced amount in document and company
                ' currency.
                ImportoBase = Math.Round(AntBan.Importo, 2, MidpointRounding.AwayFromZero)
                ImportoApp = ImportoBase
                If Login.ValutaAzienda <> Valuta Then
                    ImportoApp = Math.Round(ImportoBase / Cambio, 2, MidpointRounding.AwayFromZero)
                End If

                ' An advance booked on the bank account itself gets no advance-account
                ' counterpart, since the header already posts on that account.
                If (ContoAntBaseApp & "").Trim <> (ContoBanca & "").Trim Then

                    'gestione conto 
                    DescrizioneConto = FunzioniAnagraficheCoge.RecuperaDescrizioneConto(DBDataRead, (ContoAntBaseApp & "").Trim)
                    ' RigaReg grows just before each insert, so row numbers stay contiguous
                    ' whichever rows are skipped.
                    RigaReg += 1
                    'Inserisco la contropartita originale
                    If InserisciRecordGiornale(DBdata, DBdataTran, SegnoCont, False, NumRegProvvisorio, RigaReg, (ObjCausale.Codice & "").Trim, "C", "",
                                               Valuta, ImportoBase, ImportoApp, Cambio, ContoAntBaseApp,
                                               CInt(Date.Now.ToString("yyyyMMdd")), NumDocPass, DataRegistrazione, DataRegistrazione, "",
                                               0, "", "", "", "", "",
                                               Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, "", 0, NumRegTestata, False,
                                               SezRegistrazione.PrimaNota, DescrizioneConto, 0, (ObjCausale.CodContatoreNumProto & "").Trim) <= 0 Then
                        Throw New Exception("er_inserisciRecordGiornale_CONTROPARTITA")

                    End If
                End If

                ' Both branches give instalment minus advance. Example: instalment 1000.00,
                ' advance 800.00: with separate accounts 1000.00 - 800.00 = 200.00; on the bank
                ' account ImportoTestata is already 200.00 from the subtraction above. The account
                ' comparison must run before ContoAntBaseApp is switched to the transitory
                ' account.
                If AntBan.PercAnt <> 100 Then
                    'Inserisco la registrazione dell'accredito del conto transitorio degli anticipi
                    If (ContoAntBaseApp & "").Trim <> (ContoBanca & "").Trim Then
                        ImportoBase = Math.Round(ImportoTestata - ImportoBase, 2, MidpointRounding.AwayFromZero)
                    Else
                        ImportoBase = Math.Round(ImportoTestata, 2, MidpointRounding.AwayFromZero)
                    End If
                    ImportoApp = ImportoBase
                    If Login.ValutaAzienda <> Valuta Then
                        ' Company-currency equivalent of the residual.
                        ImportoAppApp = Math.Round(ImportoBase / Cambio, 2, MidpointRounding.AwayFromZero)
                        ImportoApp = ImportoAppApp
                    End If

                    ContoAntBaseApp = (AntBan.ContoTransAnt & "").Trim
                    If (ContoAntBaseApp & "").Trim = "" Then
                        Throw New Exception("er_ContoTransAnt")
                    End If

                    DescrizioneConto = FunzioniAnagraficheCoge.RecuperaDescrizioneConto(DBDataRead, (ContoAntBaseApp & "").Trim)
                    RigaReg += 1
                    'Inserisco la contropartita del conto transitorio
                    If InserisciRecordGiornale(DBdata, DBdataTran, SegnoCont, False, NumRegProvvisorio, RigaReg, (ObjCausale.Codice & "").Trim, "C", "",
                                               Valuta, ImportoBase, ImportoApp, Cambio, ContoAntBaseApp,
                                               CInt(Date.Now.ToString("yyyyMMdd")), NumDocPass, DataRegistrazione, DataRegistrazione, "",
                                               0, "", "", "", "", "",
                                               Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, "", 0, NumRegTestata, False,
                                               SezRegistrazione.PrimaNota, DescrizioneConto, 0, (ObjCausale.CodContatoreNumProto & "").Trim) <= 0 Then
                        Throw New Exception("er_inserisciRecordGiornale_CONTROPARTITA")

                    End If


                End If

                ' Each advance's document number is appended with a trailing comma, so numbers D1
                ' and D2 build "D1,D2,".
                DocAnt = DocAnt & AntBan.NumDoc & ","
            Next

            ' The trailing comma is removed, turning "D1,D2," into "D1,D2"; an empty list stays
            ' empty.
            If (DocAnt & "").Trim.EndsWith(",") Then
                DocAnt = (DocAnt & "").Trim.TrimEnd(","c)
            End If

            'modifico descrizione della registrazione
            'Inserisco la descrizione del movimento
            Dim DesRigaDefCont As String = ObjCausale.DescRigaDefCont
            ' The comma-separated document list is substituted into the causale's row description,
            ' with the year from the first four characters of DataRegistrazione.
            PegasoWeb_CostruisciTestoRegistrazione(DesRigaDefCont, ObjCausale, DocAnt, "", FunzioniContabilita.TipoSostituzioneTxtDef.DescRiga,
                                                   CInt(DataRegistrazione.ToString.Substring(0, 4)))

            'aggiorno le note con la lista documenti pagati
            If Not ModificaNotaRegistrazione(DBdata, DBdataTran, NumRegTestata, DesRigaDefCont) Then
                Throw New Exception("er_ModificaNotaRegistrazione_" & NumRegTestata)
            End If

            'Lego la registrazione al pagamento se necessario se arrivo da li
            If KtestataPag > 0 Then
                ' Only a positive KtestataPag links the header to a payment; 0 skips the link.
                If Not FunzioniScadenziari.LegaRegistrazioneAPagamento(DBdata, DBdataTran, KtestataPag, NumRegTestata) Then
                    Throw New Exception("er_LegaRegistrazioneAPagamento_" & KtestataPag)
                End If
            End If


            Return True
        Catch ex As Exception
            ' Any failure above is logged under this method's code and returned as False, leaving
            ' rows already inserted to the caller's transaction handling.
            Utility.LogRecord(ex, "PegasoWeb_InserisciRegPagAntBon")
            Return False
        End Try
    End Function
End Class
