' Posts double-entry journal registrations into dt_coge_lg for three cases: a single bill, a
' distinta (batch) of bills presented to a bank, and the bank's payment of a distinta. Each method
' loads its source records and a causale chosen by a configuration code, converts the amount to
' company currency, takes MAX(NUMREG)+1 as registration number, writes a header row "T" and then
' "C" rows carrying its key, and finally links the registration back to the source. Writes use the
' caller's DBdata and DBdataTran, and none of the methods commits or rolls back. Any failure is
' thrown, logged and returned as False.
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniDocumenti
Imports PWKernel.FunzioniAnagrafiche

Partial Public Class FunzioniContabilita


    ''' <summary>
    ''' Posts one bill (kEffetto) as a two-row registration. The header row goes on the bill's
    ''' PortafoglioRiba account with the causale sign, and the contra row goes on the customer's
    ''' standard account with the opposite sign. ChiaviScad is a comma-separated list of due-date
    ''' keys, and their invoice numbers feed the registration note. Returns True only when every
    ''' step, including the link back to the bill, succeeds.
    ''' </summary>
    Public Function PegasoWeb_InserisciRegEffetto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                           ByRef DBDataRead As OdbcConnection, ByVal kEffetto As Integer, _
                                           ByVal DataRegistrazione As Integer, ByVal ChiaviScad As String) As Boolean


        ' Every failure below is thrown so the single Catch can log it and return False; rows
        ' already written stay in DBdataTran for the caller to deal with.
        Try

            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim FunzCommerciali As New FunzioniElementi(Login)
            Dim FunzioniScadenziari As New FunzioniScadenziari(Login)
            Dim FunzioniAnagraficheCoge As New FunzioniAnagraficheCoge(Login)
            Dim NumErrore As Integer = 0
            Dim ErrMsg As String = ""

            Dim ObjEffetto As FunzioniScadenziari.Effetto = FunzioniScadenziari.PrelevaEffetto(DBdata, DBdataTran, kEffetto)
            ' A non-positive Chiave is treated as bill not found.
            If ObjEffetto.Chiave <= 0 Then Throw New Exception("er_PrelevaEffetto_" & kEffetto)

            Dim NumDoc As String = ""
            Dim ObjScadenza As New FunzioniScadenziari.Scadenza
            ' The loop variable converts each comma-separated piece to Integer, so an empty or
            ' non-numeric ChiaviScad throws before any row is written, while spaces around a
            ' piece, as in "12, 15", still convert.
            For Each idx As Integer In (ChiaviScad & "").Trim.Split(",")
                ObjScadenza = FunzioniScadenziari.PrelevaScadenza(DBdata, DBdataTran, idx)
                If ObjScadenza.Chiave <= 0 Then Throw New Exception("er_PrelevaScad_" & idx)
                ' Invoice numbers are gathered with a trailing comma each, so A1 and B2 give
                ' "A1,B2,".
                NumDoc = NumDoc & ObjScadenza.NumeroFattura & ","
            Next
            ' Strips the trailing comma so the example becomes "A1,B2", the text later substituted
            ' into the note.
            If (NumDoc & "").Trim.EndsWith(",") Then NumDoc = (NumDoc & "").Trim.TrimEnd(",")

            Dim PARAMDATA As Dictionary(Of String, String) = Utility.GetParameters("Coge", "", True)
            Dim Command As OdbcCommand = Nothing
            Dim HashNazioni As SortedList = Me.FunzioniAnagrafiche.RecuperaHashNazioni(DBDataRead)
            ' The company country is the key used to pick the nation out of HashNazioni below.
            If Login.NazioneAzienda = "" Then Throw New Exception("IMPOSTA login.NAZIONE!")

            ' The causale is picked through the configuration code "CEFF"; a blank Codice means no
            ' usable causale was found.
            Dim CodCausaleDef As String = FunzioniPegasoWeb.RecuperaValoreDefConfConta(DBDataRead, "CEFF")
            Dim causale As FunzioniAnagrafiche.CausaleContabile = Me.FunzioniAnagrafiche.RecuperaCausaleContabile(DBDataRead, CodCausaleDef)
            If (causale.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleContabile_IN")

            Dim ObjNazione As FunzioniAnagrafiche.Nazione = DirectCast(HashNazioni.Item(Login.NazioneAzienda), FunzioniAnagrafiche.Nazione)
            ' The header row uses the causale sign and the contra row the opposite one, so the two
            ' rows offset; if Segno is neither Positivo nor Negativo, the Select changes nothing
            ' and both rows carry the same sign.
            Dim SegnoRegContoEntrata As FunzioniContabilita.SegnoRecord = CType(causale.Segno, FunzioniContabilita.SegnoRecord)
            Dim SegnoRegContoUscita As FunzioniContabilita.SegnoRecord = CType(causale.Segno, FunzioniContabilita.SegnoRecord)
            Select Case SegnoRegContoEntrata
                Case FunzioniContabilita.SegnoRecord.Positivo : SegnoRegContoUscita = FunzioniContabilita.SegnoRecord.Negativo
                Case FunzioniContabilita.SegnoRecord.Negativo : SegnoRegContoUscita = FunzioniContabilita.SegnoRecord.Positivo
            End Select

            Dim RigaScritturaGiornale As Integer = 1
            Dim sqlSommaRiba As String = ""
            ' TotRibaLire is the amount in company currency, rounded to two decimals with halves
            ' away from zero; with matching currencies the rate is 1 and it is just the rounded
            ' Importo.
            Dim TotRibaLire As Decimal = Math.Round(ObjEffetto.Importo, 2, MidpointRounding.AwayFromZero)
            Dim CambioReg As Decimal = 0
            If ObjEffetto.Valuta <> Login.ValutaAzienda Then
                Utility.CambioValuta(DBDataRead, Login.ValutaAzienda, ObjEffetto.Valuta, ObjEffetto.DataDoc, 1, CambioReg)

            Else
                CambioReg = 1
            End If
            ' A zero rate would break the division below, so it aborts the posting instead.
            If CambioReg = 0 Then Throw New Exception("er_CambioReg_Pag_")
            ' Foreign amounts are divided by the rate: Importo 100 at CambioReg 1.1 gives
            ' 90.909... and TotRibaLire 90.91.
            If Login.ValutaAzienda <> ObjEffetto.Valuta Then TotRibaLire = Math.Round(ObjEffetto.Importo / CambioReg, 2, MidpointRounding.AwayFromZero)

            Dim NumeroRegistrazione As Integer = 1
            ' The next registration number is MAX(NUMREG)+1, read inside DBdataTran so that rows
            ' written earlier in the same transaction count; an empty table returns DBNull and the
            ' number stays 1.
            sqlSommaRiba = "Select MAX(NUMREG) FROM dt_coge_lg"
            Command = New OdbcCommand(sqlSommaRiba, DBdata, DBdataTran)
            Dim rs As Object = Command.ExecuteScalar
            If Not rs Is DBNull.Value Then NumeroRegistrazione = Integer.Parse(rs) + 1

            ' The bill's portfolio account is required because the header row is posted on it.
            If (ObjEffetto.PortafoglioRiba & "").Trim = "" Then Throw New Exception("er_ContoEffetto")
            ' ErrMsg is reused here to carry the account description into InserisciRecordGiornale,
            ' not an error text.
            ErrMsg = FunzioniAnagraficheCoge.RecuperaDescrizioneConto(DBDataRead, (ObjEffetto.PortafoglioRiba & "").Trim)

            ' Writes the header row "T" at row 1, with 0 in the slot where contra rows pass the
            ' header key. Its positive return value, kept in NumErrore, serves as the registration
            ' key for every later step.
            NumErrore = InserisciRecordGiornale(DBdata, DBdataTran, SegnoRegContoEntrata, False, NumeroRegistrazione, RigaScritturaGiornale, (causale.Codice & "").Trim, "T", _
                                   ObjEffetto.Nota, ObjEffetto.Valuta, ObjEffetto.Importo, TotRibaLire, CambioReg, ObjEffetto.PortafoglioRiba, _
                                   ObjEffetto.DataDoc, ObjEffetto.NumeroDoc, DataRegistrazione, DataRegistrazione, "", 0, "", "", "", "", "", _
                                    0, 0, 0, 0, "", 0, 0, False, SezRegistrazione.PrimaNota, ErrMsg, 0, (causale.CodContatoreNumProto & "").Trim)
            ' A non-positive result means the header was not written; the following call passes
            ' the key as both KREG and KREGTESTATA, the names its error message gives them.
            If NumErrore <= 0 Then Throw New Exception("er_inserisciRecordGiornale_TESTATA")

            'lego tutte le righe scaturite dalla prima registrazione
            If Not Me.AttribuisciKregTestata(DBdata, DBdataTran, NumErrore, NumErrore) Then Throw New Exception("er_AttribuisciKregTestata_KREG_" & NumErrore & "_KREGTESTATA_" & NumErrore)

            ' Contra rows start at row 2.
            RigaScritturaGiornale = RigaScritturaGiornale + 1
            ' The customer is loaded only for its financial attributes; addresses are not
            ' retrieved.
            Dim an As AnagraficaElementi = FunzCommerciali.PrelevaAnagraficaElementi(DBDataRead, (ObjEffetto.Cliente & "").Trim, ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            If (an.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & (ObjEffetto.Cliente & "").Trim)
            Dim pfin As ParametriFinanziari = an.AttributiFinanziari
            If (pfin.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaPfin_" & an.Codice)

            Dim ContoReg As String = ""

            ' The contra account is the customer's ContoStandard; a blank one aborts the posting
            ' rather than leaving the row without an account.
            If (pfin.ContoStandard & "").Trim <> "" Then ContoReg = pfin.ContoStandard Else Throw New Exception("er_contoelemento_" & an.Codice)

            ErrMsg = FunzioniAnagraficheCoge.RecuperaDescrizioneConto(DBDataRead, (ContoReg & "").Trim)
            ' Contra row "C" with the opposite sign and the same amounts, carrying NumErrore where
            ' the header passed 0, which ties it to the header.
            If InserisciRecordGiornale(DBdata, DBdataTran, SegnoRegContoUscita, False, NumeroRegistrazione, RigaScritturaGiornale, (causale.Codice & "").Trim, "C", _
                                      ObjEffetto.Nota, ObjEffetto.Valuta, ObjEffetto.Importo, TotRibaLire, CambioReg, ContoReg, _
                                      ObjEffetto.DataDoc, ObjEffetto.NumeroDoc, DataRegistrazione, DataRegistrazione, "", 0, "", "", "", "", "", _
                                      0, 0, 0, 0, "", 0, NumErrore, False, SezRegistrazione.PrimaNota, ErrMsg, 0, (causale.CodContatoreNumProto & "").Trim) <= 0 Then Throw New Exception("er_inserisciRecordGiornale_CONTROPARTITA")

            ' The note starts from the causale's default row description and is passed to
            ' PegasoWeb_CostruisciTestoRegistrazione with the invoice list NumDoc and the year
            ' taken from the first four digits of DataRegistrazione.
            Dim descriga As String = causale.DescRigaDefCont
            Me.PegasoWeb_CostruisciTestoRegistrazione(descriga, causale, NumDoc, "", TipoSostituzioneTxtDef.DescRiga, CInt(DataRegistrazione.ToString.Substring(0, 4)))
            If Not Me.ModificaNotaRegistrazione(DBdata, DBdataTran, NumErrore, descriga) Then Throw New Exception("er_ModificaNotaRegistrazione_" & NumErrore)

            ' Stores the registration key against the bill.
            If Not FunzioniScadenziari.LegaRegistrazioneAEffetto(DBdata, DBdataTran, ObjEffetto.Chiave, NumErrore) Then Throw New Exception("er_LegaRegistrazioneAEffetto_" & ObjEffetto.Chiave)

            Return True

        Catch ex As Exception
            'transazione fallita
            Utility.LogRecord(ex, "PegasoWeb_InserisciRegEffetto")

            ' False is the only failure signal to the caller; the exception details go only to the
            ' log.
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Posts a whole distinta as one registration: a header row for ObjDistinta.Totale on the
    ''' bank's riba account, then one contra row per bill in ListaEffetti on that bill's portfolio
    ''' account. AnticipoRiba selects the bank's advance account instead of the ordinary one. The
    ''' bills are used as passed in and are not reloaded; only the distinta is read from DBdata.
    ''' </summary>
    Public Function PegasoWeb_InserisciRegDistinta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                   ByRef DBDataRead As OdbcConnection, ByVal KDistinta As Integer, _
                                                   ByVal DataRegistrazione As Integer, ByVal ListaEffetti As ArrayList, _
                                                   ByVal AnticipoRiba As Boolean) As Boolean

        ' A separate connection opened with Login.DBString is used for the bank lookup; the
        ' Finally block closes it on both success and failure.
        Dim DBSysClone As New OdbcConnection
        Try

            With DBSysClone
                .ConnectionString = Me.Login.DBString
                .Open()
            End With

            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim FunzioniScadenziari As New FunzioniScadenziari(Login)
            Dim FunzioniAnagraficheCoge As New FunzioniAnagraficheCoge(Login)
            Dim NumErrore As Integer = 0
            Dim ErrMsg As String = ""

            ' The first bill supplies the currency and document date used for the header's
            ' exchange rate; an empty list makes Item(0) throw and the method returns False.
            Dim ObjEffetto As FunzioniScadenziari.Effetto = DirectCast(ListaEffetti.Item(0), FunzioniScadenziari.Effetto)
            If ObjEffetto.Chiave <= 0 Then Throw New Exception("er_PrelevaEffetto_" & ListaEffetti.Item(0).chiave)

            Dim ObjDistinta As FunzioniScadenziari.Distinta = FunzioniScadenziari.RecuperaDistinta(DBdata, DBdataTran, KDistinta)
            If ObjDistinta.Chiave <= 0 Then Throw New Exception("er_RecuperaDistinta_" & KDistinta)

            Dim PARAMDATA As Dictionary(Of String, String) = Utility.GetParameters("Coge", "", True)
            Dim Command As OdbcCommand = Nothing
            Dim HashNazioni As SortedList = Me.FunzioniAnagrafiche.RecuperaHashNazioni(DBDataRead)
            If Login.NazioneAzienda = "" Then Throw New Exception("IMPOSTA login.NAZIONE!")

            Dim CodCausaleDef As String = FunzioniPegasoWeb.RecuperaValoreDefConfConta(DBDataRead, "CDIS")
            Dim causale As FunzioniAnagrafiche.CausaleContabile = Me.FunzioniAnagrafiche.RecuperaCausaleContabile(DBDataRead, CodCausaleDef)
            If (causale.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleContabile_DISTINTARIBA")

            Dim ObjNazione As FunzioniAnagrafiche.Nazione = DirectCast(HashNazioni.Item(Login.NazioneAzienda), FunzioniAnagrafiche.Nazione)
            ' Unlike the single-bill posting, signs here are fixed: the header is positive and the
            ' contra rows negative, and the Select below keeps that pairing.
            Dim SegnoRegContoEntrata As FunzioniContabilita.SegnoRecord = FunzioniContabilita.SegnoRecord.Positivo
            Dim SegnoRegContoUscita As FunzioniContabilita.SegnoRecord = FunzioniContabilita.SegnoRecord.Negativo
            Select Case SegnoRegContoEntrata
                Case FunzioniContabilita.SegnoRecord.Positivo : SegnoRegContoUscita = FunzioniContabilita.SegnoRecord.Negativo
                Case FunzioniContabilita.SegnoRecord.Negativo : SegnoRegContoUscita = FunzioniContabilita.SegnoRecord.Positivo
            End Select

            Dim RigaScritturaGiornale As Integer = 1
            Dim sqlSommaRiba As String = ""
            ' The header amount is the distinta total, converted with the rate for the first
            ' bill's currency.
            Dim TotRibaLire As Decimal = Math.Round(ObjDistinta.Totale, 2, MidpointRounding.AwayFromZero)
            Dim CambioReg As Decimal = 0
            If ObjEffetto.Valuta <> Login.ValutaAzienda Then Utility.CambioValuta(DBDataRead, Login.ValutaAzienda, ObjEffetto.Valuta, ObjEffetto.DataDoc, 1, CambioReg) Else CambioReg = 1

            If CambioReg = 0 Then Throw New Exception("er_CambioReg_Pag_")
            If Login.ValutaAzienda <> ObjEffetto.Valuta Then TotRibaLire = Math.Round(ObjDistinta.Totale / CambioReg, 2, MidpointRounding.AwayFromZero)

            ' The bank is found by the distinta's current account through the clone connection; a
            ' blank CodiceBanca means it was not found.
            Dim BancaAzienda As FunzioniPegasoWeb.StrutturaBancaAzienda = FunzioniPegasoWeb.RecuperaBancaAzienda(DBSysClone, ObjDistinta.ContoCorrente, True)
            If (BancaAzienda.CodiceBanca & "").Trim = "" Then Throw New Exception("er_RecuperaBancaAzienda_" & ObjDistinta.ContoCorrente)


            Dim ContoRibaAnticipo As String = ""
            ' Advance distintas post on ContoRibaAnticipi and ordinary ones on ContoRiba;
            ' whichever is chosen must not be blank.
            If AnticipoRiba Then
                ContoRibaAnticipo = BancaAzienda.ContoRibaAnticipi
            Else
                ContoRibaAnticipo = BancaAzienda.ContoRiba
            End If

            If (ContoRibaAnticipo & "").Trim = "" Then Throw New Exception("er_CONTORIBA")

            Dim NumeroRegistrazione As Integer = 1

            sqlSommaRiba = "Select MAX(NUMREG) FROM dt_coge_lg"
            Command = New OdbcCommand(sqlSommaRiba, DBdata, DBdataTran)
            Dim rs As Object = Command.ExecuteScalar
            If Not rs Is DBNull.Value Then NumeroRegistrazione = Integer.Parse(rs) + 1

            ErrMsg = FunzioniAnagraficheCoge.RecuperaDescrizioneConto(DBDataRead, (ContoRibaAnticipo & "").Trim)
            ' The header uses the distinta description and date, and its document number is "Dist.
            ' Num." followed by the distinta key.
            NumErrore = InserisciRecordGiornale(DBdata, DBdataTran, SegnoRegContoEntrata, False, NumeroRegistrazione, RigaScritturaGiornale, (causale.Codice & "").Trim, "T", _
                                   ObjDistinta.Descrizione, ObjEffetto.Valuta, ObjDistinta.Totale, TotRibaLire, CambioReg, ContoRibaAnticipo, _
                                   ObjDistinta.Data, "Dist. Num." & ObjDistinta.Chiave, DataRegistrazione, DataRegistrazione, "", 0, "", "", "", "", "", _
                                    0, 0, 0, 0, "", 0, 0, False, SezRegistrazione.PrimaNota, ErrMsg, 0, (causale.CodContatoreNumProto & "").Trim)

            If NumErrore <= 0 Then Throw New Exception("er_inserisciRecordGiornale_TESTATA")

            'lego tutte le righe scaturite dalla prima registrazione
            If Not Me.AttribuisciKregTestata(DBdata, DBdataTran, NumErrore, NumErrore) Then Throw New Exception("er_AttribuisciKregTestata_KREG_" & NumErrore & "_KREGTESTATA_" & NumErrore)

            RigaScritturaGiornale = RigaScritturaGiornale + 1

            ' Each bill gets its own rate and rounded company-currency amount, so bills in
            ' different currencies are converted separately; a zero rate on any bill aborts the
            ' whole posting.
            For Each effetto As FunzioniScadenziari.Effetto In ListaEffetti
                TotRibaLire = Math.Round(effetto.Importo, 2, MidpointRounding.AwayFromZero)
                CambioReg = 0
                If effetto.Valuta <> Login.ValutaAzienda Then Utility.CambioValuta(DBDataRead, Login.ValutaAzienda, effetto.Valuta, effetto.DataDoc, 1, CambioReg) Else CambioReg = 1
                If CambioReg = 0 Then Throw New Exception("er_CambioReg_Pag_")
                If Login.ValutaAzienda <> effetto.Valuta Then TotRibaLire = Math.Round(effetto.Importo / CambioReg, 2, MidpointRounding.AwayFromZero)

                ErrMsg = FunzioniAnagraficheCoge.RecuperaDescrizioneConto(DBDataRead, (effetto.PortafoglioRiba & "").Trim)
                ' Each contra row is posted on the bill's PortafoglioRiba with the bill's own
                ' amount and number, and is linked to the header by NumErrore.
                If InserisciRecordGiornale(DBdata, DBdataTran, SegnoRegContoUscita, False, NumeroRegistrazione, RigaScritturaGiornale, (causale.Codice & "").Trim, "C", _
                                          ObjDistinta.Descrizione, effetto.Valuta, effetto.Importo, TotRibaLire, CambioReg, effetto.PortafoglioRiba, _
                                          ObjDistinta.Data, effetto.NumeroDoc, DataRegistrazione, DataRegistrazione, "", 0, "", "", "", "", "", _
                                          0, 0, 0, 0, "", 0, NumErrore, False, SezRegistrazione.PrimaNota, ErrMsg, 0, (causale.CodContatoreNumProto & "").Trim) <= 0 Then Throw New Exception("er_inserisciRecordGiornale_CONTROPARTITA")

                ' Rows are numbered in list order, so three bills give contra rows 2, 3 and 4.
                RigaScritturaGiornale = RigaScritturaGiornale + 1
            Next

            ' Stores the registration key against the distinta once all rows are written.
            If Not FunzioniScadenziari.LegaRegistrazioneADistinta(DBdata, DBdataTran, ObjDistinta.Chiave, NumErrore) Then Throw New Exception("er_LegaRegistrazioneAEffetto_" & ObjDistinta.Chiave)


            Return True

        Catch ex As Exception
            'transazione fallita
            Utility.LogRecord(ex, "PegasoWeb_InserisciRegDistinta")

            Return False

        Finally
            'chiudo connessione clone
            If DBSysClone.State <> ConnectionState.Closed Then DBSysClone.Close()

        End Try

    End Function

    ''' <summary>
    ''' Posts the bank's credit for a distinta: a positive header row for ImportoPag on the bank's
    ''' credit account and one negative contra row on the bank's riba account. BancaAppoggio selects
    ''' the bank through the caller's DBSys connection, and ObjDistinta.AnticipoRiba decides which
    ''' pair of accounts is used. KtestataPag, when positive, is linked to the new registration.
    ''' </summary>
    Public Function PegasoWeb_InserisciRegPagScadDistinta(ByRef DBSys As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                               ByRef DBDataRead As OdbcConnection, ByVal DataDoc As Integer, _
                                              ByVal DataRegistrazione As Integer, ByVal NumDoc As String, _
                                              ByVal Valuta As String, ByVal ImportoPag As Decimal, _
                                              ByVal BancaAppoggio As String, _
                                              ByVal KtestataPag As Integer, _
                                              ByVal NumEffetto As String, _
                                              ByVal ObjDistinta As FunzioniScadenziari.Distinta) As Boolean
        Try

            Dim NumErrore As Integer = 0
            Dim ErrMsg As String = ""
            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim FunzioniScadenziari As New FunzioniScadenziari(Login)
            Dim FunzioniAnagraficheCoge As New FunzioniAnagraficheCoge(Login)
            Dim PARAMDATA As Dictionary(Of String, String) = Utility.GetParameters("Coge", "", True)
            Dim Command As OdbcCommand = Nothing
            Dim HashNazioni As SortedList = Me.FunzioniAnagrafiche.RecuperaHashNazioni(DBDataRead)

            Dim BancaAzienda As FunzioniPegasoWeb.StrutturaBancaAzienda = FunzioniPegasoWeb.RecuperaBancaAzienda(DBSys, BancaAppoggio, True)
            If (BancaAzienda.CodiceBanca & "").Trim = "" Then Throw New Exception("er_RecuperaBancaAzienda_" & BancaAppoggio)

            If Login.NazioneAzienda = "" Then Throw New Exception("IMPOSTA login.NAZIONE!")

            ' The causale comes from the "PD" configuration code.
            Dim CodCausaleDef As String = FunzioniPegasoWeb.RecuperaValoreDefConfConta(DBDataRead, "PD")
            Dim causale As FunzioniAnagrafiche.CausaleContabile = Me.FunzioniAnagrafiche.RecuperaCausaleContabile(DBDataRead, CodCausaleDef)
            If (causale.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleContabile_PAGDISTINTARIBA")

            ' When the causale has a NumDocDef, the contra row's document number is that default
            ' filled in with the distinta key; otherwise NumEffetto is used as is.
            Dim NumDocContropartita As String = (causale.NumDocDef & "").Trim
            If (causale.NumDocDef & "").Trim <> "" Then PegasoWeb_CostruisciTestoRegistrazione(NumDocContropartita, causale, CStr(ObjDistinta.Chiave), "", TipoSostituzioneTxtDef.NumDoc, CInt(DataRegistrazione.ToString.Substring(0, 4))) Else NumDocContropartita = NumEffetto

            Dim ObjNazione As FunzioniAnagrafiche.Nazione = DirectCast(HashNazioni.Item(Login.NazioneAzienda), FunzioniAnagrafiche.Nazione)
            ' Signs are fixed: the header is positive and the contra row negative.
            Dim SegnoRegContoEntrata As FunzioniContabilita.SegnoRecord = FunzioniContabilita.SegnoRecord.Positivo
            Dim SegnoRegContoUscita As FunzioniContabilita.SegnoRecord = FunzioniContabilita.SegnoRecord.Negativo

            Dim RigaScritturaGiornale As Integer = 1
            Dim sqlSommaRiba As String = ""
            Dim TotRibaLire As Decimal = Math.Round(ImportoPag, 2, MidpointRounding.AwayFromZero)
            Dim CambioReg As Decimal = 0
            ' Same conversion as the other postings: a rate is looked up only for a foreign
            ' Valuta, a zero rate aborts, and ImportoPag is divided by the rate and rounded to two
            ' decimals.
            If Valuta <> Login.ValutaAzienda Then Me.Utility.CambioValuta(DBDataRead, Login.ValutaAzienda, Valuta, DataDoc, 1, CambioReg) Else CambioReg = 1
            If CambioReg = 0 Then Throw New Exception("er_CambioReg_Pag_")
            If Login.ValutaAzienda <> Valuta Then TotRibaLire = Math.Round(ImportoPag / CambioReg, 2, MidpointRounding.AwayFromZero)


            Dim NumeroRegistrazione As Integer = 1
            sqlSommaRiba = "Select MAX(NUMREG) FROM dt_coge_lg"
            Command = New OdbcCommand(sqlSommaRiba, DBdata, DBdataTran)
            Dim rs As Object = Command.ExecuteScalar
            If Not rs Is DBNull.Value Then NumeroRegistrazione = Integer.Parse(rs) + 1

            ' The credit account is the bank's advance or ordinary credit account, falling back to
            ' the bank's ContoCoge when that one is blank; the posting stops only when the
            ' fallback is blank too.
            Dim ContoAccreditoRiba As String = ""
            If ObjDistinta.AnticipoRiba Then
                ContoAccreditoRiba = BancaAzienda.ContoAccreditoRibaAnticipi
                If (ContoAccreditoRiba & "").Trim = "" Then ContoAccreditoRiba = BancaAzienda.ContoCoge
            Else
                ContoAccreditoRiba = BancaAzienda.ContoAccreditoRiba
                If (ContoAccreditoRiba & "").Trim = "" Then ContoAccreditoRiba = BancaAzienda.ContoCoge
            End If
            If (ContoAccreditoRiba & "").Trim = "" Then Throw New Exception("er_ContoAccRiba")

            ErrMsg = FunzioniAnagraficheCoge.RecuperaDescrizioneConto(DBDataRead, (ContoAccreditoRiba & "").Trim)
            ' Header row "T" carries an empty description with the caller's NumDoc and DataDoc;
            ' its positive return value becomes the registration key.
            NumErrore = InserisciRecordGiornale(DBdata, DBdataTran, SegnoRegContoEntrata, False, NumeroRegistrazione, RigaScritturaGiornale, (causale.Codice & "").Trim, "T", _
                                   "", Valuta, ImportoPag, TotRibaLire, CambioReg, ContoAccreditoRiba, _
                                   DataDoc, NumDoc, DataRegistrazione, DataRegistrazione, "", 0, "", "", "", "", "", _
                                   0, 0, 0, 0, "", 0, 0, False, SezRegistrazione.PrimaNota, ErrMsg, 0, (causale.CodContatoreNumProto & "").Trim)
            If NumErrore <= 0 Then Throw New Exception("er_inserisciRecordGiornale_TESTATA")

            'lego tutte le righe scaturite dalla prima registrazione
            If Not Me.AttribuisciKregTestata(DBdata, DBdataTran, NumErrore, NumErrore) Then Throw New Exception("er_AttribuisciKregTestata_KREG_" & NumErrore & "_KREGTESTATA_" & NumErrore)

            Dim ContoRiba As String = ""
            ' The contra account follows the same AnticipoRiba choice between ContoRibaAnticipi
            ' and ContoRiba that PegasoWeb_InserisciRegDistinta makes.
            If ObjDistinta.AnticipoRiba Then
                ContoRiba = BancaAzienda.ContoRibaAnticipi
            Else
                ContoRiba = BancaAzienda.ContoRiba
            End If
            If (ContoRiba & "").Trim = "" Then Throw New Exception("er_ContoRiba")

            ErrMsg = FunzioniAnagraficheCoge.RecuperaDescrizioneConto(DBDataRead, (ContoRiba & "").Trim)
            RigaScritturaGiornale = RigaScritturaGiornale + 1
            If InserisciRecordGiornale(DBdata, DBdataTran, SegnoRegContoUscita, False, NumeroRegistrazione, RigaScritturaGiornale, (causale.Codice & "").Trim, "C", _
                                      "", Valuta, ImportoPag, TotRibaLire, CambioReg, ContoRiba, _
                                      DataDoc, NumDocContropartita, DataRegistrazione, DataRegistrazione, "", 0, _
                                      "", "", "", "", "", _
                                      0, 0, 0, 0, "", _
                                      0, NumErrore, False, SezRegistrazione.PrimaNota, ErrMsg, 0, (causale.CodContatoreNumProto & "").Trim) <= 0 Then Throw New Exception("er_inserisciRecordGiornale_CONTROPARTITA")


            ' The note is the causale's default row description when set, otherwise the distinta
            ' description; it is then passed to PegasoWeb_CostruisciTestoRegistrazione with the
            ' distinta key and the year from DataRegistrazione.
            Dim NotaReg As String = ObjDistinta.Descrizione
            If (causale.DescRigaDefCont & "").Trim <> "" Then NotaReg = causale.DescRigaDefCont

            PegasoWeb_CostruisciTestoRegistrazione(NotaReg, causale, CStr(ObjDistinta.Chiave), "", TipoSostituzioneTxtDef.DescRiga, CInt(DataRegistrazione.ToString.Substring(0, 4)))

            If Not ModificaNotaRegistrazione(DBdata, DBdataTran, NumErrore, NotaReg) Then Throw New Exception("er_ModificaNotaRegistrazione_" & NumErrore)

            ' A KtestataPag of 0 or less skips the payment link, and the registration is still
            ' kept.
            If KtestataPag > 0 Then
                If Not FunzioniScadenziari.LegaRegistrazioneAPagamento(DBdata, DBdataTran, KtestataPag, NumErrore) Then Throw New Exception("er_LegaRegistrazioneAPagamento_" & KtestataPag)
            End If

            Return True

        Catch ex As Exception
            'transazione fallita
            Utility.LogRecord(ex, "PegasoWeb_InserisciRegPagScadDistinta")

            Return False

        End Try

    End Function

End Class
