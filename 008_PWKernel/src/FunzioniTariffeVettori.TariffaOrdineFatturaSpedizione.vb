Imports System.Data.Odbc

Partial Public Class FunzioniTariffeVettori

#Region " Variabili "

#End Region


#Region " Funzioni Pubbliche "

    ''' <summary>
    ''' Calcola la Tariffa (valore e spesa accessoria) di una Spedizione Ordine Vendita 
    ''' </summary>
    Public Function CalcolaTariffaOrdineVendita(ByRef dbDataRead As Odbc.OdbcConnection, ByVal ChiaveOrdine As Integer, ByRef ValoreTariffa As Decimal, ByRef ValoreSpesaAccessoria As Decimal) As Boolean

        Try

            Dim ObjOrdVendTmp As New FunzioniOrdiniVendita(Me.Login)
            Dim ObjElementiTmp As New FunzioniElementi(Me.Login)
            Dim ObjElementiAnagraficheTmp As New FunzioniAnagrafiche(Me.Login)

            'recupero testata documento
            Dim ObjDoc As FunzioniOrdiniVendita.TestataOrdineVendita = ObjOrdVendTmp.RecuperaTestataOrdineVendita(dbDataRead, ChiaveOrdine)
            ' A key of zero or below means the header was not found.
            If ObjDoc.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataObjordVen_" & ChiaveOrdine)

            ' Without a carrier there is nothing to price. True is returned and the ByRef outputs
            ' keep whatever the caller passed.
            If If(ObjDoc.Vettore, "").Trim = "" Then
                Return True
            End If

            'calcolo quantità totale righe, pallet,colli, peso e volume della spedizione         
            Dim sSQLTotale As String = "SELECT COALESCE(SUM(QUANTITA), 0) AS QTATOT, COALESCE(SUM(PESOTEO), 0) AS PESOTOT, COALESCE(SUM(PESOLORDOTEO), 0) AS PESOLORDOTOT, COALESCE(SUM(VOLUMETEO), 0) AS VOLUMETOT FROM vl_ordven_rows_pesteo "
            ' Rows with an empty or null DITTA are shared across companies and are included with
            ' the current company's rows. Quotes in the company code are doubled so the literal
            ' stays valid.
            sSQLTotale = sSQLTotale & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & If(Login.Azienda, "").Replace("'", "''") & "') AND (STATO IS NULL OR STATO = '')"
            sSQLTotale = sSQLTotale & " AND CHIAVEORDINE = " & ObjDoc.Chiave
            ' Only rows of type 1 and 5 count towards the shipped quantity.
            sSQLTotale = sSQLTotale & " AND TIPORIGA IN(" & 1 & ", " & 5 & ")"
            Dim objDataCmd As New Odbc.OdbcCommand(sSQLTotale, dbDataRead)
            ' ExecuteScalar returns only the first column of the first row, so only QTATOT is used
            ' here. The other sums do not reach the calculation. COALESCE gives 0 when no row
            ' matches.
            Dim QtaTotRigheOrdine As Decimal = CType(objDataCmd.ExecuteScalar, Decimal)

            'recupero anagrafica vettore dell'ordine
            Dim ObjAnagEleVettore As FunzioniElementi.AnagraficaElementi = ObjElementiTmp.PrelevaAnagraficaElementi(dbDataRead, If(ObjDoc.Vettore, "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            If If(ObjAnagEleVettore.Codice, "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_VETTORE_" & If(ObjDoc.Vettore, "").Trim)
            End If

            'recupero anagrafica fornitore collegato del vettore
            Dim ObjAnagEleFornitoreCollegato As FunzioniElementi.AnagraficaElementi = ObjElementiTmp.PrelevaAnagraficaElementi(dbDataRead, If(ObjAnagEleVettore.AttributiFinanziari.CodFornCorr, "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            If If(ObjAnagEleFornitoreCollegato.Codice, "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_FORNCOLL_" & If(ObjAnagEleVettore.AttributiFinanziari.CodFornCorr, "").Trim & "_VETTORE_" & ObjAnagEleVettore.Codice)
            End If

            ' The tariff depends on carrier, warehouse, the linked supplier's currency and the
            ' supply date. When no tariff matches, the outputs are left unchanged.
            Dim ObjTariffa As TariffaVettore = RecuperaTariffaDaVettoreMagazzinoValuta(dbDataRead, ObjAnagEleVettore.Codice, ObjDoc.Magazzino, ObjAnagEleFornitoreCollegato.Valuta, ObjDoc.DataApprovigionamento)
            If ObjTariffa.Chiave <= 0 Then
                'trovata nessuna tariffa, nessuna tariffa da calcolare
                Return True
            End If

            'Estraggo la lista delle province di Italia
            Dim HashProvinceIT As Dictionary(Of String, FunzioniAnagrafiche.Provincia) = ObjElementiAnagraficheTmp.RecuperaHashProvince(dbDataRead)
            If HashProvinceIT Is Nothing Then Throw New Exception("er_RecuperaHashProvince")

            'calcolo destinazioni da verificare ed il loro ordine
            Dim CodNazSped As Integer = 0
            Dim CodProvSped As String = ""
            Dim ObjIndirizzoOrdineVendita As FunzioniOrdiniVendita.IndizzoOrdineVendita = ObjOrdVendTmp.RecuperaUltimoIndizzoOrdVen(dbDataRead, ObjDoc.Chiave)
            ' ChiaveOrdine 0 means the order has no stored shipping address, so the destination
            ' comes from the document or its original holder.
            If ObjIndirizzoOrdineVendita.ChiaveOrdine = 0 Then
                'recupero anagrafica debitore originale
                Dim ObjAnagEleIntestatarioOriginale As FunzioniElementi.AnagraficaElementi = ObjElementiTmp.PrelevaAnagraficaElementi(dbDataRead, ObjDoc.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, False, False, False, False)
                If If(ObjAnagEleIntestatarioOriginale.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & ObjDoc.IntestatarioOriginale)

                'recupero indirizzo del documento
                Dim ObjEleInd As New FunzioniElementi.AnagraficaIndirizzo
                'indirizzo
                If If(ObjDoc.IndirizzoAlternativo, "").Trim <> "" AndAlso Integer.Parse(ObjDoc.IndirizzoAlternativo) > 0 Then
                    ObjEleInd = ObjElementiTmp.PrelevaAnagraficaIndirizzo(dbDataRead, ObjDoc.IndirizzoAlternativo)
                    If ObjEleInd.Codice = 0 Then Throw New Exception("er_PrelevaAnagraficaIndirizzo_" & ObjDoc.IndirizzoAlternativo)
                ElseIf ObjAnagEleIntestatarioOriginale.Indirizzi IsNot Nothing AndAlso ObjAnagEleIntestatarioOriginale.Indirizzi.Count > 0 Then
                    ' With no alternative address, the holder's first address is used. An order
                    ' with neither fails with er_NoIndirizzo.
                    ObjEleInd = CType(ObjAnagEleIntestatarioOriginale.Indirizzi.Item(0), FunzioniElementi.AnagraficaIndirizzo)
                Else : Throw New Exception("er_NoIndirizzo_" & ObjDoc.Chiave)
                End If
                CodNazSped = ObjEleInd.Nazione : CodProvSped = If(ObjEleInd.Provincia, "").Trim
            Else
                'sostituisce il campo clie_sped
                CodNazSped = ObjIndirizzoOrdineVendita.Naz_Sped : CodProvSped = If(ObjIndirizzoOrdineVendita.Prov_Sped, "").Trim
            End If

            'NB. Sull'ordine non tiene conto di Pallet, PesoPallet e PesoVolume
            'inizializzo variabili
            Dim Pallet As Decimal = 0, PesoPallet As Decimal = 0, TotaleVolume As Decimal = 0, Colli As Decimal = 0, PesoVolume As Decimal = 0

            'calcolo controlli da fare per calcolare la tariffa 
            If Not CalcolaTariffaSpedizione(dbDataRead, ObjDoc.Vettore, ObjDoc.IntestatarioOriginale, ObjDoc.ClienteFatturazione, CodProvSped, CodNazSped, ObjDoc.DataApprovigionamento, Pallet, PesoPallet, TotaleVolume, Colli, PesoVolume, QtaTotRigheOrdine, ObjTariffa, HashProvinceIT, ValoreTariffa, ValoreSpesaAccessoria) Then Throw New Exception("er_CalcolaTariffaSped_OrdVen_" & ObjDoc.Chiave)

            'completato con successo
            Return True

        Catch ex As Exception
            'scrivo errore dentro log
            Utility.LogRecord(ex, Login.Utente)

            'finito con errore
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Calcola la Tariffa ed eventuale Spesa Accessoria di una Fattura di vendita verificando le tariffe del Vettore collegato alla Spedizione
    ''' USARE NELLE ROUTINE PER IL CONSUNTIVO SPESE (Spese o Altri Dati Bis)
    ''' </summary>
    ''' <param name="dbDataRead">Connessione in lettura ad Erp Server</param>
    ''' <param name="ChiaveFattura">Chiave della Fattura di vendita riferimento</param>
    ''' <param name="ValoreTariffa">Valore della Tariffa calcolata</param>
    ''' <param name="ValoreSpesaAccessoria">Valore della Spesa accessoria collegata alla tariffa</param>
    ''' <param name="ObjTariffaUsata">if passed, contains the tariffa object applied</param>
    ''' <returns>Ritorna variabile True or False</returns>
    Public Function CalcolaTariffaFatVendita(ByRef dbDataRead As Odbc.OdbcConnection, ByVal ChiaveFattura As Integer, ByRef ValoreTariffa As Decimal, ByRef ValoreSpesaAccessoria As Decimal, Optional ByRef ObjTariffaUsata As TariffaVettore = Nothing) As Boolean

        Try

            Dim ObjFatvenTmp As New FunzioniFattureVendita(Me.Login)

            'recupero testata documento
            Dim ObjDoc As FunzioniFattureVendita.TestataFatturaVendita = ObjFatvenTmp.RecuperaTestataFatturaVendita(dbDataRead, ChiaveFattura)
            If ObjDoc.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & ChiaveFattura)
            If If(ObjDoc.Vettore, "").Trim = "" Then
                Return True
            End If

            ' Failures inside the overload are already logged there. This wraps them into a second
            ' logged error naming the invoice key.
            If CalcolaTariffaFatVendita(dbDataRead, ObjDoc, ValoreTariffa, ValoreSpesaAccessoria, ObjTariffaUsata) = False Then Throw New Exception("er_CalcolaTariffaFatVendita_" & ObjDoc.Chiave)

            'completato con successo
            Return True

        Catch ex As Exception
            'scrivo errore dentro log
            Utility.LogRecord(ex, Login.Utente)

            'finito con errore
            Return False
        End Try

    End Function
    ''' <summary>
    ''' This overload takes an already loaded header and avoids reading it again. It returns True
    ''' without touching the outputs when no carrier is set.
    ''' </summary>
    Public Function CalcolaTariffaFatVendita(ByRef dbDataRead As Odbc.OdbcConnection, ByVal ObjFatVen As FunzioniFattureVendita.TestataFatturaVendita, ByRef ValoreTariffa As Decimal, ByRef ValoreSpesaAccessoria As Decimal, Optional ByRef ObjTariffaUsata As TariffaVettore = Nothing) As Boolean

        Try

            If If(ObjFatVen.Vettore, "").Trim = "" Then
                Return True
            End If

            Dim ObjFatvenTmp As New FunzioniFattureVendita(Me.Login)
            Dim ObjElementiTmp As New FunzioniElementi(Me.Login)
            Dim ObjElementiAnagraficheTmp As New FunzioniAnagrafiche(Me.Login)

            Dim CodMart As String = ""
            Dim QtaTot As Decimal = 0
            Dim VolumeTot As Decimal = 0
            Dim sqlMaggiorQta As String = "SELECT MAGAZZINO,COALESCE(SUM(QUANTITA), 0) AS QTATOT,COALESCE(SUM(VOLUMETEO), 0) AS VOLUMETEO FROM vl_fatven_rows_pesteo "
            sqlMaggiorQta = sqlMaggiorQta & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & If(Login.Azienda, "").Replace("'", "''") & "') AND (STATO IS NULL OR STATO = '')"
            sqlMaggiorQta = sqlMaggiorQta & " AND CHIAVEFATTURA = " & ObjFatVen.Chiave
            sqlMaggiorQta = sqlMaggiorQta & " AND TIPORIGA IN(" & 1 & ", " & 5 & ")"
            ' Grouping by MAGAZZINO lets the tariff follow the warehouse that ships most of the
            ' invoice.
            sqlMaggiorQta = sqlMaggiorQta & " GROUP BY MAGAZZINO ORDER BY QTATOT DESC"

            Dim EnumRighe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(dbDataRead, sqlMaggiorQta, Nothing)
            While EnumRighe.MoveNext
                ' Rows are sorted by quantity descending, so the warehouse with the largest
                ' shipped quantity selects the tariff. Quantity and volume are still summed over
                ' all warehouses.
                If CodMart = "" Then CodMart = EnumRighe.Current("MAGAZZINO")
                QtaTot = QtaTot + EnumRighe.Current("QTATOT")
                VolumeTot = VolumeTot + EnumRighe.Current("VOLUMETEO")
            End While

            'recupero anagrafica vettore della spedizione
            Dim ObjAnagEleVettore As FunzioniElementi.AnagraficaElementi = ObjElementiTmp.PrelevaAnagraficaElementi(dbDataRead, If(ObjFatVen.Vettore, "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            If If(ObjAnagEleVettore.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_VETTORE_" & If(ObjFatVen.Vettore, "").Trim)

            'recupero anagrafica fornitore collegato del vettore
            If If(ObjAnagEleVettore.AttributiFinanziari.CodFornCorr, "").Trim <> "" Then

                'recupero anagrafica fornitore collegato del vettore
                Dim ObjAnagEleFornitoreCollegato As FunzioniElementi.AnagraficaElementi = ObjElementiTmp.PrelevaAnagraficaElementi(dbDataRead, If(ObjAnagEleVettore.AttributiFinanziari.CodFornCorr, "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                If If(ObjAnagEleFornitoreCollegato.Codice, "").Trim = "" Then
                    Throw New Exception("er_PrelevaAnagraficaElementi_FORNCOLL_" & If(ObjAnagEleVettore.AttributiFinanziari.CodFornCorr, "").Trim & "_VETTORE_" & ObjAnagEleVettore.Codice)
                End If

                'ritorno la tariffa usata nell'output object passato con ByRef
                ObjTariffaUsata = RecuperaTariffaDaVettoreMagazzinoValuta(dbDataRead, ObjAnagEleVettore.Codice, CodMart, ObjAnagEleFornitoreCollegato.Valuta, ObjFatVen.DataFattura)
                ' ObjTariffaUsata is assigned even when no tariff is found, so a caller that
                ' passes it receives an object with Chiave <= 0.
                If ObjTariffaUsata.Chiave <= 0 Then
                    'trovata nessuna tariffa, nessuna tariffa da calcolare
                    Return True
                End If

                'Estraggo la lista delle province di Italia
                Dim HashProvinceIT As Dictionary(Of String, FunzioniAnagrafiche.Provincia) = ObjElementiAnagraficheTmp.RecuperaHashProvince(dbDataRead)
                If HashProvinceIT Is Nothing Then Throw New Exception("er_RecuperaHashProvince")

                'calcolo destinazioni da verificare ed il loro ordine
                Dim CodNazSped As Integer = 0
                Dim CodProvSped As String = ""
                Dim ObjIndirizzoFatturaVendita As FunzioniFattureVendita.IndizzoFatturaVendita = ObjFatvenTmp.RecuperaUltimoIndizzoFatVen(dbDataRead, ObjFatVen.Chiave)
                ' ChiaveFattura 0 means no address row was stored for the invoice, so the address
                ' is rebuilt from the document and its holder.
                If ObjIndirizzoFatturaVendita.ChiaveFattura = 0 Then
                    'recupero anagrafica debitore originale
                    Dim ObjAnagEleIntestatarioOriginale As FunzioniElementi.AnagraficaElementi = ObjElementiTmp.PrelevaAnagraficaElementi(dbDataRead, ObjFatVen.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, False, False, False, False)
                    If If(ObjAnagEleIntestatarioOriginale.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & ObjFatVen.IntestatarioOriginale)

                    Dim ObjEleInd As New FunzioniElementi.AnagraficaIndirizzo
                    ' Address priority is shipping address, then billing address, then the
                    ' holder's address, then the holder's first stored address. A reference that
                    ' is set but not found throws instead of falling through.
                    If ObjFatVen.IndirizzoClieSped > 0 Then
                        'indirizzo di spedizione documento
                        ObjEleInd = ObjElementiTmp.PrelevaAnagraficaIndirizzo(dbDataRead, ObjFatVen.IndirizzoClieSped)
                        If ObjEleInd.Codice = 0 Then Throw New Exception("er_PrelevaAnagraficaIndirizzo_" & ObjFatVen.IndirizzoClieSped)
                    ElseIf ObjFatVen.IndirizzoClieFatt > 0 Then
                        'indirizzo di fatturazione documento
                        ObjEleInd = ObjElementiTmp.PrelevaAnagraficaIndirizzo(dbDataRead, ObjFatVen.IndirizzoClieFatt)
                        If ObjEleInd.Codice = 0 Then Throw New Exception("er_PrelevaAnagraficaIndirizzo_" & ObjFatVen.IndirizzoClieFatt)
                    ElseIf ObjFatVen.IndirizzoIntestatario > 0 Then
                        'indirizzo principale intestatario documento
                        ObjEleInd = ObjElementiTmp.PrelevaAnagraficaIndirizzo(dbDataRead, ObjFatVen.IndirizzoIntestatario)
                        If ObjEleInd.Codice = 0 Then Throw New Exception("er_PrelevaAnagraficaIndirizzo_" & ObjFatVen.IndirizzoIntestatario)
                    ElseIf ObjAnagEleIntestatarioOriginale.Indirizzi IsNot Nothing AndAlso ObjAnagEleIntestatarioOriginale.Indirizzi.Count > 0 Then
                        'indirizzo primo intestatario originale
                        ObjEleInd = CType(ObjAnagEleIntestatarioOriginale.Indirizzi.Item(0), FunzioniElementi.AnagraficaIndirizzo)
                    Else
                        Throw New Exception("er_NoIndirizzo_" & ObjFatVen.Chiave)
                    End If
                    CodNazSped = ObjEleInd.Nazione
                    CodProvSped = If(ObjEleInd.Provincia, "").Trim
                Else
                    'sostituisce il campo clie_sped

                    'ultimo indirizzo clie_sped della fatture riportato cliente indirizzo
                    If ObjIndirizzoFatturaVendita.Naz_Sped > 0 Then
                        CodNazSped = ObjIndirizzoFatturaVendita.Naz_Sped
                        CodProvSped = If(ObjIndirizzoFatturaVendita.Prov_Sped, "").Trim
                    ElseIf ObjIndirizzoFatturaVendita.Naz_Fatt > 0 Then
                        CodNazSped = ObjIndirizzoFatturaVendita.Naz_Fatt
                        CodProvSped = If(ObjIndirizzoFatturaVendita.Prov_Fatt, "").Trim
                    Else
                        CodNazSped = ObjIndirizzoFatturaVendita.Naz_Int
                        CodProvSped = If(ObjIndirizzoFatturaVendita.Prov_Int, "").Trim
                    End If

                End If

                'recupero codice documento riga_sped oppure riga_Fatt
                Dim CodSped As String = ""
                ' The shipping-customer destination uses RifClieSped, falling back to
                ' ClienteFatturazione. Without RifClieSped, both customer destinations receive the
                ' same code.
                If If(ObjFatVen.RifClieSped, "").Trim <> "" Then
                    CodSped = If(ObjFatVen.RifClieSped, "").Trim
                ElseIf If(ObjFatVen.ClienteFatturazione, "").Trim <> "" Then
                    CodSped = If(ObjFatVen.ClienteFatturazione, "").Trim
                End If

                'calcolo tariffa di spedizione 
                If CalcolaTariffaSpedizione(dbDataRead, ObjFatVen.Vettore, CodSped, ObjFatVen.ClienteFatturazione, CodProvSped, CodNazSped, ObjFatVen.DataFattura, ObjFatVen.PesoLordo, ObjFatVen.Pallet, ObjFatVen.PesoPallet, ObjFatVen.Colli, VolumeTot, QtaTot, ObjTariffaUsata, HashProvinceIT, ValoreTariffa, ValoreSpesaAccessoria) = False Then Throw New Exception("er_CalcolaTariffaSped_FAT_" & ObjFatVen.Chiave)

            End If

            'completato con successo
            Return True

        Catch ex As Exception
            'scrivo errore dentro log
            Utility.LogRecord(ex, Login.Utente)

            'finito con errore
            Return False
        End Try

    End Function


    ''' <summary>
    ''' PARTE COMUNE A DDT, ORDINE E FATTURA
    ''' Calcola la Tariffa ed eventuale Spesa Accessoria di una Spedizione
    ''' verificando le tariffe del Vettore collegato alla Spedizione
    ''' </summary>
    ''' <param name="dbDataRead">Connessione in lettura ad Erp Server</param>
    ''' <param name="ClieSped">Cliente Spedizione o Cliente Fatturazione</param>
    ''' <param name="ProvSped">Provincia da verificare</param>
    ''' <param name="NazSped">Nazione da verificare</param>
    ''' <param name="dataSped">Data Spedizione e non data spedizione presunta</param>
    ''' <param name="ValoreTariffa">Valore della Tariffa calcolata</param>
    ''' <param name="ValoreSpesaAccessoria">Valore della Spesa accessoria collegata alla tariffa</param>
    ''' <returns>Ritorna variabile True or False</returns>
    Public Function CalcolaTariffaSpedizione(ByRef dbDataRead As Odbc.OdbcConnection, _
                                             ByVal codVettore As String, _
                                             ByVal ClieSped As String, _
                                             ByVal ClieFatt As String, _
                                             ByVal ProvSped As String, _
                                             ByVal NazSped As Integer, _
                                             ByVal dataSped As Integer, _
                                             ByVal PesoLordo As Decimal, _
                                             ByVal Pallet As Decimal, _
                                             ByVal PesoPallet As Decimal, _
                                             ByVal Colli As Integer, _
                                             ByVal TotaleVolume As Decimal, _
                                             ByVal QtaTotRigheSped As Decimal, _
                                             ByVal ObjTarif As TariffaVettore, _
                                             ByVal HashProv As Dictionary(Of String, FunzioniAnagrafiche.Provincia), _
                                             ByRef ValoreTariffa As Decimal, _
                                             ByRef ValoreSpesaAccessoria As Decimal) _
                                             As Boolean

        ' Any error is logged with the current user and turned into False. Callers must check the
        ' return value, because the ByRef outputs may hold partial values.
        Try

            'RegioneSped
            Dim ProvinciaSped As String = ""
            Dim RegioneSped As String = ""

            'verifico provincia per recuperara la regione
            If NazSped = 82 AndAlso If(ProvSped, "").Trim <> "" Then
                If HashProv.ContainsKey(If(ProvSped, "").Trim) Then
                    RegioneSped = If(HashProv.Item(If(ProvSped, "").Trim).Regione, "").Trim
                    ProvinciaSped = If(ProvSped, "").Trim
                End If
            End If

            'destinazioni da calcolare e loro ordine 
            Dim DestinazioniDaControllo As New Dictionary(Of TipoDestinazione, String) From {{TipoDestinazione.Radiale, ""}, _
                                                                                             {TipoDestinazione.Cliesped, ClieSped}, _
                                                                                             {TipoDestinazione.Cliefatt, ClieFatt}, _
                                                                                             {TipoDestinazione.Provincia, ProvinciaSped}, _
                                                                                             {TipoDestinazione.Regione, RegioneSped}, _
                                                                                             {TipoDestinazione.Nazione, NazSped}}

            'calcolo dei controlli da fare e sommo i pallet 
            Dim PesoLordoTotale As Decimal = PesoLordo + PesoPallet

            'recupero di tutte le forzature del calcolo del peso lordo
            Dim ObjListaForzaturaCalcolo As List(Of ForzaturaCalcolo) = RecuperaForzatureCalcoli(dbDataRead, codVettore)
            If ObjListaForzaturaCalcolo Is Nothing Then Throw New Exception("er_RecuperaForzatureCalcoli_" & codVettore)

            'applicazione della forzatura (Controllo su expression) usata per il calcolo di "PesoLordoTotale"
            PesoLordoTotale = ApplicaForzatura(ObjListaForzaturaCalcolo, TipoControllo.Peso, PesoLordoTotale)
            If PesoLordoTotale = Decimal.MinValue Then Throw New Exception("er_ApplicaForzatura Peso")


            'controlli da verificare(get dati) e valore relativo
            Dim ControlliDaNonEscludere As New Dictionary(Of TipoControllo, Decimal) From {{TipoControllo.Quantita, QtaTotRigheSped}, _
                                                                                           {TipoControllo.Pallet, Pallet}, _
                                                                                           {TipoControllo.Colli, Colli}, _
                                                                                           {TipoControllo.Peso, PesoLordoTotale}, _
                                                                                           {TipoControllo.Volume, TotaleVolume}, _
                                                                                           {TipoControllo.PesoVolumetrico, TotaleVolume}}

            'Dichiaro le variabili temporanee ma le dimensiono nel ciclo più avanti
            Dim RigheTariffaControlliCalcolaDestinazioni As New Dictionary(Of TipoDestinazione, RigaTariffaVettore)
            Dim RigheTariffaControlliCalcolaDestinazioniPeso As New Dictionary(Of TipoDestinazione, RigaTariffaVettore)

            'calcolo scaglioni e destinazioni valide e raggruppare per ControlliPesantiDaNonEscludere: IMPORTANTE!!! il controllo sulle destinazioni viene fatto dopo aver elminato le cose non valide, quidni a partire dal solo controllo di peso e non dal peso lordo totale moltiplicato per tutte le quantità
            Dim RigheTariffaCalcolaStep1 As New Dictionary(Of TipoControllo, Dictionary(Of TipoDestinazione, RigaTariffaVettore))
            For Each itmControlliDaNonEscludere As KeyValuePair(Of TipoControllo, Decimal) In ControlliDaNonEscludere

                'calcolo del proprio scaglione e destinazione in base alle caratteristiche della tariffa
                RigheTariffaControlliCalcolaDestinazioni = CalcolaScaglioniValiditiAl(dbDataRead, ObjTarif.Chiave, dataSped, itmControlliDaNonEscludere.Key, itmControlliDaNonEscludere.Value, DestinazioniDaControllo)
                If RigheTariffaControlliCalcolaDestinazioni Is Nothing Then Throw New Exception("er_CalcolaScaglioniValiditiAl_" & itmControlliDaNonEscludere.Key & "_" & ObjTarif.Chiave & "_" & dataSped)

                'se la lista è valorizzata rappresenta il controllo da fare sulle destinazioni
                If RigheTariffaControlliCalcolaDestinazioni.Count > 0 Then RigheTariffaCalcolaStep1.Add(itmControlliDaNonEscludere.Key, RigheTariffaControlliCalcolaDestinazioni)

            Next
            'resetto valore di ritorno
            ValoreTariffa = 0

            'ciclo per ogni controllo trovator sopra con ciclo legati ai record trovati
            Dim PreferenzialeTrovato As Boolean = False
            Dim ValoreCalcolato As Decimal = 0
            Dim QtaControllo As Decimal = 0
            Dim NewPesoLordoTotperPesoVolv As Decimal = 0
            Dim RigaTariffaTmp As RigaTariffaVettore = Nothing
            For Each itmPeso As KeyValuePair(Of TipoControllo, Dictionary(Of TipoDestinazione, RigaTariffaVettore)) In RigheTariffaCalcolaStep1

                'assegno la relativa qty (na altra var per chiarezza)
                QtaControllo = ControlliDaNonEscludere.Item(itmPeso.Key)

                'controllo le DETINAZ. PREFERENZIALI sempre ma il valore solo se true è preferenziale
                '- ho trovato un valore qualsiasi e non è Preferenziale salato (ossia è falso), quindi salto
                '- se Trovato Preferenziale a True e la mia nuova riga non è preferenziale, quindi passo alla prossima riga
                For Each itm As TipoDestinazione In ORDINE_CONTROLLO_DESTINAZIONI
                    ' Destinations are tried in ORDINE_CONTROLLO_DESTINAZIONI order, and for
                    ' ordinary controls the first valid one stops the search. A destination
                    ' missing from the dictionary has no band for this control.
                    If itmPeso.Value.ContainsKey(itm) = False Then Continue For 'Destinazione non valida
                    RigaTariffaTmp = itmPeso.Value.Item(itm)
                    If PreferenzialeTrovato = True AndAlso RigaTariffaTmp.Preferenziale = False Then Continue For
                    PreferenzialeTrovato = RigaTariffaTmp.Preferenziale
                    Select Case RigaTariffaTmp.TipoValore
                        Case TipoValore.Fisso
                            ValoreCalcolato = RigaTariffaTmp.Valore
                        Case TipoValore.Coefficiente
                            ValoreCalcolato = QtaControllo * RigaTariffaTmp.Valore
                    End Select
                    ' For PesoVolumetrico the first valid destination also stops the search,
                    ' after computing the derived weight and filling
                    ' RigheTariffaControlliCalcolaDestinazioniPeso.
                    ' Example: volume 2 × coefficient 250 = 500, plus PesoPallet 20 = 520. The
                    ' forcing is applied to 520, and the weight bands are then looked up with the
                    ' result.
                    If itmPeso.Key = TipoControllo.PesoVolumetrico Then
                        'calcolo il peso lordo tot + PesoVolumetrico (totale volume) e tengo conto delle forzature di calcolo
                        NewPesoLordoTotperPesoVolv = ValoreCalcolato + PesoPallet
                        NewPesoLordoTotperPesoVolv = ApplicaForzatura(ObjListaForzaturaCalcolo, TipoControllo.Peso, NewPesoLordoTotperPesoVolv)
                        If NewPesoLordoTotperPesoVolv = Decimal.MinValue Then Throw New Exception("er_ApplicaForzatura Peso")
                        RigheTariffaControlliCalcolaDestinazioniPeso = CalcolaScaglioniValiditiAl(dbDataRead, ObjTarif.Chiave, dataSped, TipoControllo.Peso, NewPesoLordoTotperPesoVolv, DestinazioniDaControllo)
                        If RigheTariffaControlliCalcolaDestinazioniPeso Is Nothing Then Throw New Exception("er_CalcolaScaglioniValiditiAl_PESO_X_PESOVOLUMETRICO_" & ObjTarif.Chiave & "_" & dataSped)
                        Exit For
                    Else
                        'reimposto valore ritorno valore più alto
                        ValoreTariffa = Math.Max(ValoreTariffa, ValoreCalcolato)
                        Exit For
                    End If
                Next
            Next

            'passo di calcolo peso lordo x peso volumetrico
            If RigheTariffaControlliCalcolaDestinazioniPeso.Count > 0 Then
                For Each itm As TipoDestinazione In ORDINE_CONTROLLO_DESTINAZIONI
                    'gestione destuinazione
                    If RigheTariffaControlliCalcolaDestinazioniPeso.ContainsKey(itm) = False Then Continue For
                    RigaTariffaTmp = RigheTariffaControlliCalcolaDestinazioniPeso.Item(itm)
                    If PreferenzialeTrovato = True AndAlso RigaTariffaTmp.Preferenziale = False Then Continue For
                    PreferenzialeTrovato = RigaTariffaTmp.Preferenziale
                    Select Case RigaTariffaTmp.TipoValore
                        Case TipoValore.Fisso
                            ValoreCalcolato = RigaTariffaTmp.Valore
                        Case TipoValore.Coefficiente
                            ValoreCalcolato = NewPesoLordoTotperPesoVolv * RigaTariffaTmp.Valore
                    End Select
                    ValoreTariffa = Math.Max(ValoreTariffa, ValoreCalcolato)
                    Exit For
                Next
            End If

            'calcolo del % spese della tariffa di base
            Dim ValorePercentuale As Decimal = 0, percspese As Decimal = 0
            Dim obj_parameterValue As New Hashtable()
            Dim objParsAgg As New FunzioniParametriAggiuntivi(Me.Login)
            ' Only the last parameter set returned for the carrier is kept, because each iteration
            ' overwrites the previous one. Example: ValoreTariffa 60 with PERCSPESE 5 gives an
            ' accessory cost of 60 × 5 / 100 = 3.
            Dim obj_parameterValueArray As ArrayList = objParsAgg.RecuperaListaCampoValoreParametri(dbDataRead, "an_enti_pa", FunzioniParametriAggiuntivi.keyType.codice, If(codVettore, "").Trim, True, 0, "")
            For Each objHashParametri As Hashtable In DirectCast(obj_parameterValueArray, IEnumerable)
                obj_parameterValue = objHashParametri
            Next

            If obj_parameterValue IsNot Nothing Then

                Dim rEmu As System.Collections.IEnumerator = obj_parameterValue.GetEnumerator
                While rEmu.MoveNext
                    Select Case (rEmu.Current.key & "").trim
                        Case "PERCSPESE"
                            ' A PERCSPESE value that is non-numeric, zero or negative leaves the
                            ' percentage at 0, so no accessory cost is added.
                            If Decimal.TryParse((rEmu.Current.value & "").trim, percspese) Then
                                If percspese > 0 Then ValorePercentuale = percspese
                            End If
                            ' The search stops at the first PERCSPESE key. Other keys are ignored.
                            Exit While
                    End Select
                End While

            End If

            'calcolo della spesa accessoria
            ValoreSpesaAccessoria = (ValoreTariffa * ValorePercentuale) / 100

            'completato con successo
            Return True

        Catch ex As Exception

            'scrivo errore dentro log
            Utility.LogRecord(ex, Login.Utente)

            'finito con errore
            Return False

        End Try

    End Function

