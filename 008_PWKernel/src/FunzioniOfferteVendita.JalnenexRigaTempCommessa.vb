' Copies a temporary sales-offer row into a real offer row, deletes temporary rows, and links or
' unlinks a job code (COMMESSA) on offer rows. Each operation has a public wrapper that opens its
' own ODBC connection and transaction, calls the overload taking an open connection and
' transaction, and commits only when that overload returns True. Failures are logged through
' Utility.LogRecord and turned into a False result, so the wrapper rolls back. Row insertion runs
' in three stages: the wrapper manages connections, a middle overload loads and checks the offer
' header, temp row, customer and product, and the last overload prices the row and writes it
' together with its companion dt_offven_rows_pa record.
Imports System.Data.Odbc
Imports System.IO
Imports TelnoVan.TelnoVan
Imports System.Web.HttpServerUtility
Imports System.Xml.Serialization

Partial Public Class FunzioniOfferteVendita

    ''' <summary>
    ''' Opens two connections on the company database: DBData carries the transaction for every
    ''' write, and DBdataRead serves lookups outside that transaction. The commit happens only when
    ''' the middle overload returns True. Any exception rolls back, and Finally closes whichever
    ''' connections are still open.
    ''' </summary>
    Public Function JALNENEX_inserisciRigaDaTemp(kOffVen As Integer, KRowTmp As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBdataRead As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()

            ' Throwing here sends a False result into the Catch block, so everything written
            ' through DBData is rolled back instead of committed.
            If Me.JALNENEX_inserisciRigaDaTemp(DBData, DBDataTran, DBdataRead, kOffVen, KRowTmp) = False Then
                Throw New Exception("er_inserisciRigaDaTemp_" & kOffVen)
            End If

            DBDataTran.Commit()

            DBData.Close()
            DBdataRead.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
            If DBdataRead.State <> ConnectionState.Closed Then
                DBdataRead.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Loads and checks every input before pricing. A header or temp row whose Chiave is 0 or less
    ''' counts as not found. A customer or product with a blank Codice counts as missing. Each of
    ''' these cases throws, and the Catch turns it into False for the caller's rollback.
    ''' </summary>
    Public Function JALNENEX_inserisciRigaDaTemp(ByRef DBData As OdbcConnection, DBDataTran As OdbcTransaction, ByRef DBdataRead As OdbcConnection, kOffVen As Integer, KRowTmp As Integer) As Boolean
        Try
            Dim objElementiFunct As New FunzioniElementi(Login)
            Dim objProdottiFunct As New FunzioniProdotti(Login)

            ' The offer header is read through the non-transactional connection, so it reflects
            ' committed data only.
            Dim ObjOffVen As TestataOffertaVendita = Me.RecuperaTestataOffertaVendita(DBdataRead, kOffVen)
            If ObjOffVen.Chiave <= 0 Then
                Throw New Exception("er_OffVen_" & kOffVen)
            End If

            ' The temp row is read through the transactional connection, unlike the other lookups
            ' in this method.
            Dim objRigaTmp As JALNENEX_RigaOffertaTmp = Me.JALNENEX_recuperaRigaTemp(DBData, DBDataTran, KRowTmp)
            If objRigaTmp.Chiave <= 0 Then
                Throw New Exception("er_JALNENEX_objRigaTmp_" & KRowTmp)
            End If

            ' The customer record comes from the offer's IntestatarioOriginale, not from its
            ' billing customer.
            Dim ObjElemento As FunzioniElementi.AnagraficaElementi = objElementiFunct.PrelevaAnagraficaElementi(DBdataRead, ObjOffVen.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            If (ObjElemento.Codice Is Nothing OrElse ObjElemento.Codice.Trim = "") Then
                Throw New Exception("er_ObjElemento_" & ObjOffVen.IntestatarioOriginale)
            End If

            ' The product code comes from the temp row, so a temp row pointing to an unknown
            ' product stops the insert here.
            Dim ObjProdotto As FunzioniProdotti.Prodotto = objProdottiFunct.PrelevaProdotto(DBdataRead, objRigaTmp.Prodotto, False, False)
            If (ObjProdotto.Codice Is Nothing OrElse ObjProdotto.Codice.Trim = "") Then
                Throw New Exception("er_ObjProdotto_" & objRigaTmp.Prodotto & "_" & objRigaTmp.Chiave)
            End If

            If Me.JALNENEX_inserisciRigaDaTemp(DBData, DBDataTran, DBdataRead, ObjOffVen, objRigaTmp, ObjElemento, ObjProdotto) = False Then
                Throw New Exception("er_inserisciRigaDaTemp_" & kOffVen)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Computes the row price, commissions, description and VAT treatment, then inserts the offer
    ''' row and its dt_offven_rows_pa companion through the same transaction. The companion row uses
    ''' the key returned by the first insert. The method returns False on any failure without
    ''' rolling back; the outermost wrapper does the rollback.
    ''' </summary>
    Public Function JALNENEX_inserisciRigaDaTemp(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBdataRead As OdbcConnection, ObjOffVen As TestataOffertaVendita, objRigaTmp As JALNENEX_RigaOffertaTmp, ObjElemento As FunzioniElementi.AnagraficaElementi, ObjProdotto As FunzioniProdotti.Prodotto) As Boolean
        Try
            Dim objListiniFunct As New FunzioniListini(Login)
            Dim objProdottiFunct As New FunzioniProdotti(Login)
            ' The GestioneOfferteVendita parameter set decides below whether two- or
            ' three-dimension pricing applies.
            Dim devPAS_GestioneOfferteVendita As Dictionary(Of String, String) = Me.Utility.GetParameters("GestioneOfferteVendita", "", True)

            Dim ObjScaglione As FunzioniListini.Scaglione = New FunzioniListini.Scaglione
            ' Price and discounts 1 to 3 start from the temp row's values. Discounts 4 to 9 and
            ' the NC discount stay 0 unless a price-list tier overrides them.
            Dim prezzoNetto As Decimal = objRigaTmp.Prezzo
            Dim sconto1 As Decimal = objRigaTmp.Sconto1
            Dim sconto2 As Decimal = objRigaTmp.Sconto2
            Dim sconto3 As Decimal = objRigaTmp.Sconto3
            Dim sconto4 As Decimal = 0
            Dim sconto5 As Decimal = 0
            Dim sconto6 As Decimal = 0
            Dim sconto7 As Decimal = 0
            Dim sconto8 As Decimal = 0
            Dim sconto9 As Decimal = 0
            Dim scontoNC As Decimal = 0
            Dim ListinoCalc As String = ""
            ' A customer-specific sales price list is passed to the tier lookup only when the
            ' financial attributes exist (Codice > 0) and name a non-blank list. Otherwise an
            ' empty string is passed.
            If ObjElemento.AttributiFinanziari.Codice > 0 AndAlso ObjElemento.AttributiFinanziari.ListinoVendita IsNot Nothing AndAlso ObjElemento.AttributiFinanziari.ListinoVendita.Trim <> "" Then
                ListinoCalc = ObjElemento.AttributiFinanziari.ListinoVendita
            End If
            ' The tier is searched with today's date as an eight-digit yyyyMMdd integer, the temp
            ' row quantity, the company currency and the customer's classification fields,
            ' together with the offer's warehouse and price list key.
            ObjScaglione = objListiniFunct.RecuperaScaglioneValiditaAl(DBData, DBDataTran, Trim(objRigaTmp.Prodotto), Integer.Parse(System.DateTime.Now.ToString("yyyyMMdd")), objRigaTmp.Quantita, Login.ValutaAzienda, ObjElemento.Tipo, TipoOrdine.OffertaVendita, ObjElemento.Codice, ObjElemento.ClienteFatturazione, ObjElemento.CategoriaAppartenenza, ObjElemento.Consorzio, ObjElemento.Associazione, "", False, ListinoCalc, ObjOffVen.Magazzino, "", ObjOffVen.ChiaveListino)
            Dim ObjListinoDettaglio As New FunzioniListini.ListinoDettagliato
            ' A Chiave of 0 or less means no tier matched. In that case the temp row's own price
            ' and discounts are kept.
            If ObjScaglione.Chiave > 0 Then
                ObjListinoDettaglio = objListiniFunct.CalcolaListinoDettagliato(ObjScaglione)
                ' When soggListino is True, the price-list price and all ten discounts replace the
                ' values typed on the temp row. When it is False, the tier is found but its values
                ' are ignored for pricing.
                If objRigaTmp.soggListino = True Then
                    prezzoNetto = ObjListinoDettaglio.Prezzo
                    sconto1 = ObjListinoDettaglio.Sconto1
                    sconto2 = ObjListinoDettaglio.Sconto2
                    sconto3 = ObjListinoDettaglio.Sconto3
                    sconto4 = ObjListinoDettaglio.Sconto4
                    sconto5 = ObjListinoDettaglio.Sconto5
                    sconto6 = ObjListinoDettaglio.Sconto6
                    sconto7 = ObjListinoDettaglio.Sconto7
                    sconto8 = ObjListinoDettaglio.Sconto8
                    sconto9 = ObjListinoDettaglio.Sconto9
                    scontoNC = ObjListinoDettaglio.ScontoNC
                End If
            End If

            ' Dimension-based pricing applies only to products whose ClasseMerceologica is exactly
            ' VI. USA2DIMENSIONI is checked first, and USA3DIMENSIONI only when the first is
            ' missing or False. A value that Boolean.Parse cannot read throws, and the insert
            ' fails.
            If ObjProdotto.Codice IsNot Nothing AndAlso ObjProdotto.Codice.Trim <> "" AndAlso ObjProdotto.ClasseMerceologica IsNot Nothing AndAlso ObjProdotto.ClasseMerceologica.Trim = "VI" Then
                If (devPAS_GestioneOfferteVendita.ContainsKey("USA2DIMENSIONI") = True AndAlso Boolean.Parse(devPAS_GestioneOfferteVendita("USA2DIMENSIONI")) = True) Then
                    ''CALCOLO PREZZO
                    If prezzoNetto <> 0 AndAlso objRigaTmp.dimensLun <> 0 AndAlso objRigaTmp.dimensLar <> 0 Then
                        prezzoNetto = prezzoNetto * (objRigaTmp.dimensLun * 0.01) * (objRigaTmp.dimensLar * 0.01)
                    End If
                    ' The four extra-cost slots are added even when the area scaling above was
                    ' skipped. Example with value 5, dimensLun 200 and dimensLar 150: the linear
                    ' case adds 5 × (4 + 3) = 35, the square-metre case adds 5 × 3 = 15, and the
                    ' NR case adds a flat 5. Any other code adds nothing.
                    Select Case objRigaTmp.CostoAggCate1
                        Case JALNENEX_CostoAggiuntivo.CostoAggMLineare
                            prezzoNetto = prezzoNetto + objRigaTmp.ValAggCate1 * ((2 * objRigaTmp.dimensLun * 0.01) + (2 * objRigaTmp.dimensLar * 0.01))
                        Case JALNENEX_CostoAggiuntivo.CostoAggM2
                            prezzoNetto = prezzoNetto + objRigaTmp.ValAggCate1 * (objRigaTmp.dimensLun * 0.01) * (objRigaTmp.dimensLar * 0.01)
                        Case JALNENEX_CostoAggiuntivo.CostoAggNR
                            prezzoNetto = prezzoNetto + objRigaTmp.ValAggCate1
                    End Select

                    Select Case objRigaTmp.CostoAggCate2
                        Case JALNENEX_CostoAggiuntivo.CostoAggMLineare
                            prezzoNetto = prezzoNetto + objRigaTmp.ValAggCate2 * ((2 * objRigaTmp.dimensLun * 0.01) + (2 * objRigaTmp.dimensLar * 0.01))
                        Case JALNENEX_CostoAggiuntivo.CostoAggM2
                            prezzoNetto = prezzoNetto + objRigaTmp.ValAggCate2 * (objRigaTmp.dimensLun * 0.01) * (objRigaTmp.dimensLar * 0.01)
                        Case JALNENEX_CostoAggiuntivo.CostoAggNR
                            prezzoNetto = prezzoNetto + objRigaTmp.ValAggCate2
                    End Select

                    Select Case objRigaTmp.CostoAggCate3
                        Case JALNENEX_CostoAggiuntivo.CostoAggMLineare
                            prezzoNetto = prezzoNetto + objRigaTmp.ValAggCate3 * ((2 * objRigaTmp.dimensLun * 0.01) + (2 * objRigaTmp.dimensLar * 0.01))
                        Case JALNENEX_CostoAggiuntivo.CostoAggM2
                            prezzoNetto = prezzoNetto + objRigaTmp.ValAggCate3 * (objRigaTmp.dimensLun * 0.01) * (objRigaTmp.dimensLar * 0.01)
                        Case JALNENEX_CostoAggiuntivo.CostoAggNR
                            prezzoNetto = prezzoNetto + objRigaTmp.ValAggCate3
                    End Select

                    Select Case objRigaTmp.CostoAggCate4
                        Case JALNENEX_CostoAggiuntivo.CostoAggMLineare
                            prezzoNetto = prezzoNetto + objRigaTmp.ValAggCate4 * ((2 * objRigaTmp.dimensLun * 0.01) + (2 * objRigaTmp.dimensLar * 0.01))
                        Case JALNENEX_CostoAggiuntivo.CostoAggM2
                            prezzoNetto = prezzoNetto + objRigaTmp.ValAggCate4 * (objRigaTmp.dimensLun * 0.01) * (objRigaTmp.dimensLar * 0.01)
                        Case JALNENEX_CostoAggiuntivo.CostoAggNR
                            prezzoNetto = prezzoNetto + objRigaTmp.ValAggCate4
                    End Select

                ElseIf (devPAS_GestioneOfferteVendita.ContainsKey("USA3DIMENSIONI") = True AndAlso Boolean.Parse(devPAS_GestioneOfferteVendita("USA3DIMENSIONI")) = True) Then
                    If prezzoNetto <> 0 AndAlso objRigaTmp.dimensLun <> 0 AndAlso objRigaTmp.dimensLar <> 0 AndAlso objRigaTmp.dimensAlt <> 0 Then
                        prezzoNetto = prezzoNetto * (objRigaTmp.dimensLun * 0.01) * (objRigaTmp.dimensLar * 0.01) * (objRigaTmp.dimensAlt * 0.01)
                    End If
                End If
            End If


            ' Discounts are applied to the price after dimension scaling, and the Omaggio flag is
            ' passed along to the discount calculation.
            Dim prezzoNettoScontato As Decimal = Me.CalcolaPrezzoScontatoRigaOfferta(prezzoNetto, sconto1, sconto2, sconto3, sconto4, sconto5, sconto6, sconto7, sconto8, sconto9, objRigaTmp.Omaggio)
            Dim TassoCambio As Decimal = 1
            Dim newPrezzoUnitario As Decimal = prezzoNettoScontato
            ' Conversion happens only when the offer currency differs from the company currency,
            ' using the rate for the offer date.
            If Login.ValutaAzienda <> ObjOffVen.Valuta Then
                newPrezzoUnitario = Utility.CambioValuta(DBData, DBDataTran, Login.ValutaAzienda, ObjOffVen.Valuta, ObjOffVen.DataOfferta, prezzoNettoScontato, TassoCambio)
            End If
            Dim totaleRigaNettoScontato As Decimal = newPrezzoUnitario * objRigaTmp.Quantita

            Dim CodiceCapoZona As String = ObjElemento.Capozona
            Dim ProvvigioneCapoZona As Decimal = 0
            Dim CodiceAgente As String = ObjElemento.Agente
            Dim ProvvigioneAgente As Decimal = 0
            Dim CodiceNegozio As String = ObjElemento.Negozio
            Dim ProvvigioneNegozio As Decimal = 0
            ' The customer's zone manager, agent and shop codes are the starting values. Whatever
            ' codes and commission values hold after this call are the ones written into the offer
            ' row.
            If objListiniFunct.CalcolaProvvigioni(DBData, DBDataTran, ObjScaglione, prezzoNetto, sconto1, sconto2, sconto3, sconto4, sconto5, sconto6, sconto7, sconto8, sconto9, ObjElemento, ObjElemento.AttributiFinanziari, CodiceCapoZona, ProvvigioneCapoZona, CodiceAgente, ProvvigioneAgente, CodiceNegozio, ProvvigioneNegozio) = False Then
                Throw New Exception("er_CalcolaProvvigioni_" & objRigaTmp.Chiave)
            End If

            ' This is recomputed from the tier whether or not a tier was found. Only its
            ' ValoreFinaleReale reaches the insert, as the last argument.
            Dim ObjListinoDettagliato As FunzioniListini.ListinoDettagliato = objListiniFunct.CalcolaListinoDettagliato(ObjScaglione)
            Dim DescrizioneProdotto As String = ""
            ' A description typed on the temp row wins. Otherwise the product description for the
            ' customer's active cycle is fetched, and the literal "er_description" marks a lookup
            ' failure.
            If objRigaTmp.DescrizioneProdotto IsNot Nothing AndAlso objRigaTmp.DescrizioneProdotto.Trim <> "" Then
                DescrizioneProdotto = objRigaTmp.DescrizioneProdotto
            Else
                DescrizioneProdotto = objProdottiFunct.RecuperaDescrizioneProdotto(DBData, DBDataTran, ObjProdotto.Codice, ObjElemento, FunzioniProdotti.TipoDesc.CicloAttivo)

                If DescrizioneProdotto = "er_description" Then
                    Throw New Exception("er_description")
                End If
            End If
            ' VAT treatment depends on the billing customer, the product and the Omaggio flag
            ' under a sales causal. A blank code aborts the insert.
            Dim ObjAssoggettamentoFiscale As FunzioniAnagrafiche.AssoggettamentoFiscale = objListiniFunct.RecuperaAssoggettamentoIva(DBData, DBDataTran, ObjOffVen.ClienteFatturazione, ObjProdotto.Codice, "", 0, objRigaTmp.Omaggio, FunzioniAnagrafiche.TipoCausale.Vendita)
            If ObjAssoggettamentoFiscale.Codice Is Nothing OrElse ObjAssoggettamentoFiscale.Codice.Trim = "" Then
                Throw New Exception("er_RecuperaAssoggettamentoIva_KRowTemp_" & objRigaTmp.Chiave)
            End If

            ' The undiscounted (dimension-adjusted) price goes in with the discounts as separate
            ' arguments, and the temp row's dimensions, dimensioni and volume are carried over. A
            ' positive return value is required, and it becomes the CHIAVE of the companion row.
            Dim verIns As Integer = Me.InserisciRigaOffertaVendita(DBData, DBDataTran, ObjOffVen.Chiave, ObjOffVen.NumeroOfferta, ObjOffVen.RevisioneOfferta, ObjOffVen.DataOfferta, ObjOffVen.IntestatarioOriginale, ObjOffVen.ClienteFatturazione, 0, _
                                                                   ObjOffVen.Causale, ObjOffVen.Magazzino, ObjOffVen.Valuta, ObjProdotto.TipoProdotto, TipoRigaCicloAttivo.Prodotto, objRigaTmp.Prodotto, ObjProdotto.UnitaMisura, _
                                                                   objRigaTmp.Quantita, prezzoNetto, sconto1, sconto2, sconto3, sconto4, sconto5, sconto6, sconto7, sconto8, sconto9, scontoNC, objRigaTmp.Riferimenti, 0, objRigaTmp.Note, True, ObjAssoggettamentoFiscale.Codice, _
                                                                   CodiceCapoZona, ProvvigioneCapoZona, CodiceAgente, ProvvigioneAgente, CodiceNegozio, ProvvigioneNegozio, 0, "", objRigaTmp.Omaggio, False, False, DescrizioneProdotto, ObjElemento.Consorzio, ObjElemento.Associazione, _
                                                                   ObjElemento.AreaManager, objRigaTmp.dimensLun, objRigaTmp.dimensLar, objRigaTmp.dimensAlt, objRigaTmp.dimensioni, objRigaTmp.volume, 0, ObjProdotto.UnitaMisura, objRigaTmp.Quantita, prezzoNetto, True, _
                                                                       "", 0, 0, True, ObjListinoDettagliato.ValoreFinaleReale)
            ' A result of 0 or less means the row was not created, so the companion insert is
            ' never attempted.
            If verIns <= 0 Then
                Throw New Exception("er_inserisciRigaDaTemp_" & objRigaTmp.Chiave & "_KO_" & ObjOffVen.Chiave)
            End If

            ' The companion row is keyed by the new offer row key. It stores reparto, soggetto and
            ' the four extra-cost code/value/description triples from the temp row. The user and
            ' program fields come from bound ? placeholders; the other values are concatenated
            ' after ValidateString.
            Dim strSQLupd As String = "INSERT INTO dt_offven_rows_pa (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,UTENTECREAZIONE,DATACREAZIONE,CHIAVE,NUMRIGAVALORE,REPARTO,SOGGETTO,"
            strSQLupd &= " CODCOSTOAGGCATE1,VALCOSTOAGGCATE1,DESCCOSTOAGGCATE1,CODCOSTOAGGCATE2,VALCOSTOAGGCATE2,DESCCOSTOAGGCATE2,CODCOSTOAGGCATE3,VALCOSTOAGGCATE3,DESCCOSTOAGGCATE3,CODCOSTOAGGCATE4,VALCOSTOAGGCATE4,DESCCOSTOAGGCATE4)"
            ' DATACREAZIONE is written as an unquoted yyyyMMdd number, and NUMRIGAVALORE is fixed
            ' at 1.
            strSQLupd &= " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,'','" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.NoSpecial) & "',?," & Date.Now().ToString("yyyyMMdd")
            strSQLupd = strSQLupd & "," & verIns & ",1,'" & Utility.ValidateString(objRigaTmp.Reparto, TelnoVan.TelnoVan.MatchType.NoSpecial) & "','" & Utility.ValidateString(objRigaTmp.Soggetto, TelnoVan.TelnoVan.MatchType.NoSpecial) & "',"
            strSQLupd &= CInt(objRigaTmp.CostoAggCate1) & ","
            ' Values are rounded to six decimals, and a comma is swapped for a dot so the SQL
            ' literal stays numeric under cultures with a comma separator. Example: 12.5 formatted
            ' as "12,5" becomes 12.5.
            strSQLupd &= Math.Round(objRigaTmp.ValAggCate1, 6).ToString.Replace(",", ".") & ","
            strSQLupd &= "'" & Utility.ValidateString(objRigaTmp.DescAggCate1, TelnoVan.TelnoVan.MatchType.NoSpecial) & "',"
            strSQLupd &= CInt(objRigaTmp.CostoAggCate2) & ","
            strSQLupd &= Math.Round(objRigaTmp.ValAggCate2, 6).ToString.Replace(",", ".") & ","
            strSQLupd &= "'" & Utility.ValidateString(objRigaTmp.DescAggCate2, TelnoVan.TelnoVan.MatchType.NoSpecial) & "',"
            strSQLupd &= CInt(objRigaTmp.CostoAggCate3) & ","
            strSQLupd &= Math.Round(objRigaTmp.ValAggCate3, 6).ToString.Replace(",", ".") & ","
            strSQLupd &= "'" & Utility.ValidateString(objRigaTmp.DescAggCate3, TelnoVan.TelnoVan.MatchType.NoSpecial) & "',"
            strSQLupd &= CInt(objRigaTmp.CostoAggCate4) & ","
            strSQLupd &= Math.Round(objRigaTmp.ValAggCate4, 6).ToString.Replace(",", ".") & ","
            strSQLupd &= "'" & Utility.ValidateString(objRigaTmp.DescAggCate4, TelnoVan.TelnoVan.MatchType.NoSpecial) & "')"
            Dim CMD_upd_dt_offven_rows_pa As New OdbcCommand(strSQLupd, DBData, DBDataTran)
            ' ODBC placeholders are positional, so these three AddWithValue calls must stay in the
            ' same order as the ? marks in the SQL. The names themselves do not matter.
            CMD_upd_dt_offven_rows_pa.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            CMD_upd_dt_offven_rows_pa.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            CMD_upd_dt_offven_rows_pa.Parameters.AddWithValue("UTENTECREAZIONE", If(Login.Utente, ""))
            ' Exactly one inserted row is required. Anything else throws, so the caller rolls back
            ' the offer row as well.
            If CMD_upd_dt_offven_rows_pa.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_insert_dt_offven_rows_pa")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This wrapper connects through DBArchivioString, whereas the other wrappers in this class use
    ''' DBAziendaString. The delete is committed only if the inner overload reports success.
    ''' </summary>
    Public Function eliminaRigaTemp(KRowTemp As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBArchivioString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Me.eliminaRigaTemp(DBData, DBDataTran, KRowTemp) = False Then
                Throw New Exception("er_CalcellaRigaTemp_" & KRowTemp)
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function eliminaRigaTemp(ByRef DBData As OdbcConnection, DBDataTran As OdbcTransaction, KRowTemp As Integer) As Boolean
        Try
            ' The key is an Integer, so concatenating it yields a plain numeric literal.
            Dim strSQLdel As String = "DELETE FROM tm_offven_rows WHERE CHIAVE=" & KRowTemp
            Dim cmd_Del_tm_offven_rows As New OdbcCommand(strSQLdel, DBData, DBDataTran)
            ' Exactly one deleted row is required. A key that no longer exists returns False, and
            ' the wrapper rolls back.
            If cmd_Del_tm_offven_rows.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_delete_tm_offven_rows_" & KRowTemp)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' ChiaviRigaOfferta is a comma-separated list of offer row keys. All of them are updated in
    ''' one transaction, which is committed only when the inner overload returns True.
    ''' </summary>
    Public Function AssociaCommessaARigheOfferta(ChiaviRigaOfferta As String, Commessa As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            Dim buonFine As Boolean = AssociaCommessaARigheOfferta(DBData, DBDataTran, ChiaviRigaOfferta, Commessa)

            If (buonFine = True) Then
                DBDataTran.Commit()
                DBData.Close()
                Return True
            Else
                Throw New Exception("er_AssociaCommessaARigheOrdine")
            End If

        Catch ex As Exception
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function AssociaCommessaARigheOfferta(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ChiaviRigaOfferta As String, Commessa As String) As Boolean
        Try
            ' One ? is generated per key. Example: "12,15,20" yields IN (?,?,?), and the three
            ' keys are bound after the three SET parameters, in the same order as the
            ' placeholders. An empty string still produces one placeholder, bound to an empty key.
            Dim chiavi As String() = ChiaviRigaOfferta.Split(","c)
            Dim strSQL As String = "UPDATE dt_offven_rows"
            strSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            strSQL &= " PWUTENTE=?,"
            strSQL &= " PWPROGRAMMA=?,"
            strSQL &= " COMMESSA=?"
            strSQL &= " WHERE CHIAVE IN (" & String.Join(",", Enumerable.Repeat("?", chiavi.Length)) & ")"

            Dim cmd As New System.Data.Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("PWUTENTE", If(Me.Login.Utente, ""))
            cmd.Parameters.AddWithValue("PWPROGRAMMA", If(Me.Login.ApplicazioneDelTab, ""))
            cmd.Parameters.AddWithValue("COMMESSA", If(Commessa, ""))
            ' Every key parameter shares the name CHIAVE. ODBC binds by position, so the duplicate
            ' names are harmless.
            For Each chiave As String In chiavi
                cmd.Parameters.AddWithValue("CHIAVE", chiave)
            Next
            Dim righeAggiornate As Integer = cmd.ExecuteNonQuery
            ' ExecuteNonQuery returns the affected row count. Only a negative count is an error,
            ' so keys matching no rows still count as success.
            If righeAggiornate < 0 Then
                Throw New Exception("er_AssociaCommessaARigheOfferta")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The key arrives as a string and is converted with CInt inside the Try. Non-numeric text
    ''' therefore throws, the transaction is rolled back, and the result is False.
    ''' </summary>
    Public Function DissociaCommessaARigaOfferta(ChiaveRigaOfferta As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            Dim buonFine As Boolean = DissociaCommessaARigaOfferta(DBData, DBDataTran, CInt(ChiaveRigaOfferta))

            If (buonFine = True) Then
                DBDataTran.Commit()
                DBData.Close()
                Return True
            Else
                Throw New Exception("er_DissociaCommessaARigaOfferta")
            End If

        Catch ex As Exception
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Clears COMMESSA on a single row by setting it to an empty string rather than NULL. The key
    ''' is concatenated as an Integer, and only the two audit fields are bound.
    ''' </summary>
    Public Function DissociaCommessaARigaOfferta(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ChiaveRigaOfferta As Integer) As Boolean
        Try
            Dim strSQL As String = "UPDATE dt_offven_rows"
            strSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            strSQL &= " PWUTENTE=?,"
            strSQL &= " PWPROGRAMMA=?,"
            strSQL &= " COMMESSA=''"
            strSQL &= " WHERE CHIAVE = " & ChiaveRigaOfferta

            Dim cmd As New System.Data.Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("PWUTENTE", If(Me.Login.Utente, ""))
            cmd.Parameters.AddWithValue("PWPROGRAMMA", If(Me.Login.ApplicazioneDelTab, ""))
            Dim righeAggiornate As Integer = cmd.ExecuteNonQuery
            ' A count of 0 (key not found) is still reported as success; only a negative count
            ' fails.
            If righeAggiornate < 0 Then
                Throw New Exception("er_DissociaCommessaARigaOfferta")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Multi-row counterpart of the single-row dissociation. It accepts the same comma-separated
    ''' key format as AssociaCommessaARigheOfferta and commits only on success.
    ''' </summary>
    Public Function DissociaCommessaARigheOfferta(ChiaviRigaOfferta As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            Dim buonFine As Boolean = DissociaCommessaARigheOfferta(DBData, DBDataTran, ChiaviRigaOfferta)

            If (buonFine = True) Then
                DBDataTran.Commit()
                DBData.Close()
                Return True
            Else
                Throw New Exception("er_DissociaCommessaARigheOfferta")
            End If

        Catch ex As Exception
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function DissociaCommessaARigheOfferta(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ChiaviRigaOfferta As String) As Boolean
        Try
            ' The placeholder list is built exactly as in the association method, but only two SET
            ' parameters precede the keys here, because COMMESSA is written as a literal empty
            ' string.
            Dim chiavi As String() = ChiaviRigaOfferta.Split(","c)
            Dim strSQL As String = "UPDATE dt_offven_rows"
            strSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            strSQL &= " PWUTENTE=?,"
            strSQL &= " PWPROGRAMMA=?,"
            strSQL &= " COMMESSA=''"
            strSQL &= " WHERE CHIAVE IN (" & String.Join(",", Enumerable.Repeat("?", chiavi.Length)) & ")"

            Dim cmd As New System.Data.Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("PWUTENTE", If(Me.Login.Utente, ""))
            cmd.Parameters.AddWithValue("PWPROGRAMMA", If(Me.Login.ApplicazioneDelTab, ""))
            For Each chiave As String In chiavi
                cmd.Parameters.AddWithValue("CHIAVE", chiave)
            Next
            Dim righeAggiornate As Integer = cmd.ExecuteNonQuery
            If righeAggiornate < 0 Then
                Throw New Exception("er_DissociaCommessaARigheOfferta")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same wrapper pattern as the others. It runs AggiornaLegamiCicloAttivo for one offer key in a
    ''' transaction, rolls back and logs on any failure, and closes the connection in Finally after
    ''' also checking it is not Nothing.
    ''' </summary>
    Public Function AggiornaLegamiCicloAttivo(ChiaveOffertaVendita As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            Dim buonFine As Boolean = AggiornaLegamiCicloAttivo(DBData, DBDataTran, ChiaveOffertaVendita)

            If (buonFine = True) Then
                DBDataTran.Commit()
                DBData.Close()
                Return True
            Else
                Throw New Exception("er_AggiornaLegamiDDTCicloAttivo")
            End If

        Catch ex As Exception
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBData Is Nothing Then
                If DBData.State <> ConnectionState.Closed Then
                    DBData.Close()
                End If
            End If
        End Try
    End Function

End Class
