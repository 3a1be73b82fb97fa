' Edits existing sales DDT rows inside an ODBC connection and transaction supplied by the caller,
' except for one overload that opens its own. ModificaRigaDDTVendita reloads the stored row and
' derives the weight, discounted and converted price and totals from it. It writes them through
' the private ModificaRigaDDTVendita_Dati UPDATE, then may rebuild bill-of-material components,
' redo stock movements and packaging, and refresh order progress and the DDT header. The
' ModificaPrezzoRigaDDTVendita overloads chain from connection-owning, to key-based, to row-based,
' and only the last one writes anything. Every failure throws a coded message that is caught,
' logged and turned into False.
Imports TelnoVan.TelnoVan

Imports System.Data.Odbc
Imports System.IO

Partial Public Class FunzioniDDTVendita

#Region " Gestione ddt "


    ''' <summary>
    ''' Modifica riga ddt vendita</summary>
    ''' <remarks>
    ''' Utilizzata in manutenzione e nell'importazione ddt di vendita.</remarks>
    Public Function ModificaRigaDDTVendita(ByRef dbDataRead As OdbcConnection, _
                                           ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                           ByVal ChiaveRiga As Integer, ByVal CodiceProdotto As String, ByVal DescrizioneProdotto As String, _
                                           ByVal Magazzino As String, ByVal UM As String, ByVal Quantita As Decimal, _
                                           ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, _
                                           ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, _
                                           ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal, _
                                           ByVal CodiceIva As String, ByVal DataConsegna As Integer, _
                                           ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal, _
                                           ByVal Agente As String, ByVal ProvvigioneAgente As Decimal, _
                                           ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal, _
                                           ByVal RiferimentiCliente As String, ByVal DataRiferimentiCliente As Integer, _
                                           ByVal Omaggio As Boolean, _
                                           ByVal MemorizzaDistintaElos As Boolean, _
                                           ByVal ComportamentoKitElos As Boolean, _
                                           ByVal AggiornaTestata As Boolean, ByVal RicalcolaAutoPesiColli As Boolean, _
                                           ByVal Promozione As Integer, ByVal aggFlagStampato As Boolean, _
                                           ByVal UMVendita As String, ByVal QuantitaVendita As Decimal, _
                                           ByVal PrezzoVendita As Decimal, ByVal Commessa As String) As Boolean
        ' The stored row is read first because its old quantity, weight, currency, units, causale,
        ' customer and order links drive every later step, while the parameters supply only the
        ' new values.
        Try
            'oggetti
            Dim objFunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)
            Dim objFunzioniProdotti As New FunzioniProdotti(Login)
            Dim objFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim objRigaDDT As FunzioniDDTVendita.RigaDDT

            'recupero la riga del ddt originaria
            objRigaDDT = RecuperaRigaDDTVendita(DBdata, DBdataTran, ChiaveRiga, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A key of zero or less means the row was not found. The exception text names the
            ' failing step so the log shows where the edit stopped.
            If objRigaDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTVendita")

            'recupero il prodotto
            Dim objProdotto As FunzioniProdotti.Prodotto = Nothing
            ' Only normal rows load a product, so comment and note rows keep objProdotto as
            ' Nothing. The warehouse condition tests TipoRiga before reading LivelloProd, so that
            ' empty product is never used.
            If objRigaDDT.TipoRiga = TipoRigaCicloAttivo.Normale Then
                objProdotto = objFunzioniProdotti.PrelevaProdotto(DBdata, DBdataTran, objRigaDDT.Prodotto, False, False)
                ' Appending "" turns a Nothing code into an empty string, so a missing product and
                ' a blank code both abort the edit.
                If objProdotto.Codice & "" = "" Then Throw New Exception("er_PrelevaProdotto_" & objRigaDDT.Prodotto)
            End If

            'peso riga 
            ' se la UM di vendita ha un peso associato converto la quantita di vendita,
            ' altrimenti faccio una proporzione quantita : peso netto = quantita nuova : X
            Dim PesoRiga As Decimal = 0
            ' The lookup uses the sales unit already stored on the row, not the UMVendita
            ' parameter, while the amount converted is the new QuantitaVendita.
            If (Utility.GetCodeValue(dbDataRead, "an_unitmisurapeso", objRigaDDT.UMVendita, "CODICE", "CODICE", True, Nothing, "", -1) & "").trim <> "" Then
                Dim PesoProdotto As Decimal = Utility.ConversionePesoProdotti(dbDataRead, objRigaDDT.UMVendita, QuantitaVendita)
                ' The conversion helper signals failure with -1, which is checked before it can be
                ' stored as a weight.
                If PesoProdotto = -1 Then Throw New Exception("er_ ConversionePesoProdotti")
                PesoRiga = PesoProdotto
            Else
                ' When the unit has no weight, the stored weight is scaled by the base quantity.
                ' For example, 12 kg for 4 pieces is 3 per piece, so a new Quantita of 10 gives
                ' 30. If the stored weight or quantity is zero, PesoRiga stays 0.
                If objRigaDDT.Peso > 0 _
                AndAlso objRigaDDT.Quantita > 0 Then PesoRiga = (objRigaDDT.Peso / objRigaDDT.Quantita) * Quantita
            End If
            'recupero il prezzo scontato
            Dim objFunzioniElementi As New FunzioniElementi(Login)
            ' The discounted price is built from PrezzoVendita, the price in the sales unit, not
            ' from Prezzo, so the totals below are in sales-unit terms.
            Dim PrezzoScontato As Decimal = CalcolaPrezzoScontatoRigaDDT(PrezzoVendita, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, Omaggio)
            ' Cambio stays 1 and the converted price equals the discounted price unless the
            ' currency branch below replaces them. Both are written to the row as CAMBIO and as
            ' the base of VATOTVA.
            Dim Cambio As Decimal = 1
            Dim PrezzoInEuro As Decimal = PrezzoScontato
            ' Conversion runs only when the row has a non-blank currency that differs from the
            ' company currency. A rate of 0 after the call is treated as a failed lookup.
            If Login.ValutaAzienda <> objRigaDDT.Valuta AndAlso (objRigaDDT.Valuta & "").Trim <> "" Then
                PrezzoInEuro = Utility.CambioValuta(dbDataRead, Login.ValutaAzienda, objRigaDDT.Valuta, objRigaDDT.DataDDT, PrezzoScontato, Cambio)
                If Cambio = 0 Then Throw New Exception("er_CambioUtilizzato")
            End If

            'recupero dati per l'aggiornamento della riga
            Dim VaTot As Decimal = Math.Round((PrezzoScontato * QuantitaVendita), 2, MidpointRounding.AwayFromZero)
            ' Both totals multiply by QuantitaVendita and round to 2 decimals with ties away from
            ' zero. For example, 3.335 × 3 = 10.005 gives 10.01, where banker's rounding would
            ' give 10.00. They go to the row UPDATE with the computed weight and rate, and
            ' consortium, association and area manager are carried over unchanged from the stored
            ' row.
            Dim VaTotVa As Decimal = Math.Round((PrezzoInEuro * QuantitaVendita), 2, MidpointRounding.AwayFromZero)

            'aggiorno i dati
            If Not ModificaRigaDDTVendita_Dati(DBdata, DBdataTran, _
                                               ChiaveRiga, objRigaDDT.TipoRiga, CodiceProdotto, DescrizioneProdotto, _
                                              Magazzino, UM, Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, _
                                              CodiceIva, DataConsegna, PesoRiga, Capozona, ProvvigioneCapozona, Agente, ProvvigioneAgente, _
                                              Negozio, ProvvigioneNegozio, RiferimentiCliente, DataRiferimentiCliente, Omaggio, _
                                              objRigaDDT.Consorzio, objRigaDDT.Associazione, objRigaDDT.AreaManager, _
                                              VaTot, Cambio, VaTotVa, Promozione, _
                                              UMVendita, QuantitaVendita, PrezzoVendita, Commessa) _
              Then Throw New Exception("er_ModificaRigaDDTVendita_Dati")


            ' Existing components are deleted before the children of the new CodiceProdotto are
            ' inserted, so repeated edits never pile up duplicates. If the product has no children
            ' at the DDT date, the row ends with no components.
            If MemorizzaDistintaElos Then
                'memorizzo i componenti della distinta 
                If Not EliminaRigaDDTVendita_Distinta(DBdata, DBdataTran, ChiaveRiga) _
                 Then Throw New Exception("er_EliminaRigaDDTVendita_Distinta")
                Dim objFunzioniDistintaBase As New FunzioniDistintaBase(Login)
                Dim ArrDistinta As ArrayList = objFunzioniDistintaBase.RecuperaFigli(DBdata, DBdataTran, CodiceProdotto, objRigaDDT.DataDDT, "", 1, False)
                If ArrDistinta.Count > 0 Then
                    Dim objDistinta As FunzioniDistintaBase.DistintaBase
                    For Each objDistinta In ArrDistinta
                        ' Any single insert failure aborts the whole edit. Components written
                        ' before it stay only inside the caller's transaction.
                        If Not InserisciRigaDDTVendita_Distinta(DBdata, DBdataTran, ChiaveRiga, objDistinta.Codice, objDistinta.Coefficiente) _
                         Then Throw New Exception("er_InserisciRigaDDTVendita_Distinta")
                    Next
                End If
            End If

            'recupero la causale
            Dim objCausale As FunzioniAnagrafiche.CausaleVendita = objFunzioniAnagrafiche.RecuperaCausaleVendita(dbDataRead, objRigaDDT.CausaleVendita)
            ' The causale comes from the stored row and is read on dbDataRead, outside the
            ' transaction. A blank code means it was not found.
            If (objCausale.Codice & "").Trim = "" Then Throw New Exception("er_objCausale_" & objRigaDDT.CausaleVendita)

            'gestione del magazzino
            If objRigaDDT.TipoRiga = TipoRigaCicloAttivo.Normale _
            AndAlso objProdotto.LivelloProd <> FunzioniProdotti.LivelloProdotto.Servizi _
            AndAlso Not objCausale.NoMovMaga Then
                ' Stock handling is reached only for normal rows whose product is not a service
                ' and whose causale moves stock.
                Dim objFunzioniMagazzino As New FunzioniMagazzino(Login)

                '10/02/2014 aggiunto per la gestione del controllo qualita'
                If objRigaDDT.Quantita <> Quantita _
                OrElse Magazzino <> objRigaDDT.Magazzino Then
                    ' This block runs only when the quantity or the warehouse changed. Edits to
                    ' price, discounts or descriptions leave existing movements and packaging as
                    ' they are.
                    Dim objFunzioniControlloQualita As New FunzioniControlloQualita(Login)
                    Dim objParametriCQ As FunzioniProdotti.ParametriControlloQualita = objFunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(dbDataRead, objRigaDDT.Prodotto)
                    Dim AggiornaMagazzino As Boolean = True
                    ' For traced products, the pickings recorded for this row in the old warehouse
                    ' are summed. Any positive total skips the rebuild, so those movements stay
                    ' tied to the pickings.
                    If objParametriCQ.Tracciabilita Then
                        'se sulla riga esistono prelievi il magazzino non viene aggiornato
                        Dim QuantitaPrelevata As Decimal = 0
                        Dim ArrPrelievi As ArrayList = objFunzioniControlloQualita.RecuperaPrelievi(DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTVendita, ChiaveRiga, objRigaDDT.Magazzino, 0)
                        For Each objPrelievo As FunzioniControlloQualita.Prelievo In ArrPrelievi
                            QuantitaPrelevata += objPrelievo.Quantita
                        Next
                        If QuantitaPrelevata > 0 Then AggiornaMagazzino = False
                    End If

                    ' When skipped, neither movements nor packaging are touched, but the order and
                    ' header steps below still run.
                    If AggiornaMagazzino Then
                        'recupero il magazzino
                        Dim objMagazzino As FunzioniMagazzino.Magazzino = objFunzioniMagazzino.RecuperaInformazioniMazzino(dbDataRead, Magazzino)
                        ' The warehouse looked up here is the new Magazzino parameter, which
                        ' receives the replacement movement.
                        If (objMagazzino.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaInformazioniMazzino" & Magazzino)

                        'recupero l'intestatario
                        Dim objCliente As FunzioniElementi.AnagraficaElementi = objFunzioniElementi.PrelevaAnagraficaElementi(dbDataRead, objRigaDDT.CodiceIntestatario, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                        If (objCliente.Codice & "").Trim = "" Then Throw New Exception("er_objClie_" & objRigaDDT.CodiceIntestatario)
                        ' The holder type taken from the customer record is passed to the movement
                        ' together with the stored holder code.
                        Dim TipoIntestatario As String = objCliente.Tipo

                        'elimino i movimenti della riga
                        If Not objFunzioniMagazzino.EliminaMovimentiMagazzinoDaChiaveRigaDDT(DBdata, DBdataTran, CInt(objRigaDDT.ChiaveDDT), TipoDDT.Vendita, objRigaDDT.Chiave, False) _
                         Then Throw New Exception("er_EliminaMovimentiMagazzinoDaChiaveRigaDDT")

                        'inserisco il nuovo movimento
                        If objRigaDDT.ChiaveRigaOrdine > 0 Then
                            ' The row's old movements were deleted just above, so each rebuild
                            ' leaves a single new movement. A linked order row is reloaded for its
                            ' number, date and warehouse, and a missing one aborts.
                            Dim objRigaOrdine As FunzioniOrdiniVendita.RigaOrdine = objFunzioniOrdiniVendita.RecuperaRigaOrdineVendita(DBdata, DBdataTran, objRigaDDT.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                            If Not objRigaOrdine.Chiave > 0 Then Throw New Exception("er_RigaOrdine")
                            ' VenditaConOrdine is the default. A gift causale maps to
                            ' OmaggioConOrdine and a return causale maps to Reso.
                            Dim Comportamento As FunzioniMagazzino.ComportamentoCausale = FunzioniMagazzino.ComportamentoCausale.VenditaConOrdine
                            If objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.Omaggio Then
                                Comportamento = FunzioniMagazzino.ComportamentoCausale.OmaggioConOrdine
                            ElseIf objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.Reso Then
                                Comportamento = FunzioniMagazzino.ComportamentoCausale.Reso
                            End If
                            ' The movement uses the stored product and base unit with the new
                            ' Quantita and the converted price. The DDT date serves as both the
                            ' movement and document date.
                            Dim ChiaveMovimento As Integer = objFunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(dbDataRead, DBdata, DBdataTran, _
                                                            objMagazzino, objRigaDDT.Prodotto, Comportamento, objRigaDDT.UnitaMisura, Quantita, PrezzoInEuro, _
                                                            objRigaDDT.DataDDT, TipoIntestatario, objRigaDDT.CodiceIntestatario, _
                                                            CInt(objRigaDDT.ChiaveDDT), ChiaveRiga, objRigaDDT.NumeroDDT, objRigaDDT.DataDDT, TipoDDT.Vendita, _
                                                            objRigaDDT.ChiaveOrdine, objRigaDDT.ChiaveRigaOrdine, objRigaOrdine.NumeroOrdine, objRigaOrdine.DataOrdine, TipoOrdine.Vendita, _
                                                            0, 0, TipoFattura.Nessuno, "", 0, "", 0, 0, "", 0, 0, 0, 0, "", _
                                                            objRigaOrdine.Magazzino, objMagazzino.UbicazioneDefaultSpedizione, 0)
                            ' A non-positive movement key is the failure signal from the insert.
                            If Not ChiaveMovimento > 0 Then Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                        Else
                            ' Without an order link, VenditaDDTDiretta is the default. A gift
                            ' causale still maps to OmaggioConOrdine and a return causale to Reso,
                            ' and all order fields are passed as zero or empty.
                            Dim Comportamento As FunzioniMagazzino.ComportamentoCausale = FunzioniMagazzino.ComportamentoCausale.VenditaDDTDiretta
                            If objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.Omaggio Then
                                Comportamento = FunzioniMagazzino.ComportamentoCausale.OmaggioConOrdine
                            ElseIf objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.Reso Then
                                Comportamento = FunzioniMagazzino.ComportamentoCausale.Reso
                            End If
                            Dim ChiaveMovimento As Integer = objFunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(dbDataRead, DBdata, DBdataTran, _
                                                            objMagazzino, objRigaDDT.Prodotto, Comportamento, objRigaDDT.UnitaMisura, Quantita, PrezzoInEuro, _
                                                            objRigaDDT.DataDDT, TipoIntestatario, objRigaDDT.CodiceIntestatario, _
                                                            CInt(objRigaDDT.ChiaveDDT), ChiaveRiga, objRigaDDT.NumeroDDT, objRigaDDT.DataDDT, TipoDDT.Vendita, _
                                                            0, 0, "", 0, TipoOrdine.Nessuno, _
                                                            0, 0, TipoFattura.Nessuno, "", 0, "", 0, 0, "", 0, 0, 0, 0, "", _
                                                            "", objMagazzino.UbicazioneDefaultSpedizione, 0)
                            ' Same failure check as in the order branch.
                            If Not ChiaveMovimento > 0 Then Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                        End If

                        'ricalcolo gli imballi della riga
                        Dim ArrImballi As ArrayList = RecuperaImballiRigaDDT(DBdata, DBdataTran, objRigaDDT.Chiave)
                        ' Every packaging component of the row is deleted before the group is
                        ' recomputed for the changed quantity. The items are typed Object, so
                        ' chiave is resolved by late binding at run time.
                        For Each objImballo As Object In ArrImballi
                            If Not EliminaComponenteImballoRigaDDT(DBdata, DBdataTran, objImballo.chiave) _
                             Then Throw New Exception("er_EliminaComponenteImballoRigaDDT_" & objImballo.chiave)
                        Next
                        ' The regroup runs even when the row had no packaging, and its failure
                        ' aborts the edit.
                        If Not RicalcolaGruppoImballiRigaDDT(dbDataRead, DBdata, DBdataTran, ChiaveRiga, True, False) _
                         Then Throw New Exception("er_RicalcolaGruppoImballiRigaDDT_" & ChiaveRiga)
                    End If
                End If


            End If


            'aggiorno la riga dell'ordine associato 
            If objRigaDDT.ChiaveRigaOrdine > 0 _
             AndAlso Not objFunzioniOrdiniVendita.aggAvanzBolleRigaOrdVen(DBdata, DBdataTran, objRigaDDT.ChiaveRigaOrdine, True, False, 0) Then
                ' Order progress is refreshed whenever the row is linked to an order, whether or
                ' not the stock block ran, so order totals reflect the saved quantity.
                Throw New Exception("er_aggAvanzBolleRigaOrdVen_" & objRigaDDT.ChiaveRigaOrdine)
            End If

            'aggiorna testata ddt
            If AggiornaTestata Then
                ' The header update is optional. The caller's RicalcolaAutoPesiColli and
                ' aggFlagStampato flags are passed through unchanged.
                If Not AggiornaTestataDDTVendita(DBdata, DBdataTran, CInt(objRigaDDT.ChiaveDDT), RicalcolaAutoPesiColli, aggFlagStampato) _
                 Then Throw New Exception("er_AggiornaTestataDDTVendita_" & objRigaDDT.ChiaveDDT)
            End If

            'tutto ok
            ModificaRigaDDTVendita = True

        Catch ex As Exception
            ' Failures are logged and reported as False without a rollback. The transaction
            ' belongs to the caller, who must discard the partial work.
            Utility.LogRecord(ex, Login.Utente)
            ModificaRigaDDTVendita = False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites all editable columns of one row in a single UPDATE. Both the full edit and the
    ''' price-only edit funnel through here, so a new column must be supplied by both callers.
    ''' </summary>
    Private Function ModificaRigaDDTVendita_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                  ByVal ChiaveRiga As Integer, _
                                                  ByVal TipoRiga As TipoRigaCicloAttivo, _
                                                  ByVal CodiceProdotto As String, ByVal DescrizioneProdotto As String, _
                                                  ByVal Magazzino As String, ByVal UM As String, _
                                                  ByVal Quantita As Decimal, ByVal Prezzo As Decimal, _
                                                  ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, _
                                                  ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, _
                                                  ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal, _
                                                  ByVal CodiceIva As String, _
                                                  ByVal DataConsegna As Integer, ByVal Peso As Decimal, _
                                                  ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal, _
                                                  ByVal Agente As String, ByVal ProvvigioneAgente As Decimal, _
                                                  ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal, _
                                                  ByVal RiferimentiCliente As String, ByVal DataRiferimentiCliente As Integer, _
                                                  ByVal Omaggio As Boolean, _
                                                  ByVal Consorzio As String, ByVal Associazione As String, ByVal AreaManager As String, _
                                                  ByVal VaTot As Decimal, _
                                                  ByVal Cambio As Decimal, ByVal VaTotVa As Decimal, _
                                                  ByVal Promozione As Integer, _
                                                  ByVal UMVendita As String, ByVal QuantitaVendita As Decimal, _
                                                  ByVal PrezzoVendita As Decimal, ByVal Commessa As String) As Boolean
        Try
            ' Comment and note rows are always saved with quantity 1, whatever quantity is passed.
            If TipoRiga = TipoRigaCicloAttivo.Commento OrElse TipoRiga = TipoRigaCicloAttivo.Nota Then Quantita = 1

            ' Five values use ? placeholders and the rest are inlined as literals. ODBC binds ? by
            ' position, so the AddWithValue calls below must keep this order: user, program,
            ' warehouse, unit, VAT code.
            Dim strSQL As String = "UPDATE dt_ddtven_rows"
            ' The modification time comes from the database clock, not the application.
            strSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            strSQL &= " PWUTENTE=?,"
            strSQL &= " PWPROGRAMMA=?,"

            strSQL &= " MAGAZZINO=?,"
            strSQL &= " UM=?,"
            ' Decimals are rounded to 6 places and any comma is replaced by a dot, so a culture
            ' with comma separators still yields a valid SQL literal. For example, 1,5 becomes
            ' 1.5.
            strSQL &= " QUANTITA=" & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            ' Text values pass through Utility.ValidateString before being placed between quotes.
            ' RiferimentiCliente uses the TestoLibero mode, while the codes and descriptions use
            ' TuttoAttaccato.
            strSQL &= " CODICEARTICOLO='" & Utility.ValidateString(CodiceProdotto & "", MatchType.TuttoAttaccato) & "',"
            strSQL &= " DESCRIZIONEARTICOLO='" & Utility.ValidateString(DescrizioneProdotto & "", MatchType.TuttoAttaccato) & "',"
            strSQL &= " PREZZO=" & Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            strSQL &= " SCONTO1=" & Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
            strSQL &= " SCONTO2=" & Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
            strSQL &= " SCONTO3=" & Math.Round(Sconto3, 6).ToString.Replace(",", ".") & ","
            strSQL &= " SCONTO4=" & Math.Round(Sconto4, 6).ToString.Replace(",", ".") & ","
            strSQL &= " SCONTO5=" & Math.Round(Sconto5, 6).ToString.Replace(",", ".") & ","
            strSQL &= " SCONTO6=" & Math.Round(Sconto6, 6).ToString.Replace(",", ".") & ","
            strSQL &= " SCONTO7=" & Math.Round(Sconto7, 6).ToString.Replace(",", ".") & ","
            strSQL &= " SCONTO8=" & Math.Round(Sconto8, 6).ToString.Replace(",", ".") & ","
            strSQL &= " SCONTO9=" & Math.Round(Sconto9, 6).ToString.Replace(",", ".") & ","
            strSQL &= " SCONTONC=" & Math.Round(ScontoNC, 6).ToString.Replace(",", ".") & ","
            strSQL &= " CODICEIVA=?,"
            ' The integer delivery date is written quoted, while DataRiferimentiCliente below is
            ' written as a bare number.
            strSQL &= " DATACONSEGNARICHIESTA='" & DataConsegna & "',"
            strSQL &= " PESO=" & Math.Round(Peso, 6).ToString.Replace(",", ".") & ","
            strSQL &= " CAPOZONA='" & Utility.ValidateString(Capozona & "", MatchType.TuttoAttaccato) & "',"
            strSQL &= " PROVVIGIONECAPOZONA=" & Math.Round(ProvvigioneCapozona, 6).ToString.Replace(",", ".") & ","
            strSQL &= " AGENTE='" & Utility.ValidateString(Agente & "", MatchType.TuttoAttaccato) & "',"
            strSQL &= " PROVVIGIONEAGENTE=" & Math.Round(ProvvigioneAgente, 6).ToString.Replace(",", ".") & ","
            strSQL &= " NEGOZIO='" & Utility.ValidateString(Negozio & "", MatchType.TuttoAttaccato) & "',"
            strSQL &= " PROVVIGIONENEGOZIO=" & Math.Round(ProvvigioneNegozio, 6).ToString.Replace(",", ".") & ","
            strSQL &= " RIFERIMENTICLIENTE='" & Utility.ValidateString(RiferimentiCliente & "", MatchType.TestoLibero) & "',"
            strSQL &= " DATARIFERIMENTICLIENTE=" & DataRiferimentiCliente & ","
            ' The Boolean gift flag is stored as an integer through Utility.Convert_BooleanToInt.
            strSQL &= " OMAGGIO=" & Utility.Convert_BooleanToInt(Omaggio) & ","
            strSQL &= " ASSOCIAZIONE='" & Utility.ValidateString(Associazione & "", MatchType.TuttoAttaccato) & "',"
            strSQL &= " CONSORZIO='" & Utility.ValidateString(Consorzio & "", MatchType.TuttoAttaccato) & "',"
            strSQL &= " AREAMANAGER='" & Utility.ValidateString(AreaManager & "", MatchType.TuttoAttaccato) & "',"
            strSQL &= " VATOT=" & Math.Round(VaTot, 6).ToString.Replace(",", ".") & ","
            strSQL &= " CAMBIO=" & Math.Round(Cambio, 6).ToString.Replace(",", ".") & ","
            strSQL &= " VATOTVA=" & Math.Round(VaTotVa, 6).ToString.Replace(",", ".") & ","
            strSQL &= " PROMOZIONE=" & Promozione & ","
            strSQL &= " UMVEN='" & Utility.ValidateString(UMVendita & "", MatchType.TuttoAttaccato) & "',"
            strSQL &= " COMMESSA='" & Utility.ValidateString(Commessa & "", MatchType.TuttoAttaccato) & "',"
            strSQL &= " QTAVEN=" & Math.Round(QuantitaVendita, 6).ToString.Replace(",", ".") & ","
            strSQL &= " PRZVEN=" & Math.Round(PrezzoVendita, 6).ToString.Replace(",", ".")
            ' The row is selected by its key alone, so the caller must have checked that the key
            ' exists.
            strSQL &= " WHERE CHIAVE=" & ChiaveRiga

            ' The command is enlisted in the caller's transaction, so the UPDATE commits or rolls
            ' back with the other steps.
            Dim objCommand As New OdbcCommand(strSQL, DBdata, DBdataTran)
            ' Parameter names are only labels here, because binding follows the order of these
            ' calls.
            objCommand.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            objCommand.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            objCommand.Parameters.AddWithValue("MAGAZZINO", Magazzino & "")
            objCommand.Parameters.AddWithValue("UM", UM & "")
            objCommand.Parameters.AddWithValue("CODICEIVA", CodiceIva & "")
            ' Exactly one affected row counts as success. A missing key, giving 0 rows, fails the
            ' call.
            If objCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaRigaDDTVendita_Dati")

            ModificaRigaDDTVendita_Dati = True

        Catch ex As Exception
            ' Errors are logged and turned into False, and the caller decides whether to roll
            ' back.
            Utility.LogRecord(ex, Login.Utente)
            ModificaRigaDDTVendita_Dati = False
        End Try
    End Function

    ''' <summary>
    ''' Modifica prezzo della riga ddt vendita</summary>
    Public Function ModificaPrezzoRigaDDTVendita(ByVal Chiave As Integer, ByVal Prezzo As Decimal, _
                                                  ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, _
                                                  ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, _
                                                  ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal, _
                                                  ByVal VaTot As Decimal, ByVal Cambio As Decimal, ByVal VaTotVA As Decimal, _
                                                  ByVal omaggio As Boolean, ByVal aggTestata As Boolean, ByVal aggFlagStampato As Boolean, ByVal PrezzoVendita As Decimal) As Boolean
        ' This overload owns its connection and transaction, for callers that change only a price
        ' without an open transaction.
        Dim objCon As New OdbcConnection
        Dim objTran As OdbcTransaction = Nothing
        Try
            'inizializzo la connessione
            objCon.ConnectionString = Login.DBAziendaString
            ' If Open fails, objTran is still Nothing, so the Catch skips the rollback.
            objCon.Open()
            'inizializzo 
            objTran = objCon.BeginTransaction
            ' The inner overloads take omaggio before the totals, unlike this one, so arguments
            ' are reordered here.
            If Not ModificaPrezzoRigaDDTVendita(objCon, objTran, _
                                                Chiave, _
                                                Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, _
                                                omaggio, _
                                                VaTot, Cambio, VaTotVA, _
                                                aggTestata, aggFlagStampato, PrezzoVendita) _
             Then Throw New Exception("er_ModificaPrezzoRigaDDTVendita_" & Chiave)
            ' The commit happens only after the whole chain returned True, and the connection is
            ' closed straight after.
            objTran.Commit()
            objCon.Close()
            ModificaPrezzoRigaDDTVendita = True
        Catch ex As Exception
            ' The rollback runs only if a transaction was started, and it undoes the row and
            ' header changes together.
            If Not objTran Is Nothing Then objTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ModificaPrezzoRigaDDTVendita = False
        Finally
            ' Finally closes the connection on failure paths too, and is skipped when the success
            ' path already closed it.
            If objCon.State <> ConnectionState.Closed Then objCon.Close()
        End Try
    End Function

    ''' <summary>
    ''' This overload works inside the caller's transaction and resolves the key to the stored row
    ''' before delegating.
    ''' </summary>
    Public Function ModificaPrezzoRigaDDTVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                 ByVal Chiave As Integer, _
                                                  ByVal Prezzo As Decimal, _
                                                  ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, _
                                                  ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, _
                                                  ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, _
                                                  ByVal ScontoNC As Decimal, _
                                                  ByVal omaggio As Boolean, _
                                                  ByVal VaTot As Decimal, ByVal Cambio As Decimal, ByVal VaTotVA As Decimal, _
                                                 ByVal aggTestata As Boolean, ByVal aggFlagStampato As Boolean, _
                                                 ByVal PrezzoVendita As Decimal) As Boolean
        Try
            Dim objRigaDDT As FunzioniDDTVendita.RigaDDT = RecuperaRigaDDTVendita(DBdata, DBdataTran, Chiave, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A missing row stops the edit before anything is written.
            If objRigaDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTVendita")

            'aggiorno i costi della riga
            If Not ModificaPrezzoRigaDDTVendita(DBdata, DBdataTran, objRigaDDT, _
                                                Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, _
                                                omaggio, _
                                                VaTot, Cambio, VaTotVA, _
                                                aggTestata, aggFlagStampato, PrezzoVendita) _
             Then Throw New Exception("er_ModificaPrezzoRigaDDTVendita_" & Chiave)

            'tutto ok
            ModificaPrezzoRigaDDTVendita = True

        Catch ex As Exception
            ' Logged and reported as False, and the caller's transaction is left for the caller to
            ' handle.
            Utility.LogRecord(ex, Login.Utente)
            ModificaPrezzoRigaDDTVendita = False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites only the pricing fields: price, discounts, gift flag, totals, rate and sales price.
    ''' Every other column is written back from objRigaOri. VaTot, Cambio and VaTotVA are stored
    ''' exactly as given, with no recomputation, so they must be consistent with the price.
    ''' </summary>
    Public Function ModificaPrezzoRigaDDTVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                       ByVal objRigaOri As FunzioniDDTVendita.RigaDDT, _
                                       ByVal Prezzo As Decimal, _
                                       ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, _
                                       ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, _
                                       ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, _
                                       ByVal ScontoNC As Decimal, ByVal omaggio As Boolean, _
                                       ByVal VaTot As Decimal, ByVal Cambio As Decimal, ByVal VaTotVA As Decimal, _
                                       ByVal aggTestata As Boolean, ByVal aggFlagStampato As Boolean, _
                                       ByVal PrezzoVendita As Decimal) As Boolean
        Try
            ' Quantity, weight and warehouse are written back unchanged, so no stock, packaging or
            ' order steps follow here.
            If Not ModificaRigaDDTVendita_Dati(DBdata, DBdataTran, _
                                               objRigaOri.Chiave, objRigaOri.TipoRiga, objRigaOri.Prodotto, objRigaOri.DescrizioneProdotto, _
                                              objRigaOri.Magazzino, objRigaOri.UnitaMisura, objRigaOri.Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, _
                                              objRigaOri.CodiceIva, objRigaOri.DataConsegnaRichiesta, objRigaOri.Peso, objRigaOri.Capozona, objRigaOri.ProvvigioneCapozona, objRigaOri.Agente, objRigaOri.ProvvigioneAgente, _
                                              objRigaOri.Negozio, objRigaOri.ProvvigioneNegozio, objRigaOri.Riferimenti, objRigaOri.DataRiferimenti, omaggio, _
                                              objRigaOri.Consorzio, objRigaOri.Associazione, objRigaOri.AreaManager, _
                                              VaTot, Cambio, VaTotVA, objRigaOri.Promozione, _
                                              objRigaOri.UMVendita, objRigaOri.QuantitaVendita, PrezzoVendita, _
                                              objRigaOri.Commessa) _
              Then Throw New Exception("er_ModificaRigaDDTVendita_Dati" & objRigaOri.Chiave)

            'aggiorna testata ddt
            If aggTestata Then
                ' False is passed where ModificaRigaDDTVendita forwards RicalcolaAutoPesiColli,
                ' and only the printed flag comes from the caller.
                If Not AggiornaTestataDDTVendita(DBdata, DBdataTran, CInt(objRigaOri.ChiaveDDT), False, aggFlagStampato) _
                 Then Throw New Exception("er_AggiornaTestataDDTVendita_" & objRigaOri.ChiaveDDT)
            End If

            'tutto ok
            ModificaPrezzoRigaDDTVendita = True

        Catch ex As Exception
            ' Any failure is logged and returned as False for the caller to roll back.
            Utility.LogRecord(ex, Login.Utente)
            ModificaPrezzoRigaDDTVendita = False
        End Try
    End Function


#End Region

End Class
