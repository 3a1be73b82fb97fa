' Records a discount or write-off (abbuono) as one prima nota journal registration. It reads the
' first due date (scadenza) to pick the causale and the sign. It writes a header row on the
' abbuono account, then one counterpart row for each abbuono key, on the customer or supplier
' account taken from the linked invoice or from the element. It then fixes the document number and
' note, adds an analytic row when required, and links the abbuoni to the header. Writes go through
' DBdata/DBdataTran and master data is read through DBDataRead; the function neither commits nor
' rolls back the transaction.
Imports System.Data.Odbc
Partial Public Class FunzioniContabilita
    ''' <summary>
    ''' INSERISCI ABBUONO PEGASOWEB
    ''' </summary>
    ''' <param name="ContoAbbuono">Conto </param>
    ''' <param name="ListaChiaviAbbuoni">Tutte le chiavi collegate ad uno specifico abbuono</param>
    ''' <param name="ListaChiaviScad">Le chiavi della registrazione a cui applicare l'abbuono</param>
    Public Function PegasoWeb_InserisciAbbuono(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, _
                                                    ContoAbbuono As String, DataDoc As Integer, DataRegistrazione As Integer, NumDoc As String, _
                                                    ListaChiaviScad As String, ImportoAbbuono As Decimal, Nota As String, ListaChiaviAbbuoni As String, _
                                                    Cambio As Decimal, CentroDiCosto As String, VoceDiCosto As String) As Boolean
        ' Any failure, including the er_ exceptions thrown below, ends in the Catch, which logs it
        ' and returns False, leaving rows already written inside DBdataTran to whoever owns the
        ' transaction.
        Try
            Dim KregTestata As Integer = 0
            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Me.Login)
            Dim FunzioniScadenziari As New FunzioniScadenziari(Me.Login)
            Dim FunzioniFatture As New FunzioniFattureVendita(Me.Login), FunzioniFattureFornitore As New FunzioniFattureFornitore(Login)
            Dim FunzioniElementi As New FunzioniElementi(Me.Login)
            Dim FunzioniAnagraficheCoge As New FunzioniAnagraficheCoge(Login)
            Dim CommLocale As OdbcCommand = Nothing
            Dim ListaNazioni As SortedList = FunzioniAnagrafiche.RecuperaHashNazioni(DBDataRead)
            Dim DescConto As String = ""
            ' Only the first comma-separated entry of ListaChiaviScad is read; for " 15,22" that
            ' is "15". This scadenza sets the ledger type, the currency used for conversion and
            ' the sign rules for the whole registration.
            Dim Scadenza As FunzioniScadenziari.Scadenza = FunzioniScadenziari.PrelevaScadenza(DBdata, DBdataTran, Trim(ListaChiaviScad).Split(",")(0))
            ' A non-positive key on the returned scadenza means it was not found.
            If Scadenza.Chiave <= 0 Then Throw New Exception("er_PrelevaScadenzaBase")

            Dim CodCausaleAbb As String = ""
            ' The customer ledger uses the CAUSABBUONOATT default causale; every other ledger type
            ' falls to CAUSABBUONOPASS.
            Select Case Scadenza.TipoScadenziario
                Case FunzioniScadenziari.TipoScadenziario.Cliente
                    CodCausaleAbb = FunzioniPegasoWeb.RecuperaValoreDefConfConta(DBDataRead, "CAUSABBUONOATT")
                Case Else
                    CodCausaleAbb = FunzioniPegasoWeb.RecuperaValoreDefConfConta(DBDataRead, "CAUSABBUONOPASS")
            End Select
            Dim CausaleContabile As FunzioniAnagrafiche.CausaleContabile = FunzioniAnagrafiche.RecuperaCausaleContabile(DBDataRead, CodCausaleAbb)
            ' A blank causale code means the configured code did not resolve, so nothing is
            ' posted.
            If Trim(CausaleContabile.Codice) = "" Then Throw New Exception("er_RecuperaCausaleContabile_" & CodCausaleAbb)
            Dim NazioneAzienda As FunzioniAnagrafiche.Nazione = ListaNazioni(Login.NazioneAzienda)
            Dim IntestatarioFatture As String = ""
            Dim Clienti As String = ""
            Dim CodElemento As String = ""
            Dim Elemento As FunzioniElementi.AnagraficaElementi
            Elemento = Nothing
            Dim Pfin As FunzioniElementi.ParametriFinanziari = Nothing
            ' SegnoCausale is the sign of the header row, and ImportoAbbuono always leaves this
            ' block as an absolute value, so a negative input is carried by the sign. For example,
            ' a Positivo causale with -12.50 gives a Negativo header of 12.50. With Nessuno, a
            ' customer amount above zero gives Positivo and a supplier one gives Negativo; zero
            ' gives Negativo for customers and Positivo for suppliers.
            Dim SegnoCausale As SegnoRecord = CausaleContabile.Segno
            Dim SegnoControPartita As SegnoRecord = CausaleContabile.Segno
            Select Case CType(CausaleContabile.Segno, SegnoRecord)
                Case SegnoRecord.Positivo
                    If ImportoAbbuono < 0 Then SegnoCausale = SegnoRecord.Negativo
                    ImportoAbbuono = Math.Abs(ImportoAbbuono)
                Case SegnoRecord.Negativo
                    If ImportoAbbuono < 0 Then SegnoCausale = SegnoRecord.Positivo
                    ImportoAbbuono = Math.Abs(ImportoAbbuono)
                Case SegnoRecord.Nessuno
                    Select Case Scadenza.TipoScadenziario
                        Case FunzioniScadenziari.TipoScadenziario.Cliente
                            SegnoCausale = If(ImportoAbbuono > 0, SegnoRecord.Positivo, SegnoRecord.Negativo)
                        Case FunzioniScadenziari.TipoScadenziario.Fornitore
                            SegnoCausale = If(ImportoAbbuono > 0, SegnoRecord.Negativo, SegnoRecord.Positivo)
                    End Select
                    ImportoAbbuono = Math.Abs(ImportoAbbuono)
            End Select

            'Verifico se è attivo il contatore automatico
            Dim ListaLogBlack As ArrayList = Nothing
            ' The automatic counter is used only when the caller passed a blank NumDoc; a supplied
            ' number is kept.
            If CausaleContabile.TipoContNumDoc = FunzioniAnagrafiche.TipoContatore.Automatico AndAlso _
                Trim(NumDoc) = "" Then
                NumDoc = Me.CalcolaNumDoc(DBdata, DBdataTran, CausaleContabile, DataDoc, "", 0, "", True, False, ListaLogBlack)
            End If

            'Carico la testata movimento
            Dim Kreg As Integer = 1
            Dim ClausolaSql As String = ""
            ' The company-currency amount equals the amount rounded to cents unless the scadenza
            ' currency differs, in which case it is divided by Cambio. For example, 100 with
            ' Cambio 1.25 gives 80.00. A zero Cambio in that case throws and returns False.
            Dim ImportoValutaAzienda As Decimal = Math.Round(ImportoAbbuono, 2, MidpointRounding.AwayFromZero)
            If Login.ValutaAzienda <> Scadenza.Valuta Then ImportoValutaAzienda = Math.Round(ImportoAbbuono / Cambio, 2, MidpointRounding.AwayFromZero)
            Dim NumRegistrazione As Integer = 1
            Dim ClausolaSelect As String = ""
            ' The new registration number is MAX(NUMREG)+1, read on the transaction. An empty
            ' table returns DBNull and leaves 1. Every row of this registration shares the number.
            ClausolaSelect = "Select MAX(NUMREG) FROM dt_coge_lg"
            CommLocale = New OdbcCommand(ClausolaSelect, DBdata, DBdataTran)
            Dim Valore As Object = CommLocale.ExecuteScalar
            If Valore IsNot System.DBNull.Value Then NumRegistrazione = (Integer.Parse(Valore) + 1)
            DescConto = FunzioniAnagraficheCoge.RecuperaDescrizioneConto(DBDataRead, Trim(ContoAbbuono))

            ' Writes the header row (type "T") on ContoAbbuono with the full amount and
            ' SegnoCausale. The returned key becomes KregTestata, to which every counterpart row
            ' below is linked.
            KregTestata = InserisciRecordGiornale(DBdata, DBdataTran, SegnoCausale, False, NumRegistrazione, Kreg, Trim(CausaleContabile.Codice), _
                                                                "T", Nota, Scadenza.Valuta, ImportoAbbuono, ImportoValutaAzienda, Cambio, ContoAbbuono, _
                                                                DataDoc, NumDoc, DataRegistrazione, DataRegistrazione, "", 0, "", "", "", "", "", 0, 0, 0, 0, "", 0, 0, False, _
                                                               SezRegistrazione.PrimaNota, DescConto, 0, Trim(CausaleContabile.CodContatoreNumProto))
            If KregTestata <= 0 Then Throw New Exception("er_inserisciRecordGiornale_TESTATA")
            ' The loop overwrites ImportoAbbuono and ImportoValutaAzienda for each row, so the
            ' header amounts are kept here for the analytic row at the end.
            Dim ImportoTestata As Decimal = ImportoAbbuono, ImportoValutaAziendaTestata As Decimal = ImportoValutaAzienda

            ' Makes the header reference itself as its own testata.
            If AttribuisciKregTestata(DBdata, DBdataTran, KregTestata, KregTestata) = False Then Throw New Exception("er_AttribuisciKregTestata_KREG_" & KregTestata & "_KREGTESTATA_" & KregTestata)
            Kreg += 1
            ' Each key is converted to Integer as it is enumerated, so a blank or non-numeric
            ' entry throws and the whole call returns False.
            For Each ChiaveAbbuono As Integer In Trim(ListaChiaviAbbuoni).Split(",")
                Dim Abbuono As FunzioniScadenziari.Abbuono = FunzioniScadenziari.RecuperaAbbuono(DBdata, DBdataTran, ChiaveAbbuono)
                If Abbuono.Chiave <= 0 Then Throw New Exception("er_RecuperaAbbuono_" & ChiaveAbbuono)
                Dim ScadenzaAbb As FunzioniScadenziari.Scadenza = FunzioniScadenziari.PrelevaScadenza(DBdata, DBdataTran, Abbuono.ChiaveScadenza)
                If ScadenzaAbb.Chiave <= 0 Then Throw New Exception("er_PrelevaScad_" & Abbuono.ChiaveScadenza)

                ' The counterpart sign is the opposite of the header sign and flips back when the
                ' abbuono amount is negative. For example, a Positivo header with Importo -5 gives
                ' Positivo and 5. The Nessuno branch uses the ledger type of the first scadenza,
                ' not of ScadenzaAbb.
                Select Case SegnoCausale
                    Case SegnoRecord.Positivo
                        SegnoControPartita = SegnoRecord.Negativo
                        If Abbuono.Importo < 0 Then SegnoControPartita = SegnoRecord.Positivo
                        ImportoAbbuono = Math.Abs(Abbuono.Importo)
                    Case SegnoRecord.Negativo
                        SegnoControPartita = SegnoRecord.Positivo
                        If Abbuono.Importo < 0 Then SegnoControPartita = SegnoRecord.Negativo
                        ImportoAbbuono = Math.Abs(Abbuono.Importo)
                    Case SegnoRecord.Nessuno
                        Select Case Scadenza.TipoScadenziario
                            Case FunzioniScadenziari.TipoScadenziario.Cliente
                                SegnoControPartita = If(Abbuono.Importo > 0, SegnoRecord.Negativo, SegnoRecord.Positivo)
                            Case FunzioniScadenziari.TipoScadenziario.Fornitore
                                SegnoControPartita = If(Abbuono.Importo > 0, SegnoRecord.Positivo, SegnoRecord.Negativo)
                        End Select
                        ImportoAbbuono = Math.Abs(Abbuono.Importo)
                End Select
                ' The conversion reuses the first scadenza's currency and the single Cambio, while
                ' the row itself is posted in ScadenzaAbb.Valuta.
                ImportoValutaAzienda = Math.Round(ImportoAbbuono, 2, MidpointRounding.AwayFromZero)
                If Login.ValutaAzienda <> Scadenza.Valuta Then ImportoValutaAzienda = Math.Round(ImportoAbbuono / Cambio, 2, MidpointRounding.AwayFromZero)
                ' There are three paths: a customer invoice, a supplier invoice, or no invoice. In
                ' the last case the account comes from the element's financial attributes.
                If ScadenzaAbb.ChiaveFattura > 0 Then
                    'Carico la sezione
                    If ScadenzaAbb.TipoScadenziario = FunzioniScadenziari.TipoScadenziario.Cliente Then
                        ' The sales invoice header supplies the customer account, invoice number,
                        ' payment method and key for the counterpart row.
                        Dim TestataFatturaVendita As FunzioniFattureVendita.TestataFatturaVendita = FunzioniFatture.RecuperaTestataFatturaVendita(DBdata, DBdataTran, ScadenzaAbb.ChiaveFattura)
                        If TestataFatturaVendita.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & ScadenzaAbb.ChiaveFattura)
                        DescConto = FunzioniAnagraficheCoge.RecuperaDescrizioneConto(DBDataRead, Trim(TestataFatturaVendita.ContoCliente))
                        Dim Kbs As Integer = InserisciRecordGiornale(DBdata, DBdataTran, SegnoControPartita, False, NumRegistrazione, Kreg, Trim(CausaleContabile.Codice), _
                                                    "C", Nota, ScadenzaAbb.Valuta, ImportoAbbuono, ImportoValutaAzienda, Cambio, TestataFatturaVendita.ContoCliente, _
                                                    DataDoc, TestataFatturaVendita.NumeroFattura, DataRegistrazione, DataRegistrazione, TestataFatturaVendita.ModalitaPagamento, TestataFatturaVendita.Chiave, TestataFatturaVendita.NumeroFattura, _
                                                    "", "", "", "", 0, 0, 0, 0, "", 0, KregTestata, False, SezRegistrazione.PrimaNota, DescConto, 0, Trim(CausaleContabile.CodContatoreNumProto))
                        If Kbs <= 0 Then Throw New Exception("er_inserisciRecordGiornale_CONTROPARTITA")

                        ' Builds a comma list of distinct invoice numbers for the note text.
                        ' Starting from "", F1 gives ",F1", which is trimmed to "F1". A second F1
                        ' is found in ",F1," and skipped, and F2 then gives "F1,F2".
                        If ("," & Trim(IntestatarioFatture) & ",").IndexOf("," & Trim(TestataFatturaVendita.NumeroFattura) & ",") = -1 Then IntestatarioFatture &= "," & Trim(TestataFatturaVendita.NumeroFattura)
                        If IntestatarioFatture.StartsWith(",") Then IntestatarioFatture = IntestatarioFatture.TrimStart(",")
                        ' The element is looked up from the invoice's original holder. Clienti is
                        ' overwritten on each pass, so the last abbuono's company name is the one
                        ' substituted into the text.
                        Elemento = FunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, Trim(TestataFatturaVendita.IntestatarioOriginale), FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                        If Trim(Elemento.Codice) = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Trim(TestataFatturaVendita.IntestatarioOriginale))
                        Clienti = Elemento.RagioneSociale

                    ElseIf ScadenzaAbb.TipoScadenziario = FunzioniScadenziari.TipoScadenziario.Fornitore Then

                        Dim TestataFatturaFornitore As FunzioniFattureFornitore.TestataFatturaFornitore = FunzioniFattureFornitore.RecuperaTestataFatturaFornitore(DBdata, DBdataTran, ScadenzaAbb.ChiaveFattura)
                        If TestataFatturaFornitore.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaFornitore_" & ScadenzaAbb.ChiaveFattura)
                        Elemento = FunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, Trim(TestataFatturaFornitore.CodiceElemento), FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                        If Trim(Elemento.Codice) = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Trim(TestataFatturaFornitore.CodiceElemento))
                        Pfin = Elemento.AttributiFinanziari
                        If Trim(Pfin.Codice) = "" Then Throw New Exception("er_PrelevaPfin_" & Elemento.Codice)
                        Dim ContoControParteElemento As String = ""
                        ' For suppliers, the element's standard account is used when set;
                        ' otherwise the element code itself becomes the counterpart account.
                        If Trim(Pfin.ContoStandard) <> "" Then ContoControParteElemento = Pfin.ContoStandard Else ContoControParteElemento = TestataFatturaFornitore.CodiceElemento
                        DescConto = FunzioniAnagraficheCoge.RecuperaDescrizioneConto(DBDataRead, Trim(ContoControParteElemento))
                        Dim Kbs As Integer = InserisciRecordGiornale(DBdata, DBdataTran, SegnoControPartita, False, NumRegistrazione, Kreg, Trim(CausaleContabile.Codice), _
                            "C", Nota, ScadenzaAbb.Valuta, ImportoAbbuono, ImportoValutaAzienda, Cambio, ContoControParteElemento, _
                            DataDoc, TestataFatturaFornitore.Numero, DataRegistrazione, DataRegistrazione, "", TestataFatturaFornitore.Chiave, TestataFatturaFornitore.Protocollo, _
                            "", "", "", "", 0, 0, 0, 0, "", 0, KregTestata, False, SezRegistrazione.PrimaNota, DescConto, 0, Trim(CausaleContabile.CodContatoreNumProto))
                        If Kbs <= 0 Then Throw New Exception("er_inserisciRecordGiornale_CONTROPARTITA")

                        If ("," & Trim(IntestatarioFatture) & ",").IndexOf("," & Trim(TestataFatturaFornitore.Numero) & ",") = -1 Then IntestatarioFatture &= "," & Trim(TestataFatturaFornitore.Numero)
                        If IntestatarioFatture.StartsWith(",") Then IntestatarioFatture = IntestatarioFatture.TrimStart(",")
                        Clienti = Elemento.RagioneSociale
                    End If
                Else

                    ' With no invoice linked, the scadenza holder must have a standard account,
                    ' because that account receives the row.
                    Elemento = FunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, Trim(ScadenzaAbb.Intestatario), FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                    If Trim(Elemento.Codice) = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Trim(ScadenzaAbb.Intestatario))
                    Pfin = Elemento.AttributiFinanziari
                    If Trim(Pfin.Codice) = "" Then Throw New Exception("er_PrelevaPfin_" & Elemento.Codice)
                    If Trim(Pfin.ContoStandard) = "" Then Throw New Exception("er_contoelemento_" & Elemento.Codice)
                    DescConto = FunzioniAnagraficheCoge.RecuperaDescrizioneConto(DBDataRead, Trim(Pfin.ContoStandard))

                    ' The scadenza's own invoice number is used both as document number and
                    ' reference, and no invoice key is passed.
                    Dim Kbs As Integer = InserisciRecordGiornale(DBdata, DBdataTran, SegnoControPartita, False, NumRegistrazione, Kreg, Trim(CausaleContabile.Codice), _
                                                    "C", Nota, ScadenzaAbb.Valuta, ImportoAbbuono, ImportoValutaAzienda, Cambio, Trim(Pfin.ContoStandard), _
                                                    DataDoc, ScadenzaAbb.NumeroFattura, DataRegistrazione, DataRegistrazione, "", 0, ScadenzaAbb.NumeroFattura, _
                                                    "", "", "", "", 0, 0, 0, 0, "", 0, KregTestata, False, SezRegistrazione.PrimaNota, DescConto, 0, Trim(CausaleContabile.CodContatoreNumProto))
                    If Kbs <= 0 Then Throw New Exception("er_inserisciRecordGiornale_CONTROPARTITA")

                    If ("," & Trim(IntestatarioFatture) & ",").IndexOf("," & Trim(ScadenzaAbb.NumeroFattura) & ",") = -1 Then IntestatarioFatture &= "," & Trim(ScadenzaAbb.NumeroFattura)
                    If IntestatarioFatture.StartsWith(",") Then IntestatarioFatture = IntestatarioFatture.TrimStart(",")
                    Clienti = Elemento.RagioneSociale
                End If
            Next

            'Se la causale non ha una nota, la compongo
            If Trim(Nota) = "" Then Nota = CausaleContabile.DescRigaDefCont
            'Verifico se il num doc è vuoto e se non è un contatore automatico
            If Trim(NumDoc) = "" AndAlso CausaleContabile.TipoContNumDoc = FunzioniAnagrafiche.TipoContatore.Manuale Then NumDoc = CausaleContabile.NumDocDef

            ' The year passed is the first four characters of DataRegistrazione, so an eight-digit
            ' yyyyMMdd value gives its year.
            Me.PegasoWeb_CostruisciTestoRegistrazione(Nota, CausaleContabile, IntestatarioFatture, Clienti, TipoSostituzioneTxtDef.DescRiga, CInt(DataRegistrazione.ToString.Substring(0, 4)))
            ' An automatic counter is advanced to the number drawn earlier. A manual number goes
            ' through placeholder substitution and is then written back onto the header row.
            If CausaleContabile.TipoContNumDoc = FunzioniAnagrafiche.TipoContatore.Automatico Then
                If SettaContatoreNumDoc(DBdata, DBdataTran, CausaleContabile, NumDoc, DataRegistrazione) = False Then Throw New Exception("er_SettaContatoreNumDoc_" & CausaleContabile.CodContatoreNumDoc)
            Else
                Me.PegasoWeb_CostruisciTestoRegistrazione(NumDoc, CausaleContabile, IntestatarioFatture, Clienti, TipoSostituzioneTxtDef.NumDoc, CInt(DataRegistrazione.ToString.Substring(0, 4)))
                If ModificaNumDocTestata(DBdata, DBdataTran, KregTestata, NumDoc) = False Then Throw New Exception("er_ModificaNumDocTestata_" & KregTestata)
            End If

            'Salvo la nota
            If ModificaNotaRegistrazione(DBdata, DBdataTran, KregTestata, Nota) = False Then Throw New Exception("er_ModificaNotaRegistrazione_" & KregTestata)

            'Comprendo il conto e se deed se è un conto analitico
            Dim Conto As FunzioniAnagraficheCoge.Conto = FunzioniAnagraficheCoge.RecuperaConto(DBDataRead, ContoAbbuono, False)
            ' A blank code means ContoAbbuono does not exist in the chart of accounts.
            If Trim(Conto.Codice) = "" Then Throw New Exception("er_RecuperaConto_" & ContoAbbuono)

            'Aggiungo la contabilita analitica
            If CausaleContabile.EscludiAnalitica = False AndAlso Conto.UsaAnalitica = True Then
                ' The analytic row mirrors the header, using the saved header amounts and
                ' SegnoCausale, and is written only when the causale does not exclude analytics
                ' and the account uses them.
                If InserisciRecordGiornaleCoAn(DBdata, DBdataTran, KregTestata, ContoAbbuono, ContoAbbuono, _
                             CentroDiCosto, VoceDiCosto, ImportoTestata, ImportoValutaAziendaTestata, DataRegistrazione, DataRegistrazione, SegnoCausale, "", "") <= 0 Then Throw New Exception("er_InserisciRecordGiornaleCoAnAbbuono")
            End If
            'Aggiorno KcontaAbbuono 
            If FunzioniScadenziari.AggiornaKContaAbbuono(DBdata, DBdataTran, Trim(ListaChiaviAbbuoni), KregTestata) = False Then Throw New Exception("er_AggiornaKContaAbbuono_" & Trim(ListaChiaviAbbuoni))

            ' True is reached only after every row, counter, note and abbuono link has been
            ' written.
            Return True
        Catch ex As Exception
            ' The method name is logged with the exception so the failure can be traced, since the
            ' caller sees only False.
            Utility.LogRecord(ex, "PegasoWeb_InserisciAbbuono")
            Return False
        End Try
    End Function

End Class
