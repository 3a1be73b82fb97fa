' Posts the double-entry journal registrations for an advance on bank transfers, in two forms: one
' reverses the advance when the due item goes unpaid, the other recalls the advance. Both methods
' follow the same path inside the caller's transaction on DBdata. They validate the chart data,
' reserve a protocol number, and take the next registration number from MAX(NUMREG) of dt_coge_lg.
' They then write a header row on the customer's standard account, one row for the advanced amount
' and, for a partial advance, a row for the rest. Finally they persist the protocol counter or
' free text, and return the header id or -1.
Partial Public Class FunzioniContabilita

#Region "PegasoWeb"

#Region "Anticipo Bonifici"

    ''' <summary>
    ''' Builds the unpaid-item registration for an advanced due item ObjScad: the header on the
    ''' holder's standard account carries the full due amount, and counterpart rows on the advance
    ''' accounts carry the opposite sign. Every failed lookup or insert throws a coded message, and
    ''' the Catch turns it into -1. This method neither commits nor rolls back DBdataTran, so rows
    ''' written before a failure stay in the caller's transaction.
    ''' </summary>
    Function PegasoWeb_InserisciRegInsolutoDaAntBon(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBDataRead As Odbc.OdbcConnection, ByVal DataRegistrazione As Integer, ByVal ObjAntBon As FunzioniScadenziari.AnticipoBonificoBanca, ByVal ObjScad As FunzioniScadenziari.Scadenza, ByVal ObjBancaApp As FunzioniPegasoWeb.StrutturaBancaAzienda, ByVal Cambio As Decimal, ByVal CausaleCont As String) As Integer

        Try
            Dim NumRegistrConto As Integer = 0

            Dim FunzionePegasoWeb As New FunzioniPegasoWeb(Login)
            Dim FunzioniContabilitaAnagrafiche As New FunzioniAnagraficheCoge(Login)
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim FunzioniScadenziari As New FunzioniScadenziari(Login)

            Dim Comando As Odbc.OdbcCommand = Nothing

            ' The company nation is required because its currency code is the fallback when the
            ' due item has none; CInt here throws on a non-numeric code, which also ends in -1.
            If Login.NazioneAzienda = "" Then
                Throw New Exception("IMPOSTA login.NAZIONE!")
            End If
            Dim ObjNazione As FunzioniAnagrafiche.Nazione = FunzioniAnagrafiche.RecuperaNazione(DBDataRead, CInt(Login.NazioneAzienda))

            ' A blank Codice on the returned causal is how a missing accounting causal is
            ' detected, and the same test is used for the sales causal and the holder below.
            Dim ObjCauCont As FunzioniAnagrafiche.CausaleContabile = FunzioniAnagrafiche.RecuperaCausaleContabile(DBDataRead, CausaleCont)
            If (If(ObjCauCont.Codice, "")).Trim = "" Then
                Throw New Exception("er_RecuperaCausaleContabile_" & CausaleCont)
            End If

            Dim ObjCauVend As FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBDataRead, ObjScad.Causale)
            If (If(ObjCauVend.Codice, "")).Trim = "" Then
                Throw New Exception("er_RecuperaCausaleVendita_" & ObjScad.Causale)
            End If

            Dim ArrayTotaliIVAPerAliquota As ArrayList = Nothing
            Dim NumProtocollo As String = ""
            ' With an automatic counter the number is computed before any row is written, so every
            ' row carries it; the counter itself is only advanced after all rows succeed.
            If ObjCauCont.TipoContNumProto = FunzioniAnagrafiche.TipoContatore.Automatico Then
                NumProtocollo = CalcolaNumProtocollo(DBdata, DBdataTran, ObjCauCont, CStr(DataRegistrazione), "", 0, "", True, False, ArrayTotaliIVAPerAliquota, "")
            End If

            'Iresoluto
            Dim SegnoCauContIres As FunzioniContabilita.SegnoRecord = CType(ObjCauCont.Segno, SegnoRecord)
            Dim SegnoCauContIresRich As FunzioniContabilita.SegnoRecord = CType(ObjCauCont.Segno, SegnoRecord)
            ' A credit note reverses the causal's sign for the header, e.g. a Positivo causal
            ' gives a Negativo header; the counterpart sign is then always the opposite of the
            ' header's, so the registration balances.
            If ObjCauVend.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                Select Case SegnoCauContIres
                    Case SegnoRecord.Positivo : SegnoCauContIres = FunzioniContabilita.SegnoRecord.Negativo
                    Case SegnoRecord.Negativo : SegnoCauContIres = FunzioniContabilita.SegnoRecord.Positivo
                End Select
            End If
            Select Case SegnoCauContIres
                Case SegnoRecord.Positivo : SegnoCauContIresRich = FunzioniContabilita.SegnoRecord.Negativo
                Case SegnoRecord.Negativo : SegnoCauContIresRich = FunzioniContabilita.SegnoRecord.Positivo
            End Select

            '--- Inserimento della riga di storno dell'anticipo
            Dim I As Integer = 1 ' Numero della Riga

            Dim SQL As String = ""
            Dim Valuta As String = ""
            Dim DescContoRicCliFor As String = ""

            Dim Txt As String
            ' Every row of the registration shares this description, built from the invoice number
            ' of the due item.
            Txt = "INS. FT. " & ObjScad.NumeroFattura & ""

            ' The currency comes from the due item, otherwise from the company nation; with
            ' neither, nothing can be posted.
            If (If(ObjScad.Valuta, "")).Trim <> "" Then
                Valuta = ObjScad.Valuta
            ElseIf (If(ObjNazione.CodiceValuta, "")).Trim <> "" Then
                Valuta = ObjNazione.CodiceValuta
            Else
                Throw New Exception("er_Valuta")
            End If

            ' The amount is made positive because the direction is carried only by SegnoRecord.
            Dim ImportoEuro As Decimal = Math.Abs(ObjScad.Importo)
            Dim ImportoValuta As Decimal = 0
            ' The foreign amount is the company-currency amount divided by Cambio, rounded half
            ' away from zero to 2 decimals, e.g. 1000 / 1.1 gives 909.09. A zero Cambio raises
            ' DivideByZeroException here and yields -1.
            If Login.ValutaAzienda <> Valuta Then
                ImportoValuta = System.Math.Round(ImportoEuro / Cambio, 2, MidpointRounding.AwayFromZero)
            Else
                ImportoValuta = ImportoEuro
            End If

            ' Keeps the full due amount, because ImportoEuro is reused below for the advanced part
            ' and the remainder is computed from this copy.
            Dim ImportoCostoEuro As Decimal = ImportoEuro

            Dim ImportoCostoCambioValuta As Decimal = ImportoValuta

            Dim idTestataEsistente As Integer = 1   'kreg

            '//// Inserimento della testata della registrazione
            '--- query che mi preleva l'ultimo numero di registrazione presente nel giornale contabile
            '--- in modo da poterlo aumentare e generare il codice della prima nota
            SQL = "Select MAX(NUMREG) FROM dt_coge_lg"
            Comando = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
            Dim oResult As Object = Comando.ExecuteScalar()
            ' The new registration id is one more than the highest NUMREG, or 1 when the journal
            ' is empty (MAX returns NULL); it is read through DBdata inside the transaction so it
            ' sees rows already written in it.
            If oResult Is DBNull.Value = False Then idTestataEsistente = CInt(Integer.Parse(CStr(oResult)) + 1)

            Dim ObjElemInd As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, ObjScad.Intestatario, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            If (If(ObjElemInd.Codice, "")).Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & ObjScad.Intestatario)
            End If
            ' The holder must have financial attributes with a positive code and a non-blank
            ' standard account, since that account receives the header row.
            If ObjElemInd.AttributiFinanziari.Codice <= 0 OrElse (ObjElemInd.AttributiFinanziari.Codice > 0 AndAlso (If(ObjElemInd.AttributiFinanziari.ContoStandard, "")).Trim = "") Then
                Throw New Exception("er_Contoelemento_" & ObjScad.Intestatario)
            End If

            DescContoRicCliFor = FunzioniContabilitaAnagrafiche.RecuperaDescrizioneConto(DBDataRead, (If(ObjElemInd.AttributiFinanziari.ContoStandard, "")).Trim)
            ' Row 1 is the header (type "T") on the holder's account for the whole due amount; the
            ' return value is the registration key that links the later rows, and 0 or less means
            ' the insert failed.
            NumRegistrConto = InserisciRecordGiornale(DBdata, DBdataTran, SegnoCauContIres, False, idTestataEsistente, I, (If(ObjCauCont.Codice, "")).Trim, "T", Txt, Valuta, ImportoEuro, ImportoValuta, Cambio, (If(ObjElemInd.AttributiFinanziari.ContoStandard, "")).Trim, DataRegistrazione, ObjScad.NumeroFattura, DataRegistrazione, DataRegistrazione, "", 0, NumProtocollo, "", "", "", "", 0, 0, 0, 0, "", 0, 0, False, FunzioniContabilita.SezRegistrazione.PrimaNota, DescContoRicCliFor, 0, (If(ObjCauCont.CodContatoreNumProto, "")).Trim)
            If NumRegistrConto <= 0 Then
                Throw New Exception("er_inserisciRecordGiornale_TESTATA")
            End If
            ' The header's own key is recorded as its header key, so the header references itself
            ' like its counterpart rows reference it.
            If Not AttribuisciKregTestata(DBdata, DBdataTran, NumRegistrConto, NumRegistrConto) Then
                Throw New Exception("er_AttribuisciKregTestata_KREG_" & CStr(NumRegistrConto) & "_KREGTESTATA_" & CStr(NumRegistrConto))
            End If

            ' Row numbers go 1 for the header, 2 for the advance row and 3 for the optional
            ' remainder row.
            I += 1
            'Inserimento dell'attività riferita al cliente
            DescContoRicCliFor = FunzioniContabilitaAnagrafiche.RecuperaDescrizioneConto(DBDataRead, (If(ObjAntBon.ContoAnt, "")).Trim)
            ' The advance row uses the bank advance's own amount, not the due amount, e.g. a 1000
            ' due item advanced at 80% gives 800 here.
            ImportoEuro = Math.Round(ObjAntBon.Importo, 2, MidpointRounding.AwayFromZero)
            ImportoValuta = ImportoEuro
            ' The conversion is decided on the advance's currency, while the row is still posted
            ' with the Valuta chosen for the due item.
            If Login.ValutaAzienda <> ObjAntBon.Valuta Then
                ImportoValuta = Math.Round(ObjAntBon.Importo / Cambio, 2, MidpointRounding.AwayFromZero)
            End If

            ' Counterpart rows (type "C") pass NumRegistrConto where the header call passed 0,
            ' tying them to the header.
            If InserisciRecordGiornale(DBdata, DBdataTran, SegnoCauContIresRich, False, idTestataEsistente, I, (If(ObjCauCont.Codice, "")).Trim, "C", Txt, Valuta, ImportoEuro, ImportoValuta, Cambio, (If(ObjAntBon.ContoAnt, "")).Trim, DataRegistrazione, ObjScad.NumeroFattura, DataRegistrazione, DataRegistrazione, "", 0, NumProtocollo, "", "", "", "", 0, 0, 0, 0, "", 0, NumRegistrConto, False, FunzioniContabilita.SezRegistrazione.PrimaNota, DescContoRicCliFor, 0, (If(ObjCauCont.CodContatoreNumProto, "")).Trim) <= 0 Then
                Throw New Exception("er_inserisciRecordGiornale_CONTROPARTITA")
            End If
            I += 1

            ' For a partial advance the transit account takes only the part not advanced: with
            ' 1000 due and 800 advanced, 200 goes here, so rows 2 and 3 together equal the header.
            ' At exactly 100 this row is skipped.
            If ObjAntBon.PercAnt <> 100 Then
                'Se l'anticipo è parziale il contro transit ono è il totale della Scadenza ma solo la parte non anticipata
                Dim ImportoAperto As Decimal = Math.Round(ImportoCostoEuro - ImportoEuro, 2, MidpointRounding.AwayFromZero)
                If Login.ValutaAzienda <> ObjAntBon.Valuta Then
                    ImportoValuta = Math.Round(ImportoAperto / Cambio, 2, MidpointRounding.AwayFromZero)
                Else
                    ImportoValuta = ImportoAperto
                End If

                DescContoRicCliFor = FunzioniContabilitaAnagrafiche.RecuperaDescrizioneConto(DBDataRead, (If(ObjAntBon.ContoTransAnt, "")).Trim)
                ' Posted with the same counterpart sign as row 2, so both offset the header.
                If InserisciRecordGiornale(DBdata, DBdataTran, SegnoCauContIresRich, False, idTestataEsistente, I, (If(ObjCauCont.Codice, "")).Trim, "C", Txt, Valuta, ImportoAperto, ImportoValuta, Cambio, (If(ObjAntBon.ContoTransAnt, "")).Trim, DataRegistrazione, ObjScad.NumeroFattura, DataRegistrazione, DataRegistrazione, "", 0, NumProtocollo, "", "", "", "", 0, 0, 0, 0, "", 0, NumRegistrConto, False, FunzioniContabilita.SezRegistrazione.PrimaNota, DescContoRicCliFor, 0, (If(ObjCauCont.CodContatoreNumProto, "")).Trim) <= 0 Then
                    Throw New Exception("er_inserisciRecordGiornale_CONTROPARTITA_CONTOTRANS")
                End If
            End If

            'CONTATORE DI SISTEMA
            If ObjCauCont.TipoContNumProto = FunzioniAnagrafiche.TipoContatore.Automatico Then
                ' After all rows are in, the automatic counter is saved with the number used, so a
                ' failed registration does not consume a protocol number.
                If Not SettaContatoreProtocollo(DBdata, DBdataTran, ObjCauCont.CodContatoreNumProto, NumProtocollo, CStr(DataRegistrazione)) Then Throw New Exception("er_SettaContatoreNumDoc_" & ObjCauCont.CodContatoreNumProto)
            Else
                'testo libero
                PegasoWeb_CostruisciTestoRegistrazione(NumProtocollo, ObjCauCont, ObjScad.NumeroFattura, (If(ObjElemInd.RagioneSociale, "")).Trim, TipoSostituzioneTxtDef.Protocollo, CInt(DataRegistrazione.ToString.Substring(0, 4)))
                ' For a non-automatic counter the protocol text is built from the causal, invoice
                ' number, holder name and the first four digits of DataRegistrazione as the year,
                ' then written onto the header identified by NumRegistrConto.
                If Not ModificaNumProtoTestata(DBdata, DBdataTran, NumRegistrConto, NumProtocollo, (If(ObjCauCont.CodContatoreNumProto, "")).Trim) Then
                    Throw New Exception("er_ModificaNumProtoTestata_" & CStr(NumRegistrConto))
                End If
            End If

            ' Success returns the header registration key, always greater than 0.
            Return NumRegistrConto

        Catch ex As Exception
            ' Every exception is logged under this method's name and reported as -1, so callers
            ' must test for a value of 0 or less.
            Utility.LogRecord(ex, "PegasoWeb_InserisciRegInsolutoDaAntBon")
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Builds the recall registration for a bank advance; the steps and row layout match the
    ''' unpaid-item method. The header takes the accounting causal's sign without any credit-note
    ''' reversal, so no sales causal is looked up. Failures are logged and give -1 without touching
    ''' the transaction's outcome.
    ''' </summary>
    Function PegasoWeb_InserisciRegRichiamoAntBon(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBDataRead As Odbc.OdbcConnection, ByVal DataRegistrazione As Integer, ByVal ObjAntBon As FunzioniScadenziari.AnticipoBonificoBanca, ByVal ObjScad As FunzioniScadenziari.Scadenza, ByVal ObjBancaApp As FunzioniPegasoWeb.StrutturaBancaAzienda, ByVal Cambio As Decimal, ByVal CausaleCont As String) As Integer

        Try
            Dim NumRegistrConto As Integer = 0
            Dim FunzionePegasoWeb As New FunzioniPegasoWeb(Login)
            Dim FunzioniContabilitaAnagrafiche As New FunzioniAnagraficheCoge(Login)
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim FunzioniScadenziari As New FunzioniScadenziari(Login)

            Dim Comando As Odbc.OdbcCommand = Nothing

            If Login.NazioneAzienda = "" Then
                Throw New Exception("IMPOSTA login.NAZIONE!")
            End If
            Dim ObjNazione As FunzioniAnagrafiche.Nazione = FunzioniAnagrafiche.RecuperaNazione(DBDataRead, CInt(Login.NazioneAzienda))

            Dim ObjCauCont As FunzioniAnagrafiche.CausaleContabile = FunzioniAnagrafiche.RecuperaCausaleContabile(DBDataRead, CausaleCont)
            If (If(ObjCauCont.Codice, "")).Trim = "" Then
                Throw New Exception("er_RecuperaCausaleContabile_" & CausaleCont)
            End If

            Dim ArrayTotaliIVAPerAliquota As ArrayList = Nothing
            Dim NumProtocollo As String = ""
            If ObjCauCont.TipoContNumProto = FunzioniAnagrafiche.TipoContatore.Automatico Then
                NumProtocollo = CalcolaNumProtocollo(DBdata, DBdataTran, ObjCauCont, CStr(DataRegistrazione), "", 0, "", True, False, ArrayTotaliIVAPerAliquota, "")
            End If

            ' The header keeps the causal's sign and the advance rows take the opposite one, e.g.
            ' Positivo gives Negativo counterparts.
            Dim SegnoCauContRich As FunzioniContabilita.SegnoRecord = CType(ObjCauCont.Segno, SegnoRecord)
            Dim SegnoCauContAnt As FunzioniContabilita.SegnoRecord = CType(ObjCauCont.Segno, SegnoRecord)
            Select Case SegnoCauContRich
                Case SegnoRecord.Positivo : SegnoCauContAnt = FunzioniContabilita.SegnoRecord.Negativo
                Case SegnoRecord.Negativo : SegnoCauContAnt = FunzioniContabilita.SegnoRecord.Positivo
            End Select


            '--- Inserimento della riga di storno dell'anticipo
            Dim I As Integer = 1 ' Numero della Riga

            Dim SQL As String = ""
            Dim Valuta As String = ""
            Dim DescContoRicCliFor As String = ""

            Dim Txt As String
            ' The row description here names the advance's document number instead of the invoice.
            Txt = "Rich. Ant. Bon. " & ObjAntBon.NumDoc

            If (If(ObjScad.Valuta, "")).Trim <> "" Then
                Valuta = ObjScad.Valuta
            ElseIf (If(ObjNazione.CodiceValuta, "")).Trim <> "" Then
                Valuta = ObjNazione.CodiceValuta
            Else
                Throw New Exception("er_Valuta")
            End If

            ' Same amounts as the unpaid case: the absolute due amount, converted by Cambio when
            ' the due item's currency differs from the company's.
            Dim ImportoEuro As Decimal = Math.Abs(ObjScad.Importo)
            Dim ImportoValuta As Decimal = 0
            If Login.ValutaAzienda <> Valuta Then
                ImportoValuta = System.Math.Round(ImportoEuro / Cambio, 2, MidpointRounding.AwayFromZero)
            Else
                ImportoValuta = ImportoEuro
            End If

            Dim ImportoCostoEuro As Decimal = ImportoEuro
            Dim ImportoCostoCambioValuta As Decimal = ImportoValuta

            Dim idTestataEsistente As Integer = 1   'kreg

            '//// Inserimento della testata della registrazione
            '--- query che mi preleva l'ultimo numero di registrazione presente nel giornale contabile
            '--- in modo da poterlo aumentare e generare il codice della prima nota
            SQL = "Select MAX(NUMREG) FROM dt_coge_lg"
            Comando = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
            Dim oResult As Object = Comando.ExecuteScalar()
            ' Next id is MAX(NUMREG) + 1, or 1 when dt_coge_lg has no rows.
            If oResult Is DBNull.Value = False Then idTestataEsistente = CInt(Integer.Parse(CStr(oResult)) + 1)

            Dim ObjElemInd As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, ObjScad.Intestatario, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            If (If(ObjElemInd.Codice, "")).Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & ObjScad.Intestatario)
            End If
            If ObjElemInd.AttributiFinanziari.Codice <= 0 OrElse (ObjElemInd.AttributiFinanziari.Codice > 0 AndAlso (If(ObjElemInd.AttributiFinanziari.ContoStandard, "")).Trim = "") Then
                Throw New Exception("er_Contoelemento_" & ObjScad.Intestatario)
            End If
            DescContoRicCliFor = FunzioniContabilitaAnagrafiche.RecuperaDescrizioneConto(DBDataRead, (If(ObjElemInd.AttributiFinanziari.ContoStandard, "")).Trim)
            ' Header row 1 on the holder's standard account; its key, when positive, links the
            ' rows that follow.
            NumRegistrConto = InserisciRecordGiornale(DBdata, DBdataTran, SegnoCauContRich, False, idTestataEsistente, I, (If(ObjCauCont.Codice, "")).Trim, "T", Txt, Valuta, ImportoEuro, ImportoValuta, Cambio, (If(ObjElemInd.AttributiFinanziari.ContoStandard, "")).Trim, DataRegistrazione, ObjScad.NumeroFattura, DataRegistrazione, DataRegistrazione, "", 0, NumProtocollo, "", "", "", "", 0, 0, 0, 0, "", 0, 0, False, FunzioniContabilita.SezRegistrazione.PrimaNota, DescContoRicCliFor, 0, (If(ObjCauCont.CodContatoreNumProto, "")).Trim)
            If NumRegistrConto <= 0 Then
                Throw New Exception("er_inserisciRecordGiornale_TESTATA")
            End If
            If Not AttribuisciKregTestata(DBdata, DBdataTran, NumRegistrConto, NumRegistrConto) Then
                Throw New Exception("er_AttribuisciKregTestata_KREG_" & CStr(NumRegistrConto) & "_KREGTESTATA_" & CStr(NumRegistrConto))
            End If

            I += 1
            'Inserimento dell'attività riferita al cliente
            DescContoRicCliFor = FunzioniContabilitaAnagrafiche.RecuperaDescrizioneConto(DBDataRead, (If(ObjAntBon.ContoAnt, "")).Trim)
            ' Row 2 carries the advanced amount on ContoAnt, converted only when the advance's
            ' currency differs from the company's.
            ImportoEuro = Math.Round(ObjAntBon.Importo, 2, MidpointRounding.AwayFromZero)
            ImportoValuta = ImportoEuro
            If Login.ValutaAzienda <> ObjAntBon.Valuta Then _
                ImportoValuta = Math.Round(ObjAntBon.Importo / Cambio, 2, MidpointRounding.AwayFromZero)
            ' Posted with SegnoCauContAnt and linked to the header through NumRegistrConto.
            If InserisciRecordGiornale(DBdata, DBdataTran, SegnoCauContAnt, False, idTestataEsistente, I, (If(ObjCauCont.Codice, "")).Trim, "C", Txt, Valuta, ImportoEuro, ImportoValuta, Cambio, (If(ObjAntBon.ContoAnt, "")).Trim, DataRegistrazione, ObjScad.NumeroFattura, DataRegistrazione, DataRegistrazione, "", 0, NumProtocollo, "", "", "", "", 0, 0, 0, 0, "", 0, NumRegistrConto, False, FunzioniContabilita.SezRegistrazione.PrimaNota, DescContoRicCliFor, 0, (If(ObjCauCont.CodContatoreNumProto, "")).Trim) <= 0 Then
                Throw New Exception("er_inserisciRecordGiornale_CONTROPARTITA")
            End If

            I += 1
            ' A partial advance adds row 3 on the transit account for the due amount minus the
            ' advance, e.g. 1000 − 600 = 400.
            If ObjAntBon.PercAnt <> 100 Then
                'Se l'anticipo è parziale il contro transit ono è il totale della Scadenza ma solo la parte non anticipata
                Dim ImportoAperto As Decimal = Math.Round(ImportoCostoEuro - ImportoEuro, 2, MidpointRounding.AwayFromZero)
                If Login.ValutaAzienda <> ObjAntBon.Valuta Then
                    ImportoValuta = Math.Round(ImportoAperto / Cambio, 2, MidpointRounding.AwayFromZero)
                Else
                    ImportoValuta = ImportoAperto
                End If

                DescContoRicCliFor = FunzioniContabilitaAnagrafiche.RecuperaDescrizioneConto(DBDataRead, (If(ObjAntBon.ContoTransAnt, "")).Trim)
                If InserisciRecordGiornale(DBdata, DBdataTran, SegnoCauContAnt, False, idTestataEsistente, I, (If(ObjCauCont.Codice, "")).Trim, "C", Txt, Valuta, ImportoAperto, ImportoValuta, Cambio, (If(ObjAntBon.ContoTransAnt, "")).Trim, DataRegistrazione, ObjScad.NumeroFattura, DataRegistrazione, DataRegistrazione, "", 0, NumProtocollo, "", "", "", "", 0, 0, 0, 0, "", 0, NumRegistrConto, False, FunzioniContabilita.SezRegistrazione.PrimaNota, DescContoRicCliFor, 0, (If(ObjCauCont.CodContatoreNumProto, "")).Trim) <= 0 Then
                    Throw New Exception("er_inserisciRecordGiornale_CONTROPARTITA_CONTOTRANS")
                End If
            End If

            'CONTATORE DI SISTEMA
            If ObjCauCont.TipoContNumProto = FunzioniAnagrafiche.TipoContatore.Automatico Then
                ' The automatic counter is advanced only now, after every row has been written.
                If Not SettaContatoreProtocollo(DBdata, DBdataTran, ObjCauCont.CodContatoreNumProto, NumProtocollo, CStr(DataRegistrazione)) Then Throw New Exception("er_SettaContatoreNumDoc_" & ObjCauCont.CodContatoreNumProto)
            Else
                'testo libero
                PegasoWeb_CostruisciTestoRegistrazione(NumProtocollo, ObjCauCont, ObjScad.NumeroFattura, (If(ObjElemInd.RagioneSociale, "")).Trim, TipoSostituzioneTxtDef.Protocollo, CInt(DataRegistrazione.ToString.Substring(0, 4)))
                ' Free-text protocol: the built text is stored on the header record.
                If Not ModificaNumProtoTestata(DBdata, DBdataTran, NumRegistrConto, NumProtocollo, (If(ObjCauCont.CodContatoreNumProto, "")).Trim) Then
                    Throw New Exception("er_ModificaNumProtoTestata_" & CStr(NumRegistrConto))
                End If
            End If

            Return NumRegistrConto

        Catch ex As Exception
            ' Logged under this method's name; -1 tells the caller the recall was not fully
            ' posted.
            Utility.LogRecord(ex, "PegasoWeb_InserisciRegRichiamoAntBon")
            Return -1
        End Try

    End Function


#End Region

#End Region

End Class