#End Region


#Region " Funzioni Private "

    ''' <summary>
    ''' Recupera le forzature di calcolo configurate per il vettore
    ''' </summary>
    Private Function RecuperaForzatureCalcoli(ByRef DBData As Odbc.OdbcConnection, ByVal CodVettore As String) As List(Of ForzaturaCalcolo)

        Try

            ' This reads every forcing row of the carrier for the current company or shared rows.
            ' The carrier code is passed through ValidateString before being placed in the SQL.
            Dim sSQL As String = "SELECT * FROM pw_conf_tarifvett WHERE (DITTA IS NULL OR DITTA = '' OR DITTA='" & If(Login.Azienda, "").Replace("'", "''") & "') AND (STATO IS NULL OR STATO = '') AND VETTORE = '" & Utility.ValidateString(If(CodVettore, "").Trim, TelnoVan.TelnoVan.MatchType.SqlString) & "'"
            Dim EnumRighe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, sSQL, Nothing)
            If EnumRighe Is Nothing Then Throw New Exception("er_RecuperaForzatureCalcoli " & CodVettore)

            Dim ListaForzature As New List(Of ForzaturaCalcolo)
            While EnumRighe.MoveNext
                ListaForzature.Add(New ForzaturaCalcolo(EnumRighe))
            End While

            ' A carrier with no forcing rows yields an empty list. Nothing is returned only on
            ' failure, and the caller treats that as an error.
            Return ListaForzature

        Catch ex As Exception

            'scrivo errore dentro log
            Utility.LogRecord(ex, Login.Utente)

            'finito con errore
            Return Nothing

        End Try

    End Function

#End Region

End Class
