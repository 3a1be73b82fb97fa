' Edits one row of a supplier invoice and carries the change through to the records that depend on
' it, all inside the caller's ODBC connection and transaction. The function first reads the row as
' stored and computes the new totals in invoice currency and in company currency. It compares them
' with the stored values to decide whether the payment deadlines and the header must be
' recomputed, and then writes the row. After that it updates, in this order, the linked purchase
' or subcontract order row, the linked delivery-note row, the invoice header, the fixed-asset cost
' records, and any cost distributions where the row is origin or destination. Any failed step
' throws, is logged, and makes the function return False; committing or rolling back the
' transaction is left to the caller.
Imports System.Data.Odbc
Imports System.Web
Imports TelnoVan.TelnoVan
Imports PWKernel.PWErrors

Partial Public Class FunzioniFattureFornitore

#Region "Modifica Riga Fattura"

    ''' <summary>
    ''' Returns True only if every step below finishes; any exception is caught, logged and turned
    ''' into False, and the partial writes stay in DBdataTran. PrezzoInValutaFattura is a unit price
    ''' in invoice currency, and Cambio divides it to get the company-currency price. If Cambio is
    ''' zero, the Double division gives an infinite value, the conversion to Decimal at the totals
    ''' fails, and the call returns False. DescProdotto may be replaced inside when the linked order
    ''' row's product or expense item changes.
    ''' </summary>
    Public Function ModificaRigaFatturaFornitore(ByRef DBdata As OdbcConnection,
                                                 ByRef DBdataTran As OdbcTransaction,
                                                 ByVal ChiaveRiga As Integer,
                                                 ByVal Prodotto As String,
                                                 ByVal Quantita As Double,
                                                 ByVal Valuta As String,
                                                 ByVal Cambio As Decimal,
                                                 ByVal PrezzoInValutaFattura As Double,
                                                 ByVal AggiornaTestataFattura As Boolean,
                                                 ByVal AggiornaAvanzamentoTestataOrdine As Boolean,
                                                 ByVal AggiornaAvanzamentoTestataDDT As Boolean,
                                                 ByVal CodiceIva As String,
                                                 ByVal DescProdotto As String,
                                                 ByVal aggFlagStampato As Boolean,
                                                 ByVal Omaggio As Boolean,
                                                 ByVal ContoStandard As String,
                                                 ByVal CentroCosto As String,
                                                 ByVal VoceCosto As String,
                                                 ByVal Magazzino As String,
                                                 ByVal DataCompetenzaRiga As Integer,
                                                 Optional ByVal AbilitaModficaDistribuzione As Boolean = True) As Boolean

        Try
            ' These helpers are all built from the same Login, so lookups and writes in other
            ' modules run for the same user and company as this call.
            Dim FunzioniProdotto As New FunzioniProdotti(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim FunzioniOrdiniAcquisto As New FunzioniOrdiniAcquisto(Login)
            Dim FunzioniOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Login)

            ' These flags are handed to AggiornaTestataFatturaFornitore so the header recompute
            ' only redoes deadlines or header totals when something relevant changed.
            Dim ModificaTestata As Boolean = False
            Dim ModificaScadenze As Boolean = False

            Dim Stringa As String = ""
            Dim MyCommand As OdbcCommand = Nothing

            Dim RigaFatturaPrecedente As RigaFattura

            ' The stored row is read before ModificaRigaFatturaFornitore_Dati overwrites it. Every
            ' later comparison (prices, VAT code, product, quantity, distributions) uses these old
            ' values, so this read must stay first.
            RigaFatturaPrecedente = RecuperaRigaFatturaFornitore(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            ' A key of zero or less is how the lookup reports that the row was not found.
            If RigaFatturaPrecedente.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaFatturaFornitore")
            End If

            'Preleva l'anagrafica fornitore
            Dim DatiConto As FunzioniElementi.AnagraficaElementi

            ' The supplier record is needed later only for its code, which selects the
            ' supplier-specific product description; addresses and the other optional parts are
            ' not loaded.
            DatiConto = FunzioniElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, RigaFatturaPrecedente.CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)

            If DatiConto.Codice = "" Then
                Throw New Exception("Er_PrelevaAnagraficaElementi_" & RigaFatturaPrecedente.CodiceElemento)
            End If

            Dim PrezzoInValutaDiAziendaUnitario As Double
            Dim PrezzoInValutaDiAzienda As Decimal
            Dim PrezzoInValutaFatturaTotale As Decimal

            ' Worked example: unit price 10 in invoice currency, Cambio 2, Quantita 3 gives a
            ' company unit price of 5, an invoice-currency total of 30 and a company-currency
            ' total of 15. The two totals are stored as Decimal so they can be compared exactly
            ' with VaTot and VaTotVA.
            PrezzoInValutaDiAziendaUnitario = PrezzoInValutaFattura / Convert.ToDouble(Cambio)
            PrezzoInValutaFatturaTotale = PrezzoInValutaFattura * Quantita
            PrezzoInValutaDiAzienda = PrezzoInValutaDiAziendaUnitario * Quantita

            ' Deadlines depend on amounts, currency, VAT, the free-goods flag and the standard
            ' account, so any difference in these asks for the deadlines to be rebuilt.
            If Valuta <> RigaFatturaPrecedente.Valuta Or Cambio <> RigaFatturaPrecedente.Cambio _
                Or PrezzoInValutaFatturaTotale <> RigaFatturaPrecedente.VaTot Or PrezzoInValutaDiAzienda <> RigaFatturaPrecedente.VaTotVA _
                Or CodiceIva <> RigaFatturaPrecedente.CodiceIva Or Omaggio <> RigaFatturaPrecedente.Omaggio _
                Or ContoStandard <> RigaFatturaPrecedente.ContoStandard Then
                ModificaScadenze = True
            End If

            ' The header check uses the same conditions plus cost centre and cost item. So every
            ' change that sets ModificaScadenze also sets ModificaTestata, but a change of only
            ' cost centre or cost item touches the header and not the deadlines.
            If Valuta <> RigaFatturaPrecedente.Valuta Or Cambio <> RigaFatturaPrecedente.Cambio _
                Or PrezzoInValutaFatturaTotale <> RigaFatturaPrecedente.VaTot Or PrezzoInValutaDiAzienda <> RigaFatturaPrecedente.VaTotVA _
                Or CodiceIva <> RigaFatturaPrecedente.CodiceIva Or Omaggio <> RigaFatturaPrecedente.Omaggio _
                Or ContoStandard <> RigaFatturaPrecedente.ContoStandard Or CentroCosto <> RigaFatturaPrecedente.CentroDiCosto _
                Or VoceCosto <> RigaFatturaPrecedente.VoceDiCosto Then
                ModificaTestata = True
            End If

            ' The row type is taken from the stored row, so an edit can never change a row's type;
            ' both unit prices and both totals are written together.
            If ModificaRigaFatturaFornitore_Dati(DBdata, DBdataTran, ChiaveRiga, RigaFatturaPrecedente.TipoRiga, Prodotto, Quantita,
                                                 Valuta, Cambio, PrezzoInValutaDiAziendaUnitario, PrezzoInValutaFattura, CodiceIva, PrezzoInValutaFatturaTotale, PrezzoInValutaDiAzienda,
                                                 DescProdotto, Omaggio, ContoStandard, CentroCosto, VoceCosto, Magazzino, DataCompetenzaRiga) = False Then
                Throw New Exception("er_ModificaRigaFatturaFornitore_Dati")
            End If

            'Modifica della riga ordine collegata
            If RigaFatturaPrecedente.ChiaveRigaOrdine > 0 AndAlso RigaFatturaPrecedente.TipoOrdine = TipoOrdine.Acquisto Then
                Dim RigaOrdAcq As FunzioniOrdiniAcquisto.RigaOrdineAcquisto
                RigaOrdAcq = FunzioniOrdiniAcquisto.RecuperaRigaOrdineAcquisto(DBdata, DBdataTran, RigaFatturaPrecedente.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

                ' The order row must exist, otherwise the link is treated as broken and the whole
                ' edit fails.
                If RigaOrdAcq.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaRigaOrdineAcquisto_" & RigaFatturaPrecedente.ChiaveRigaOrdine)
                End If

                Dim NumRichiesteElaborate As Integer = 0

                ' Only the product code, unit and description columns of the order row are synced
                ' here. Invoiced quantities and amounts on the order are recomputed afterwards by
                ' aggAvanzFattRigaOrdAcq.
                Select Case RigaOrdAcq.TipoRiga
                    'Riga prodotto
                    Case TipoRigaCicloAttivo.Prodotto
                        ' Spaces are trimmed before comparing, so a code that differs only by
                        ' padding does not trigger the update.
                        If Trim(RigaFatturaPrecedente.Prodotto) <> Trim(Prodotto) Then

                            Dim DatiProdotto As FunzioniProdotti.Prodotto = FunzioniProdotto.PrelevaProdotto(DBdata, DBdataTran, Prodotto, True, True)

                            If Trim(DatiProdotto.Codice) = "" Then
                                Throw New Exception("er_PrelevaProdotto_" & Prodotto)
                            End If

                            Dim UM As String = DatiProdotto.UnitaMisura

                            ' The description is replaced by the one for this product and this
                            ' supplier in the passive cycle; "er_description" is the value the
                            ' lookup returns when it fails.
                            DescProdotto = FunzioniProdotto.RecuperaDescrizioneProdotto(DBdata, DBdataTran, DatiProdotto.Codice, DatiConto.Codice, FunzioniProdotti.TipoDesc.CicloPassivo)

                            If DescProdotto = "er_description" Then
                                Throw New Exception("er_RecuperaDescrizioneProdotto_" & DatiProdotto.Codice & "_" & DatiConto.Codice & "_Passivo_Generica")
                            End If

                            ' Text values are embedded as literals after Utility.ValidateString
                            ' with MatchType.Sql, while the key is numeric and concatenated
                            ' directly.
                            Stringa = " UPDATE dt_ordacq_rows SET"
                            Stringa &= " CODICEPRODOTTO='" & Utility.ValidateString(Prodotto & "", MatchType.Sql) & "',"
                            Stringa &= " UM='" & Utility.ValidateString(UM & "", MatchType.Sql) & "',"
                            Stringa &= " DESCPRODOTTO='" & Utility.ValidateString(DescProdotto & "", MatchType.Sql) & "'"
                            Stringa &= " WHERE CHIAVE=" & RigaOrdAcq.Chiave

                            MyCommand = New OdbcCommand(Stringa, DBdata, DBdataTran)

                            ' Exactly one row must be affected; zero or several means the key did
                            ' not match as expected and the edit is aborted.
                            If MyCommand.ExecuteNonQuery() <> 1 Then
                                Throw New Exception("er_ModificaRigaordineAcquisto_Dati_KROw_" & RigaOrdAcq.Chiave)
                            End If
                        End If
                    ' Description-only row types copy just the text, compared with spaces trimmed,
                    ' because they have no product code or unit.
                    Case TipoRigaCicloAttivo.Messa_incolonna_descrizione, TipoRigaCicloAttivo.Pagina_libera, TipoRigaCicloAttivo.Commento_libero
                        If Trim(RigaFatturaPrecedente.DescProdotto) <> Trim(DescProdotto) Then

                            Stringa = " UPDATE dt_ordacq_rows SET"
                            Stringa &= " DESCPRODOTTO='" & Utility.ValidateString(DescProdotto & "", MatchType.Sql) & "'"
                            Stringa &= " WHERE CHIAVE=" & RigaOrdAcq.Chiave

                            MyCommand = New OdbcCommand(Stringa, DBdata, DBdataTran)

                            If MyCommand.ExecuteNonQuery() <> 1 Then
                                Throw New Exception("er_ModificaRigaordineAcquisto_Dati_KROw_" & RigaOrdAcq.Chiave)
                            End If
                        End If

                    ' For expense rows the code is looked up as an expense item, and its own
                    ' description replaces DescProdotto; no unit is written.
                    Case TipoRigaCicloAttivo.VoceSpesa
                        If Trim(RigaFatturaPrecedente.Prodotto) <> Trim(Prodotto) Then

                            Dim DatiProdotto As FunzioniAnagrafiche.VoceDiSpesa = FunzioniAnagrafiche.RecuperaVoceDiSpesa(DBdata, DBdataTran, Prodotto)

                            If Trim(DatiProdotto.Codice) = "" Then
                                Throw New Exception("er_RecuperaVoceDiSpesa_" & Prodotto)
                            End If

                            DescProdotto = DatiProdotto.Descrizione

                            Stringa = " UPDATE dt_ordacq_rows SET"
                            Stringa &= " CODICEPRODOTTO='" & Utility.ValidateString(Prodotto & "", MatchType.Sql) & "',"
                            Stringa &= " DESCPRODOTTO='" & Utility.ValidateString(DescProdotto & "", MatchType.Sql) & "'"
                            Stringa &= " WHERE CHIAVE=" & RigaOrdAcq.Chiave

                            MyCommand = New OdbcCommand(Stringa, DBdata, DBdataTran)

                            If MyCommand.ExecuteNonQuery() <> 1 Then
                                Throw New Exception("er_ModificaRigaordineAcquisto_Dati_KROw_" & RigaOrdAcq.Chiave)
                            End If
                        End If
                End Select

                ' Recomputes how much of the order row is invoiced, and optionally the order
                ' header, now that the invoice row holds its new values.
                If FunzioniOrdiniAcquisto.aggAvanzFattRigaOrdAcq(DBdata, DBdataTran, RigaFatturaPrecedente.ChiaveRigaOrdine, AggiornaAvanzamentoTestataOrdine) = False Then
                    Throw New Exception("er_aggAvanzFattRigaOrdAcq")
                End If

            ElseIf RigaFatturaPrecedente.ChiaveRigaOrdine > 0 AndAlso RigaFatturaPrecedente.TipoOrdine = TipoOrdine.Lavoro Then

                Dim RigaOrdCdL As FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro
                RigaOrdCdL = FunzioniOrdiniContoLavoro.RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran, RigaFatturaPrecedente.ChiaveRigaOrdine, False, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

                If RigaOrdCdL.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaRigaOrdineContoLavoro_" & RigaFatturaPrecedente.ChiaveRigaOrdine)
                End If

                Dim NumRichiesteElaborate As Integer = 0
                Select Case RigaOrdCdL.TipoRiga
                    'Riga prodotto
                    Case TipoRigaCicloAttivo.Prodotto
                        If Trim(RigaFatturaPrecedente.Prodotto) <> Trim(Prodotto) Then

                            Dim DatiProdotto As FunzioniProdotti.Prodotto = FunzioniProdotto.PrelevaProdotto(DBdata, DBdataTran, Prodotto, True, True)

                            If Trim(DatiProdotto.Codice) = "" Then
                                Throw New Exception("er_PrelevaProdotto_" & Prodotto)
                            End If

                            Dim UM As String = DatiProdotto.UnitaMisura

                            DescProdotto = FunzioniProdotto.RecuperaDescrizioneProdotto(DBdata, DBdataTran, DatiProdotto.Codice, DatiConto.Codice, FunzioniProdotti.TipoDesc.CicloPassivo)

                            If DescProdotto = "er_description" Then
                                Throw New Exception("er_RecuperaDescrizioneProdotto_" & DatiProdotto.Codice & "_" & DatiConto.Codice & "_Passivo_Generica")
                            End If

                            Stringa = " UPDATE dt_ordter_rows SET"
                            Stringa &= " CODICEPRODOTTO='" & Utility.ValidateString(Prodotto & "", MatchType.Sql) & "',"
                            Stringa &= " UM='" & Utility.ValidateString(UM & "", MatchType.Sql) & "',"
                            Stringa &= " DESCPRODOTTO='" & Utility.ValidateString(DescProdotto & "", MatchType.Sql) & "'"
                            Stringa &= " WHERE CHIAVE=" & RigaOrdCdL.Chiave

                            MyCommand = New OdbcCommand(Stringa, DBdata, DBdataTran)

                            If MyCommand.ExecuteNonQuery() <> 1 Then
                                Throw New Exception("er_ModificaRigaordineTerzista_Dati_KROw_" & RigaOrdCdL.Chiave)
                            End If
                        End If
                    Case TipoRigaCicloAttivo.Messa_incolonna_descrizione, TipoRigaCicloAttivo.Pagina_libera, TipoRigaCicloAttivo.Commento_libero
                        If Trim(RigaFatturaPrecedente.DescProdotto) <> Trim(DescProdotto) Then

                            Stringa = " UPDATE dt_ordter_rows SET"
                            Stringa &= " DESCPRODOTTO='" & Utility.ValidateString(DescProdotto & "", MatchType.Sql) & "'"
                            Stringa &= " WHERE CHIAVE=" & RigaOrdCdL.Chiave

                            MyCommand = New OdbcCommand(Stringa, DBdata, DBdataTran)

                            If MyCommand.ExecuteNonQuery() <> 1 Then
                                Throw New Exception("er_ModificaRigaordineTerzista_Dati_KROw_" & RigaOrdCdL.Chiave)
                            End If
                        End If
                    Case TipoRigaCicloAttivo.VoceSpesa
                        If Trim(RigaFatturaPrecedente.Prodotto) <> Trim(Prodotto) Then

                            Dim DatiProdotto As FunzioniAnagrafiche.VoceDiSpesa = FunzioniAnagrafiche.RecuperaVoceDiSpesa(DBdata, DBdataTran, Prodotto)

                            If Trim(DatiProdotto.Codice) = "" Then
                                Throw New Exception("er_RecuperaVoceDiSpesa_" & Prodotto)
                            End If

                            DescProdotto = DatiProdotto.Descrizione

                            Stringa = " UPDATE dt_ordter_rows SET"
                            Stringa &= " CODICEPRODOTTO='" & Utility.ValidateString(Prodotto & "", MatchType.Sql) & "',"
                            Stringa &= " DESCPRODOTTO='" & Utility.ValidateString(DescProdotto & "", MatchType.Sql) & "'"
                            Stringa &= " WHERE CHIAVE=" & RigaOrdCdL.Chiave

                            MyCommand = New OdbcCommand(Stringa, DBdata, DBdataTran)

                            If MyCommand.ExecuteNonQuery() <> 1 Then
                                Throw New Exception("er_ModificaRigaordineTerzista_Dati_KROw_" & RigaOrdCdL.Chiave)
                            End If
                        End If
                End Select

                ' Same progress recompute as for purchases, on the subcontract order row.
                If FunzioniOrdiniContoLavoro.aggAvanzFattRigaOrdTer(DBdata, DBdataTran, RigaFatturaPrecedente.ChiaveRigaOrdine, AggiornaAvanzamentoTestataOrdine) = False Then
                    Throw New Exception("er_aggAvanzFattRigaOrdTer")
                End If
            End If

            ' The delivery-note link is tested with a non-zero key, unlike the order link, which
            ' needs a positive key.
            If RigaFatturaPrecedente.ChiaveRigaDDT <> 0 Then

                Dim FunzioneDDTFornitore As New FunzioniDDTFornitore(Login)

                ' The new unit price is pushed to the delivery-note row in both invoice and
                ' company currency, using the same Cambio as the invoice row.
                If FunzioneDDTFornitore.ModificaPrezzoRigaDDTFornitore(DBdata, DBdataTran, RigaFatturaPrecedente.ChiaveRigaDDT, Valuta, Cambio, PrezzoInValutaFattura, PrezzoInValutaDiAziendaUnitario, True, True) = False Then
                    Throw New Exception("er_ModificaPrezzoRigaDDTFornitore_" & RigaFatturaPrecedente.ChiaveRigaDDT)
                End If

                ' After the price change, the invoiced progress of the delivery-note row, and
                ' optionally its header, is recomputed.
                If FunzioneDDTFornitore.aggAvanzFattRigaDDT(DBdata, DBdataTran, RigaFatturaPrecedente.ChiaveRigaDDT, AggiornaAvanzamentoTestataDDT) = False Then
                    Throw New Exception("er_aggAvanzFattRigaDDT_" & RigaFatturaPrecedente.ChiaveRigaDDT)
                End If
            End If

            ' The header is recomputed only when the caller asks for it. This lets a caller
            ' editing many rows skip the recompute here and run it once at the end; the two flags
            ' limit what gets redone.
            If AggiornaTestataFattura = True Then
                If AggiornaTestataFatturaFornitore(DBdata, DBdataTran, RigaFatturaPrecedente.ChiaveFattura, aggFlagStampato, "modificariga", True, True, ModificaScadenze, ModificaTestata) = False Then
                    Throw New Exception("er_AggiornaTestataFatturaFornitore")
                End If
            End If

            'Preleva la testata
            Dim DatiTestataFatturaFornitore As TestataFatturaFornitore

            ' The header is read after the possible recompute, so its currency, number, date and
            ' supplier reflect the current state when copied into the asset cost records.
            DatiTestataFatturaFornitore = RecuperaTestataFatturaFornitore(DBdata, DBdataTran, RigaFatturaPrecedente.ChiaveFattura)

            If DatiTestataFatturaFornitore.Chiave <= 0 Then
                Throw New Exception("Er_RecuperaTestataFatturaFornitore")
            End If

            'Aggiornamento del costo in cespiti collegato
            If RigaFatturaPrecedente.ChiaveRigaOrdine > 0 Then

                Dim TipoCosto As FunzioniCespiti.TipoCosto

                ' The cost type follows the order type, which selects the matching cost record and
                ' order activity.
                If RigaFatturaPrecedente.TipoOrdine = TipoOrdine.Acquisto Then
                    TipoCosto = FunzioniCespiti.TipoCosto.Acquisto
                ElseIf RigaFatturaPrecedente.TipoOrdine = TipoOrdine.Lavoro Then
                    TipoCosto = FunzioniCespiti.TipoCosto.ContoLavoro
                End If

                Dim FunzCespiti As New FunzioniCespiti(Me.Login)
                Dim Ditta As Boolean = True
                Dim ScritturaVariazione As Boolean

                ' USADITTA defaults to True when the parameter is missing or empty. Any text that
                ' Boolean.Parse rejects throws, so the call returns False.
                Dim AppoggioStringa As Dictionary(Of String, String) = Utility.GetParameters("GestioneCespiti", "", True)
                If AppoggioStringa.ContainsKey("USADITTA") AndAlso AppoggioStringa.Item("USADITTA") <> "" Then
                    Ditta = Boolean.Parse(AppoggioStringa.Item("USADITTA"))
                End If

                Dim DatiCosto As FunzioniCespiti.CostoFattura
                ' All cost records tied to this invoice and this row are fetched first, to tell a
                ' one-record case from a many-record case.
                Dim ListaCostiFattura As ArrayList = FunzCespiti.RecuperaListaCostiFatturaDaChiaveFattura(DBdata, DBdataTran, RigaFatturaPrecedente.ChiaveFattura, RigaFatturaPrecedente.Chiave, Ditta)

                ' With more than one matching cost record, the amounts are not recomputed: each
                ' record is only set to state "S".
                If ListaCostiFattura.Count > 1 Then
                    For Each elemento As FunzioniCespiti.CostoFattura In ListaCostiFattura
                        Dim DatiCosti As FunzioniCespiti.CostoFattura = elemento
                        If FunzCespiti.ModificaStatoCostoFattura(DBdata, DBdataTran, DatiCosti.Chiave, "S", Ditta) = False Then
                            Throw New Exception("Er_ModificaStatoCostoFattura_" & DatiCosti.Chiave)
                        End If
                    Next
                Else

                    'FAT037 20101101: Recupera anche i dati di 'tipo_costo_pratica' e 'KEY_attivita_pratica'
                    DatiCosto = FunzCespiti.RecuperaCostoFatturaDaChiaveFattura(DBdata, DBdataTran, TipoCosto, RigaFatturaPrecedente.ChiaveFattura, RigaFatturaPrecedente.Chiave, Ditta)

                    If DatiCosto.Chiave > 0 Then
                        ' The cost is kept as one unit whose value is the whole amount; currency
                        ' comes from the header and Cambio from this edit.
                        DatiCosto.Quantita = 1
                        DatiCosto.Valuta = DatiTestataFatturaFornitore.Valuta
                        DatiCosto.Cambio = Cambio

                        'FAT015 20100119: cambia la modalità di aggiornamento del costo
                        If DatiCosto.ChiaveRigaFattura.Split(",").Count > 1 Then
                            'Se era presente + di una riga
                            DatiCosto.ValoreInValuta -= RigaFatturaPrecedente.PrezzoInValutaFattura * RigaFatturaPrecedente.Quantita
                            DatiCosto.ValoreInValuta += PrezzoInValutaFattura * Quantita
                            ' The company-currency value uses the stored company unit price for
                            ' the old contribution and the unit price computed above for the new
                            ' one.
                            DatiCosto.Valore -= RigaFatturaPrecedente.PrezzoInValutaAzienda * RigaFatturaPrecedente.Quantita
                            DatiCosto.Valore += PrezzoInValutaDiAziendaUnitario * Quantita
                        Else
                            DatiCosto.ValoreInValuta = PrezzoInValutaFattura * Quantita
                            DatiCosto.Valore = PrezzoInValutaDiAziendaUnitario * Quantita
                        End If
                        ' Every field of the cost is written back unchanged except the recomputed
                        ' amounts, quantity, currency and Cambio; date and supplier come from the
                        ' freshly read header.
                        If FunzCespiti.ModificaCostoFattura(DBdata, DBdataTran,
                                                            DatiCosto.Chiave, DatiCosto.TipoCosto, DatiCosto.Cespite,
                                                            DatiCosto.ChiavePratica, DatiCosto.ChiaveAttivitaPratica, DatiCosto.NumeroPratica, DatiCosto.DataPratica, DatiCosto.OggettoPratica, DatiCosto.TipoCostoPratica,
                                                            DatiCosto.ChiaveFattura, DatiCosto.ChiaveRigaFattura, DatiCosto.NumeroFattura, DatiTestataFatturaFornitore.Data, DatiTestataFatturaFornitore.CodiceElemento,
                                                            DatiCosto.Valore, DatiCosto.Valuta, DatiCosto.Cambio, DatiCosto.ValoreInValuta, DatiCosto.UM, DatiCosto.Quantita, DatiCosto.Analizzato, DatiCosto.Manuale,
                                                            DatiCosto.DataCompetenza, DatiCosto.CostoAggiuntivo, DatiCosto.Nota, DatiCosto.Capitalizzato, Ditta, AppoggioStringa) = False Then
                            Throw New Exception("Er_ModificaCostoFattura_" & DatiCosto.Chiave)
                        End If

                    ElseIf DatiCosto.Chiave = 0 Then
                        'Va inserita una nuova riga di costo fattura

                        'FAT037 20090805: Recupera anche i dati de tipo_costo_pratica e KEY_attivita_ordine
                        Dim AttOrdine As FunzioniCespiti.AttivitaOrdine
                        ' A new cost is created only from the asset activity of the linked order
                        ' row, and only if that activity exists and names a non-blank asset;
                        ' otherwise nothing is inserted.
                        AttOrdine = FunzCespiti.RecuperaAttivitaOrdineDaChiaveOrdine(DBdata, DBdataTran, TipoCosto, RigaFatturaPrecedente.ChiaveOrdine, RigaFatturaPrecedente.ChiaveRigaOrdine, Ditta)

                        If AttOrdine.Chiave > 0 AndAlso Trim(AttOrdine.Cespite) <> "" Then

                            ' Same totals as the row itself: unit price times quantity in each
                            ' currency.
                            Dim ValoreInValutaFatturaTotale As Decimal = PrezzoInValutaFattura * Quantita
                            Dim ValoreInValutaDiAzienda As Decimal = PrezzoInValutaDiAziendaUnitario * Quantita

                            ' Whether the asset's file is already capitalised decides the
                            ' variation-entry flag passed to the insert.
                            ScritturaVariazione = FunzCespiti.ControllaCapitalizzatoCespite(DBdata, DBdataTran, AttOrdine.ChiavePratica, Ditta)

                            ' The insert returns the new cost key; zero or less means it failed.
                            ' The cost is created with quantity 1 and marked as manual.
                            If FunzCespiti.InserisciCostoFattura(DBdata, DBdataTran, TipoCosto, AttOrdine.Cespite, AttOrdine.ChiavePratica, AttOrdine.ChiaveAttivitaPratica, AttOrdine.NumeroPratica, AttOrdine.DataPratica, AttOrdine.OggettoPratica, AttOrdine.TipoCostoPratica,
                                                                 DatiTestataFatturaFornitore.Chiave, ChiaveRiga, DatiTestataFatturaFornitore.Numero, DatiTestataFatturaFornitore.Data,
                                                                 DatiTestataFatturaFornitore.CodiceElemento, ValoreInValutaDiAzienda, DatiTestataFatturaFornitore.Valuta, Cambio, ValoreInValutaFatturaTotale, "", 1,
                                                                 False, FunzioniCespiti.Manuale.ManualeDaPegaso, -1, False, "", ScritturaVariazione, Ditta, 0, AppoggioStringa) <= 0 Then

                                Throw New Exception("Er_InserisciCostoFattura")
                            End If
                        End If
                    End If
                End If
            End If

            ' A caller can turn off distribution rebuilding, for example if it rebuilds
            ' distributions itself afterwards.
            If AbilitaModficaDistribuzione Then
                'Se son cambiati i valori va rifatta la distribuzione
                If PrezzoInValutaDiAzienda <> RigaFatturaPrecedente.VaTotVA Then
                    If ControllaPresenzaDistribuzione(DBdata, DBdataTran, RigaFatturaPrecedente.ChiaveFattura, RigaFatturaPrecedente.Chiave, 0, 0) Then
                        Dim ListaDistribuzioni As List(Of Distribuzione)
                        ListaDistribuzioni = RecuperaListaDatiDistribuzioniDaOrigine(DBdata, DBdataTran, RigaFatturaPrecedente.ChiaveFattura, RigaFatturaPrecedente.Chiave)

                        If ListaDistribuzioni Is Nothing Then
                            Throw New Exception("er_RecuperaListaDatiDistribuzioniDaOrigine_" & RigaFatturaPrecedente.ChiaveFattura & "_" & RigaFatturaPrecedente.Chiave)
                        End If

                        ' Each distribution is fully cancelled and then rebuilt with the same
                        ' origin rows, destination rows, method and column. The cancel must come
                        ' first, or the old shares would add to the new ones.
                        For Each Dist As Distribuzione In ListaDistribuzioni
                            'Annullo la distribuzione passata
                            If AnnullaInteraDistribuzioneCosti(DBdata, DBdataTran, Dist.KDistribuzione) = False Then
                                Throw New Exception("er_AnnullaInteraDistribuzioneCosti_" & Dist.KDistribuzione)
                            End If

                            If DistribuisciCosti(DBdata, DBdataTran, Dist.ListaRigheFattOrigine, Dist.ListaRigheFattDestinazione, Dist.Metodo, Dist.Colonna, False) = False Then
                                Throw New Exception("er_DistribuisciCosti_" & Dist.ListaRigheFattOrigine & "_" & Dist.ListaRigheFattDestinazione)
                            End If
                        Next

                    End If
                End If

                ' As a destination, only product rows are checked, because weight, volume and
                ' customs tariff come from the product record.
                If RigaFatturaPrecedente.TipoRiga = TipoRigaCicloAttivo.Prodotto Then
                    If ControllaPresenzaDistribuzione(DBdata, DBdataTran, 0, 0, RigaFatturaPrecedente.ChiaveFattura, RigaFatturaPrecedente.Chiave) Then
                        'Verifico se il peso è cambiato
                        Dim DatiProdottoPrecedente As FunzioniProdotti.Prodotto
                        Dim DatiProdotto As FunzioniProdotti.Prodotto

                        ' The old product is needed for its volume; the new product is read only
                        ' if the code changed, otherwise both variables hold the same record.
                        DatiProdottoPrecedente = FunzioniProdotto.PrelevaProdotto(DBdata, DBdataTran, RigaFatturaPrecedente.Prodotto, False, False)

                        If Trim(DatiProdottoPrecedente.Codice) = "" Then
                            Throw New Exception("er_PrelevaProdotto_" & RigaFatturaPrecedente.Prodotto)
                        End If

                        DatiProdotto = DatiProdottoPrecedente

                        If Trim(RigaFatturaPrecedente.Prodotto) <> Trim(Prodotto) Then
                            DatiProdotto = FunzioniProdotto.PrelevaProdotto(DBdata, DBdataTran, Prodotto, True, True)

                            If Trim(DatiProdotto.Codice) = "" Then
                                Throw New Exception("er_PrelevaProdotto_" & Prodotto)
                            End If
                        End If

                        ' An empty weight unit is treated as KG. The conversion factor comes from
                        ' an_unitmisurapeso for the current company, or from rows with no company,
                        ' and stays 1 if no row is found. The two ? markers are bound in the order
                        ' DITTA, CODICE.
                        Dim UMPeso As String = DatiProdotto.UnitaMisuraPeso
                        Dim Cambio2 As Decimal = 1

                        If UMPeso = "" Then UMPeso = "KG"
                        Stringa = "SELECT CAMBIO FROM an_unitmisurapeso WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND CODICE = ?"
                        MyCommand = New OdbcCommand(Stringa, DBdata, DBdataTran)
                        MyCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                        MyCommand.Parameters.AddWithValue("@CODICE", UMPeso & "")

                        Dim Ris As Object = MyCommand.ExecuteScalar
                        If Ris IsNot Nothing AndAlso Ris IsNot DBNull.Value Then Cambio2 = Decimal.Parse(Ris)

                        Dim Peso As Decimal
                        ' Example: a product weight of "2.5", Quantita 4 and a factor of 1 give
                        ' Peso 10. The text weight is parsed with the current culture, and a
                        ' non-numeric value throws, so the call returns False.
                        Peso = Decimal.Parse(DatiProdotto.Peso) * Quantita * Convert.ToDouble(Cambio2)

                        Dim ListaDistribuzioni As List(Of Distribuzione)
                        ListaDistribuzioni = RecuperaListaDatiDistribuzioniDaDestinazione(DBdata, DBdataTran, RigaFatturaPrecedente.ChiaveFattura, RigaFatturaPrecedente.Chiave)

                        If ListaDistribuzioni Is Nothing Then
                            Throw New Exception("er_RecuperaListaDatiDistribuzioniDaDestinazione_" & RigaFatturaPrecedente.ChiaveFattura & "_" & RigaFatturaPrecedente.Chiave)
                        End If

                        ' Volume is compared as quantity times unit volume, old product against
                        ' new product, so a product change alone can trigger a rebuild.
                        Dim VolumePrec As Decimal = RigaFatturaPrecedente.Quantita * Convert.ToDouble(DatiProdottoPrecedente.Volume)
                        Dim VolumeNuovo As Decimal = Quantita * Convert.ToDouble(DatiProdotto.Volume)

                        ' Each distribution is rebuilt only if the measure its method spreads on
                        ' has changed. Dazio needs both the company total and the customs tariff
                        ' unchanged to be skipped. A method not listed is always rebuilt.
                        For Each Dist As Distribuzione In ListaDistribuzioni
                            Select Case Dist.Metodo
                                Case MetodoDistCosti.ValoreTotale
                                    If PrezzoInValutaDiAzienda = RigaFatturaPrecedente.VaTotVA Then
                                        Continue For
                                    End If
                                Case MetodoDistCosti.Quantita
                                    If Quantita = RigaFatturaPrecedente.Quantita Then
                                        Continue For
                                    End If
                                Case MetodoDistCosti.Peso
                                    If RigaFatturaPrecedente.Peso = Peso Then
                                        Continue For
                                    End If
                                Case MetodoDistCosti.Volume
                                    If VolumePrec = VolumeNuovo Then
                                        Continue For
                                    End If
                                Case MetodoDistCosti.Dazio
                                    If PrezzoInValutaDiAzienda = RigaFatturaPrecedente.VaTotVA AndAlso RigaFatturaPrecedente.TariffaDoganale = DatiProdotto.TariffaDoganale Then
                                        Continue For
                                    End If
                            End Select

                            'Annullo la distribuzione passata
                            If AnnullaInteraDistribuzioneCosti(DBdata, DBdataTran, Dist.KDistribuzione) = False Then
                                Throw New Exception("er_AnnullaInteraDistribuzioneCosti_" & Dist.KDistribuzione)
                            End If

                            If DistribuisciCosti(DBdata, DBdataTran, Dist.ListaRigheFattOrigine, Dist.ListaRigheFattDestinazione, Dist.Metodo, Dist.Colonna, False) = False Then
                                Throw New Exception("er_DistribuisciCosti_" & Dist.ListaRigheFattOrigine & "_" & Dist.ListaRigheFattDestinazione)
                            End If

                        Next
                    End If
                End If

            End If

            ' Reached only when every earlier step succeeded without throwing.
            ModificaRigaFatturaFornitore = True

        Catch ex As Exception
            ' The exception is logged with the current user before the failure is reported as
            ' False; the transaction is neither rolled back nor closed here.
            Utility.LogRecord(ex, Login.Utente)
            ModificaRigaFatturaFornitore = False
        End Try
    End Function

#End Region

End Class
