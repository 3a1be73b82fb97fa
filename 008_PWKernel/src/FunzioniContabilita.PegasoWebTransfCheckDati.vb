' Checks whether one sales or purchase invoice can be transferred to general accounting, returning
' an empty string when every check passes or a short code for the first check that fails. It loads
' the invoice header and the customer or supplier record, resolves the accounting causale and
' checks that its sign fits the kind of document, then works out the accounting date from company
' parameters. Both branches feed a shared tail that checks the accounting and analytic locks for
' that date and queries dt_coge_lg for an existing registration. Any exception, including those
' the method raises itself for missing records, is logged and turned into "Errore generico".
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniContabilita

#Region "Pegaso Web Trasferimento"

    ''' <summary>
    ''' Validates one invoice before transfer. hashCausali must map each invoice causale code to its
    ''' sales or purchase causale object. NumeroFattura is filled from the header partway through,
    ''' before the date-lock and duplicate checks run.
    ''' </summary>
    Private Function PegasoWeb_Transf_CheckDati(ByRef DBdata As OdbcConnection, ByVal ChiaveFattura As Integer, ByVal hashCausali As SortedList,
                                          ByRef NumeroFattura As String, ByVal TipoFattura As TipoFattura) As String

        Try
            Dim htParametriCogeAziend As Generic.Dictionary(Of String, String) = Utility.GetParameters("Coge", "", True)
            Dim htParametriFattVendAziend As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneFattureVendita", "", True)
            Dim htParametriFattAcquistiAziend As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneFattureFornitore", "", True)

            Dim FunzioniFattureVendita As New FunzioniFattureVendita(Login)
            Dim FunzioniFattureFornitore As New FunzioniFattureFornitore(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            ' Accounting default values read once; only the checks for invoices still to be issued
            ' use them.
            Dim hashDef As Hashtable = FunzioniPegasoWeb.RecuperaHashValoriDefConta(DBdata)

            Dim TestataFatturaV As New PWKernel.FunzioniFattureVendita.TestataFatturaVendita
            Dim TestataFatturaAcq As New PWKernel.FunzioniFattureFornitore.TestataFatturaFornitore
            Dim objCausaleV As New PWKernel.FunzioniAnagrafiche.CausaleVendita
            Dim objCausaleF As New PWKernel.FunzioniAnagrafiche.CausaleAcquisto
            Dim objCausaleContab As New PWKernel.FunzioniAnagrafiche.CausaleContabile
            Dim Anagrafica As New PWKernel.FunzioniElementi.AnagraficaElementi
            Dim LocaEst As PWKernel.FunzioniAnagrafiche.LocaEst = PWKernel.FunzioniAnagrafiche.LocaEst.Nessuno
            Dim objNazione As New PWKernel.FunzioniAnagrafiche.Nazione
            ' Causale codes that take part in electronic invoicing; they decide
            ' StatoPresenzaFattEle for sales invoices.
            Dim ListaCausaliFattEle As ArrayList = FunzioniAnagrafiche.RecuperaListaCausaliFattEle(DBdata)
            Dim StatoPresenzaFattEle As FunzioniAnagraficheCoge.StatoPresenzaFattEle = FunzioniAnagraficheCoge.StatoPresenzaFattEle.NonImpostato
            Dim NumDocCoge As String = ""
            Dim CodEserCoge As Integer = 0
            Dim NumDoc As String = ""
            Dim DataDoc As Integer = 0
            ' Starting values that each branch overwrites with header data.
            Dim DataDocCoge As Integer = 0

            If TipoFattura = TipoFattura.Attiva Then 'fattura di vendita

                TestataFatturaV = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBdata, ChiaveFattura)
                ' A Chiave of zero or less means no header was found. The exception is caught
                ' below, so the caller only sees the generic error.
                If TestataFatturaV.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & ChiaveFattura)

                Anagrafica = FunzioniElementi.PrelevaAnagraficaElementi(DBdata, (TestataFatturaV.IntestatarioOriginale & "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                If (Anagrafica.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & (TestataFatturaV.IntestatarioOriginale & "").Trim)

                ' The customer needs financial attributes with a standard account. That same
                ' account is the CODCONTO of the duplicate search at the end.
                If Anagrafica.AttributiFinanziari.Codice <= 0 OrElse (Anagrafica.AttributiFinanziari.Codice > 0 AndAlso (Anagrafica.AttributiFinanziari.ContoStandard & "").Trim = "") Then
                    Return "er_nocontoele"
                Else
                    ' LocaEst is used only when the accounting causale is picked from
                    ' configuration. The company's own nation gives Locale; otherwise the nation
                    ' record's UE flag splits Cee from ExtraCee.
                    If Anagrafica.Nazione = Login.NazioneAzienda Then
                        LocaEst = PWKernel.FunzioniAnagrafiche.LocaEst.Locale
                    Else
                        objNazione = FunzioniAnagrafiche.RecuperaNazione(DBdata, Anagrafica.Nazione)
                        If objNazione.Codice <= 0 Then Throw New Exception("er_RecuperaNazione_" & Anagrafica.Nazione)
                        If objNazione.UE Then
                            LocaEst = PWKernel.FunzioniAnagrafiche.LocaEst.Cee
                        Else
                            LocaEst = PWKernel.FunzioniAnagrafiche.LocaEst.ExtraCee
                        End If
                    End If
                End If

                If Not hashCausali.ContainsKey(TestataFatturaV.Causale) Then Throw New Exception("er_hashCausali_" & TestataFatturaV.Causale)
                objCausaleV = hashCausali.Item(TestataFatturaV.Causale)

                If (objCausaleV.Codice & "").Trim = "" Then Throw New Exception("er_objCausaleV_" & TestataFatturaV.Causale)

                ' The result is Si only when three things hold: the causale is in the electronic
                ' list, the invoice state is neither null nor Esclusa, and the customer's PaPr is
                ' not Esonerato. Every other combination gives No.
                If ListaCausaliFattEle.Contains((objCausaleV.Codice & "").Trim) Then
                    If TestataFatturaV.StatoFattElettronica = FunzioniFattureVendita.StatoFatturazioneElettronica.null OrElse _
                    TestataFatturaV.StatoFattElettronica = FunzioniFattureVendita.StatoFatturazioneElettronica.Esclusa Then
                        StatoPresenzaFattEle = FunzioniAnagraficheCoge.StatoPresenzaFattEle.No
                    Else
                        If Anagrafica.AttributiFinanziari.PaPr <> FunzioniElementi.PaPr.Esonerato Then
                            StatoPresenzaFattEle = FunzioniAnagraficheCoge.StatoPresenzaFattEle.Si
                        Else
                            StatoPresenzaFattEle = FunzioniAnagraficheCoge.StatoPresenzaFattEle.No
                        End If
                    End If
                Else
                    StatoPresenzaFattEle = FunzioniAnagraficheCoge.StatoPresenzaFattEle.No
                End If

                ' An explicit fiscal causale on the sales causale wins. Otherwise the accounting
                ' causale is chosen from configuration by causale type, customer code, LocaEst and
                ' electronic-invoice state.
                If (objCausaleV.CausaleFiscale & "").Trim <> "" Then
                    objCausaleContab = FunzioniAnagrafiche.RecuperaCausaleContabile(DBdata, (objCausaleV.CausaleFiscale & "").Trim)
                Else
                    objCausaleContab = FunzioniAnagrafiche.RecuperaCausaleContDaConf(DBdata, PWKernel.FunzioniAnagrafiche.TipoCausale.Vendita,
                                                                                         (objCausaleV.TipoCausale & "").Trim,
                                                                                         (Anagrafica.Codice & "").Trim,
                                                                                         LocaEst, StatoPresenzaFattEle, False)
                End If
                If (objCausaleContab.Codice & "").Trim = "" Then Return "er_causalefiscfattura"

                ' For sales, a credit note must map to a negative-sign accounting causale and
                ' every other type to a positive one. The purchase branch uses the opposite
                ' pairing.
                If objCausaleV.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito AndAlso Not objCausaleContab.Segno = FunzioniAnagrafiche.SegnoCausale.Negativo Then
                    Return "er_coerenzacausali"
                ElseIf objCausaleV.TipoCausale <> FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito AndAlso Not objCausaleContab.Segno = FunzioniAnagrafiche.SegnoCausale.Positivo Then
                    Return "er_coerenzacausali"
                End If

                ' The competence date is the default. It is kept when DATACOMPIVACOGE is missing,
                ' blank, or has a value not listed below.
                DataDocCoge = TestataFatturaV.DataCompetenza


                ' "-1" and "2" both give the competence date; "0" gives the invoice date.
                If htParametriFattVendAziend.ContainsKey("DATACOMPIVACOGE") AndAlso (htParametriFattVendAziend("DATACOMPIVACOGE") & "").Trim <> "" Then
                    Dim par As String = (htParametriFattVendAziend("DATACOMPIVACOGE") & "").Trim
                    If par = "-1" Then ' Competenza
                        DataDocCoge = TestataFatturaV.DataCompetenza
                    ElseIf par = "0" Then ' Fattura
                        DataDocCoge = TestataFatturaV.DataFattura
                    ElseIf par = "2" Then 'Competenza
                        DataDocCoge = TestataFatturaV.DataCompetenza
                    End If
                End If

                NumeroFattura = TestataFatturaV.NumeroFattura
                NumDocCoge = TestataFatturaV.NumeroFattura
                ' Holds the full yyyyMMdd invoice date. Only its first four digits are used, as
                ' the year range of the duplicate query.
                CodEserCoge = TestataFatturaV.DataFattura
                DataDoc = TestataFatturaV.DataFattura
                ' Dates are yyyyMMdd numbers. ParseExact throws on any value that is not a valid
                ' date in that form, which ends in the generic error.
                Dim dtParReg As Date = Date.ParseExact(TestataFatturaV.DataFattura.ToString, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())

                ' Starts equal to the invoice date, so the years can only differ for an invoice to
                ' be issued whose DataFattDaEmettere falls in another year.
                Dim dtParRegFine As Date = dtParReg
                If TestataFatturaV.FattDaEmettere Then
                    dtParRegFine = Date.ParseExact(TestataFatturaV.DataFattDaEmettere.ToString, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())
                End If

                ' Invoices to be issued need the CAUSCONTFATTDAEMET default plus one account
                ' default. The account depends on credit note versus invoice and on whether the
                ' two dates share a year. For example, invoice 20241215 with DataFattDaEmettere
                ' 20250110 needs CONTOFATTDAEMETLP, while two dates in the same year need
                ' CONTOFATTDAEMET.
                If TestataFatturaV.FattDaEmettere Then
                    If Not hashDef.ContainsKey("CAUSCONTFATTDAEMET") OrElse (hashDef.ContainsKey("CAUSCONTFATTDAEMET") AndAlso
                                                                        (hashDef("CAUSCONTFATTDAEMET") & "").trim = "") Then
                        Return "at_causcontfattdaemettere"
                    End If

                    If dtParReg.Year <> dtParRegFine.Year Then
                        If objCausaleV.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                            ' The Then branch is empty on purpose: a non-blank value passes,
                            ' anything else returns the warning code.
                            If hashDef.ContainsKey("CONTONOTEDAEMETLP") AndAlso
                            (hashDef("CONTONOTEDAEMETLP") & "").trim <> "" Then
                            Else
                                Return "at_contonotedaemettere"
                            End If
                        Else
                            If hashDef.ContainsKey("CONTOFATTDAEMETLP") AndAlso
                            (hashDef("CONTOFATTDAEMETLP") & "").trim <> "" Then
                            Else
                                Return "at_contofattdaemettere"
                            End If
                        End If
                    Else
                        If objCausaleV.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                            If hashDef.ContainsKey("CONTONOTEDAEMET") AndAlso
                            (hashDef("CONTONOTEDAEMET") & "").trim <> "" Then
                            Else
                                Return "at_contonotedaemettere"
                            End If
                        Else
                            If hashDef.ContainsKey("CONTOFATTDAEMET") AndAlso
                            (hashDef("CONTOFATTDAEMET") & "").trim <> "" Then
                            Else
                                Return "at_contofattdaemettere"
                            End If
                        End If
                    End If
                End If

            ElseIf TipoFattura = TipoFattura.Passiva Then 'Fattura di acquisto da pegaso

                TestataFatturaAcq = FunzioniFattureFornitore.RecuperaTestataFatturaFornitore(DBdata, ChiaveFattura)
                ' Same not-found rule as the sales header.
                If TestataFatturaAcq.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaFornitore_" & ChiaveFattura)

                Anagrafica = FunzioniElementi.PrelevaAnagraficaElementi(DBdata, (TestataFatturaAcq.CodiceElemento & "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                If (Anagrafica.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & (TestataFatturaAcq.CodiceElemento & "").Trim)

                ' The same account requirement as for sales. Suppliers get no LocaEst or
                ' electronic-invoice classification.
                If Anagrafica.AttributiFinanziari.Codice <= 0 OrElse (Anagrafica.AttributiFinanziari.Codice > 0 AndAlso (Anagrafica.AttributiFinanziari.ContoStandard & "").Trim = "") Then
                    Return "er_nocontoele"
                End If

                If Not hashCausali.ContainsKey(TestataFatturaAcq.Causale) Then Throw New Exception("er_hashCausali_" & TestataFatturaAcq.Causale)
                objCausaleF = hashCausali.Item(TestataFatturaAcq.Causale)

                ' The purchase accounting causale comes straight from the header's CausCont, with
                ' no configuration fallback.
                objCausaleContab = FunzioniAnagrafiche.RecuperaCausaleContabile(DBdata, (TestataFatturaAcq.CausCont & "").Trim)

                If (objCausaleContab.Codice & "").Trim = "" Then Return "er_causalefiscfattura"

                ' Both purchase credit note types must map to a positive sign; every other
                ' purchase type must map to a negative one.
                If (objCausaleF.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCredFornitoreServizi OrElse
                    objCausaleF.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCreditoFornitore) AndAlso
                Not objCausaleContab.Segno = FunzioniAnagrafiche.SegnoCausale.Positivo Then
                    Return "er_coerenzacausali"
                ElseIf objCausaleF.TipoCausale <> PWKernel.FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCredFornitoreServizi AndAlso
                    objCausaleF.TipoCausale <> PWKernel.FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCreditoFornitore AndAlso
                    Not objCausaleContab.Segno = FunzioniAnagrafiche.SegnoCausale.Negativo Then
                    Return "er_coerenzacausali"
                End If


                Dim dt As Date = Date.ParseExact(TestataFatturaAcq.DataRegistrazione.ToString, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())
                Dim dtFatt As Date = Date.ParseExact(TestataFatturaAcq.Data.ToString, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())

                ' Only a starting value; every branch below replaces it.
                DataDocCoge = TestataFatturaAcq.DataCompetenza

                ' When registration and invoice fall in different calendar years, the registration
                ' date is used and no parameter is read.
                If dt.Year <> dtFatt.Year Then
                    DataDocCoge = TestataFatturaAcq.DataRegistrazione
                Else
                    ' Boolean.Parse throws on text other than True or False, which ends in the
                    ' generic error. When the value is true, a registration by the 15th of the
                    ' next month gives the last day of the invoice month. A later registration
                    ' gives the last day of the registration month. Example: invoice 20240320
                    ' registered 20240412 stays under 20240415, so DataDocCoge becomes 20240331.
                    If Login.ParametriAziendali.ContainsKey("DATAREGFUORILEGGE") AndAlso
                    (Login.ParametriAziendali("DATAREGFUORILEGGE") & "").Trim <> "" AndAlso
                    Boolean.Parse(Login.ParametriAziendali("DATAREGFUORILEGGE")) Then
                        ' The limit is the yyyyMM15 of the month after the invoice, built as text.
                        ' AddMonths moves December into January of the next year, so 20231220
                        ' gives 20240115.
                        If TestataFatturaAcq.DataRegistrazione <= dtFatt.AddMonths(1).Year & dtFatt.AddMonths(1).Month.ToString.PadLeft(2, "0") & "15" Then 'se annotata entro il 15 del mese successivo
                            DataDocCoge = dtFatt.Year & dtFatt.Month.ToString.PadLeft(2, "0") & Date.DaysInMonth(dtFatt.Year, dtFatt.Month).ToString.PadLeft(2, "0")
                        Else
                            DataDocCoge = dt.Year & dt.Month.ToString.PadLeft(2, "0") & Date.DaysInMonth(dt.Year, dt.Month).ToString.PadLeft(2, "0")
                        End If
                    Else
                        ' A missing or blank DATACOMPIVACOGE falls through to the registration
                        ' date.
                        If htParametriFattAcquistiAziend.ContainsKey("DATACOMPIVACOGE") AndAlso (htParametriFattAcquistiAziend("DATACOMPIVACOGE") & "").Trim <> "" Then
                            Dim par As String = (htParametriFattAcquistiAziend("DATACOMPIVACOGE") & "").Trim
                            If par = "-1" OrElse par = "0" Then 'data fattura
                                DataDocCoge = TestataFatturaAcq.Data
                            ElseIf par = "1" Then ' data registrazione
                                DataDocCoge = TestataFatturaAcq.DataRegistrazione
                            ElseIf par = "3" OrElse par = "2" Then 'data registrazione, sennò data fattura se entro 10 del mese successivo all'anno solare
                                ' The limit here is the 10th of the next month. Invoice 20240131
                                ' gives 20240210: registration 20240208 keeps the invoice date,
                                ' while 20240212 takes the registration date.
                                If TestataFatturaAcq.DataRegistrazione <= dtFatt.AddMonths(1).Year & dtFatt.AddMonths(1).Month.ToString.PadLeft(2, "0") & "10" Then
                                    DataDocCoge = TestataFatturaAcq.Data
                                Else
                                    DataDocCoge = TestataFatturaAcq.DataRegistrazione
                                End If
                            ElseIf par = "5" Then 'data fattura, sennò data registrazione se entro il 15 del mese successivo all'anno solare
                                If TestataFatturaAcq.DataRegistrazione <= dtFatt.AddMonths(1).Year & dtFatt.AddMonths(1).Month.ToString.PadLeft(2, "0") & "15" Then
                                    DataDocCoge = TestataFatturaAcq.Data
                                Else
                                    DataDocCoge = TestataFatturaAcq.DataRegistrazione
                                End If
                            ElseIf par = "6" Then 'data fattura ultimo giorno del mese se entro il 15 del mese successivo all'anno solare
                                ' Value "6" always takes the last day of the registration month,
                                ' with no 15th comparison.
                                DataDocCoge = dt.Year & dt.Month.ToString.PadLeft(2, "0") & Date.DaysInMonth(dt.Year, dt.Month).ToString.PadLeft(2, "0")
                            ElseIf par = "4" Then 'data registrazione ultimo giorno del mese se entro il 15 del mese successivo all'anno solare
                                If TestataFatturaAcq.DataRegistrazione <= dtFatt.AddMonths(1).Year & dtFatt.AddMonths(1).Month.ToString.PadLeft(2, "0") & "15" Then 'se annotata entro il 15 del mese successivo
                                    DataDocCoge = dtFatt.Year & dtFatt.Month.ToString.PadLeft(2, "0") & Date.DaysInMonth(dtFatt.Year, dtFatt.Month).ToString.PadLeft(2, "0")
                                Else
                                    DataDocCoge = dt.Year & dt.Month.ToString.PadLeft(2, "0") & Date.DaysInMonth(dt.Year, dt.Month).ToString.PadLeft(2, "0")
                                End If
                            End If
                        Else 'data registrazione
                            DataDocCoge = TestataFatturaAcq.DataRegistrazione
                        End If
                    End If
                End If

                ' The document number comes from the header Numero. The exercise and document date
                ' both come from the invoice date.
                NumeroFattura = TestataFatturaAcq.Numero
                NumDocCoge = TestataFatturaAcq.Numero
                CodEserCoge = TestataFatturaAcq.Data
                DataDoc = TestataFatturaAcq.Data
            End If

            ' Shared checks start here. The lock test uses the IVA register of the accounting
            ' causale, and any return value other than the four listed counts as no lock.
            Dim tmp As String = IsDataCogeBloccata(DBdata, UtenteCogeSbloccato, DataDoc, 0, (objCausaleContab.CodRegIva & "").Trim(), DataDocCoge)
            If tmp = "bloccocoge" Then
                Return "at_dataminblocco"
            ElseIf tmp = "giornaledef" Then
                Return "at_giornaledef"
            ElseIf tmp = "registrodef" Then
                Return "at_stampatoregistro"
            ElseIf tmp = "errore" Then
                Return "at_controllodatacoge"
            End If

            ' The analytic lock is checked only when the accounting causale does not exclude
            ' analytic accounting.
            If Not objCausaleContab.EscludiAnalitica Then
                If IsDataCoanBloccata(UtenteCogeSbloccato, DataDoc, DataDocCoge) Then Return "er_databloccocoan"
            End If

            ' Counts existing registrations with the same number, accounting causale and account
            ' in the same calendar year. Rows for this company and rows with no company both
            ' count.
            Dim Sql As String = "Select COUNT(*) FROM dt_coge_lg WHERE (DITTA Is NULL Or DITTA='' OR DITTA=?)"
            Sql &= " AND NUMDOC=?"
            ' Example: CodEserCoge 20240315 restricts DATADOC to 20240101 through 20241231.
            Sql &= " AND DATADOC>=" & CodEserCoge.ToString.Substring(0, 4) & "0101 AND DATADOC<=" & CodEserCoge.ToString.Substring(0, 4) & "1231"
            Sql &= " AND CAUSCONT=?"
            Sql &= " AND CODCONTO=?"

            ' ODBC binds ? placeholders by position, not by name. The four AddWithValue calls must
            ' stay in the order the placeholders appear.
            Using CMDChk As New OdbcCommand(Sql, DBdata)
                CMDChk.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                CMDChk.Parameters.AddWithValue("@NUMDOC", (NumDocCoge & "").Trim)
                CMDChk.Parameters.AddWithValue("@CAUSCONT", (objCausaleContab.Codice & "").Trim)
                CMDChk.Parameters.AddWithValue("@CODCONTO", (Anagrafica.AttributiFinanziari.ContoStandard & "").Trim)
                ' Any matching row means the invoice is already registered.
                If CMDChk.ExecuteScalar > 0 Then Return "er_regpresenteincoge"
            End Using

            ' An empty string tells the caller that every check passed.
            Return ""

        Catch ex As Exception
            ' Thrown codes such as er_hashCausali_ reach only the log; the caller receives "Errore
            ' generico".
            Utility.LogRecord(ex, "PegasoWeb_Transf_CheckDati")
            Return "Errore generico"
        End Try

    End Function

#End Region

End Class
