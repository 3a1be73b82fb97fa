' Builds the pending offer lines ("in transito") for a promotional campaign, and maps a data row
' into an offer-line structure. The public entry without a connection opens an ODBC connection and
' transaction and delegates to the overload that takes them. That overload resolves the customer,
' then the campaign tier that fits the requested quantity, then the campaign itself. It may write
' a description-only promotion line, then writes one priced line for the promoted product and one
' free line for each gift item of the tier. Every write runs in the caller's transaction, so a
' failure part-way leaves earlier lines pending until the caller rolls back, as the self-contained
' overload does.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOfferteVendita

#Region "Pro:Gest - Gestionale Aziendale"

#Region "Inizializzatore"
#End Region

#Region "Proprietà del Modulo"
#End Region

#Region "Metodi Privati del Modulo"

    ''' <summary>
    ''' Copies the current row of an enumerator into a new RigaOffertaInTransito, reading each field
    ''' by its column name. RigheDati must already be positioned on a row, since Current is read
    ''' directly and MoveNext is never called here. The values are assigned without conversion, so a
    ''' missing column or an incompatible value throws; that lands in the Catch, which logs the
    ''' error and returns Nothing instead of a partly filled line.
    ''' </summary>
    Private Function RiempiStrutturaRigaOffertaInTransito(ByVal RigheDati As IEnumerator,
                                                          ByVal ArrayNote As ArrayList) As RigaOffertaInTransito
        Try

            ' A fresh structure is created for each call, so lines built from successive rows
            ' never share state.
            Dim Riga As New RigaOffertaInTransito

            Riga.Chiave = RigheDati.Current("CHIAVE")
            Riga.TipoProdotto = RigheDati.Current("TIPOPRODOTTO")
            Riga.CodiceCliente = RigheDati.Current("ELEMENTO")
            Riga.ClienteFatturazione = RigheDati.Current("CLIENTEFATTURAZIONE")
            Riga.Valuta = RigheDati.Current("VALUTA")
            Riga.CausaleVendita = RigheDati.Current("CAUSALE")

            ' The row stores the line type as a code from "1" to "5", and each code maps to one
            ' TipoRigaCicloAttivo member. Any other value, or an empty one, matches no Case, and
            ' TipoRiga keeps its default value, with no error.
            Select Case RigheDati.Current("TIPORIGA")
                Case "1"
                    Riga.TipoRiga = TipoRigaCicloAttivo.Abbinata
                Case "2"
                    Riga.TipoRiga = TipoRigaCicloAttivo.Commentata
                Case "3"
                    Riga.TipoRiga = TipoRigaCicloAttivo.NonPresentiSottoScorta
                Case "4"
                    Riga.TipoRiga = TipoRigaCicloAttivo.Promozione
                Case "5"
                    Riga.TipoRiga = TipoRigaCicloAttivo.DistintaBase
            End Select

            Riga.DataConsegnaRichiesta = RigheDati.Current("DATACONSEGNARICHIESTA")
            Riga.DataCreazioneRiga = RigheDati.Current("DATACREAZIONERIGA")
            Riga.Prodotto = RigheDati.Current("CODICEARTICOLO")
            Riga.DescrizioneProdotto = RigheDati.Current("DESCRIZIONEARTICOLO")
            Riga.UnitaMisura = RigheDati.Current("UM")
            Riga.Quantita = RigheDati.Current("QUANTITA")
            Riga.Prezzo = RigheDati.Current("PREZZO")
            Riga.Sconto1 = RigheDati.Current("SCONTO1")
            Riga.Sconto2 = RigheDati.Current("SCONTO2")
            Riga.Sconto3 = RigheDati.Current("SCONTO3")
            Riga.Sconto4 = RigheDati.Current("SCONTO4")
            Riga.Sconto5 = RigheDati.Current("SCONTO5")
            Riga.Sconto6 = RigheDati.Current("SCONTO6")
            Riga.Sconto7 = RigheDati.Current("SCONTO7")
            Riga.Sconto8 = RigheDati.Current("SCONTO8")
            Riga.Sconto9 = RigheDati.Current("SCONTO9")
            Riga.ScontoNC = RigheDati.Current("SCONTONC")
            Riga.Riferimenti = RigheDati.Current("RIFERIMENTICLIENTE")
            Riga.DataRiferimenti = RigheDati.Current("DATARIFERIMENTICLIENTE")
            Riga.CodiceIva = RigheDati.Current("CODICEIVA")
            Riga.Capozona = RigheDati.Current("CAPOZONA")
            Riga.ProvvigioneCapozona = RigheDati.Current("PROVVIGIONECAPOZONA")
            Riga.Agente = RigheDati.Current("AGENTE")
            Riga.ProvvigioneAgente = RigheDati.Current("PROVVIGIONEAGENTE")
            Riga.Negozio = RigheDati.Current("NEGOZIO")
            Riga.ProvvigioneNegozio = RigheDati.Current("PROVVIGIONENEGOZIO")
            Riga.Promozione = RigheDati.Current("PROMOZIONE")
            Riga.DistintaBase = RigheDati.Current("DISTINTABASE")
            Riga.Omaggio = RigheDati.Current("OMAGGIO")

            ' The notes list is cloned, not assigned, so later changes to the caller's ArrayList
            ' do not reach this line. ArrayList.Clone is shallow, so the note objects themselves
            ' are still shared. When ArrayNote is Nothing, ListaNote is left as the structure
            ' initialised it.
            If ArrayNote IsNot Nothing Then
                Riga.ListaNote = ArrayNote.Clone
            End If

            ' The dimension and volume fields come straight from their columns, with no check that
            ' they agree with each other.
            Riga.dimensLun = RigheDati.Current("DIMENSLUN")
            Riga.dimensLar = RigheDati.Current("DIMENSLAR")
            Riga.dimensAlt = RigheDati.Current("DIMENSALT")
            Riga.dimensioni = RigheDati.Current("DIMENSIONI")
            Riga.volume = RigheDati.Current("VOLUME")
            Riga.KKit = RigheDati.Current("KKIT")

            ' The sales unit, quantity and price are kept apart from UnitaMisura, Quantita and
            ' Prezzo. The insert calls below fill both groups, passing the same unit and quantity
            ' twice.
            Riga.UMVendita = RigheDati.Current("UMVEN")
            Riga.QuantitaVendita = RigheDati.Current("QTAVEN")
            Riga.PrezzoVendita = RigheDati.Current("PRZVEN")

            Riga.Commessa = RigheDati.Current("COMMESSA")
            Riga.DataConsegnaPrevista = RigheDati.Current("DATACONSPREVISTA")
            Riga.ChiaveListino = RigheDati.Current("CHIAVELISTINO")

            Riga.PrezzoNettoListino = RigheDati.Current("PRZNETTOLISTINO")

            Return Riga

        Catch ex As Exception

            ' The error is logged under the current user, and Nothing is returned, so callers must
            ' test for Nothing before using the result.
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        End Try

    End Function

#End Region

#Region "Metodi Pubblici del Modulo"

    ''' <summary>
    ''' Self-contained entry point. It opens its own connection to the company database, runs the
    ''' transactional overload inside a new transaction, and commits only if that overload reports
    ''' success. It returns True after the commit. On any failure it rolls back and returns False,
    ''' so either all of the promotion's lines are written or none are.
    ''' </summary>
    Public Function InserisciPromozioneInTransito(ByVal CodiceCliente As String,
                                                  ByVal ClienteFatturazione As String,
                                                  ByVal CausaleVendita As String,
                                                  ByVal Valuta As String,
                                                  ByVal ChiaveDettaglioPromozione As Integer,
                                                  ByVal DataConsegnaRichiesta As Integer,
                                                  ByVal Quantita As Decimal,
                                                  ByVal DataConsegnaPrevista As Integer,
                                                  ByVal ChiaveListino As Integer) As Boolean

        ' The connection is created outside the Try so that the Finally block can still check its
        ' state and close it.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The transaction starts right after Open. If Open throws, DBdataTran stays Nothing,
            ' and the Catch skips the rollback.
            DBdataTran = DBdata.BeginTransaction

            ' The overload logs its own errors and only returns False. Throwing here sends that
            ' False into the Catch below, so the lines already inserted in this transaction are
            ' rolled back.
            If InserisciPromozioneInTransito(DBdata, DBdataTran,
                                 CodiceCliente, ClienteFatturazione,
                                 CausaleVendita, Valuta,
                                 ChiaveDettaglioPromozione,
                                 DataConsegnaRichiesta, Quantita,
                                 DataConsegnaPrevista,
                                 ChiaveListino) = False Then

                ' The message is only a key that is written to the log. The caller receives False,
                ' not this exception.
                Throw New System.Exception("er_InserisciPromozioneInTransito")

            End If

            ' Commit comes after every line has been written. Closing the connection here is
            ' repeated harmlessly by the Finally check.
            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception

            ' Rollback runs only when a transaction was actually begun, which covers both a thrown
            ' exception and a False result from the overload.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally

            ' The connection is closed on every path out of the method, whether the commit
            ' succeeded or not.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

    End Function

    ''' <summary>
    ''' Transactional worker. It uses the caller's open connection and transaction, and it never
    ''' commits or rolls back. Returns True when every line has been inserted. On any failure it
    ''' logs the error and returns False, leaving the rollback to the caller. Lines are inserted in
    ''' a fixed order: an optional description line, then the promoted product line, then one line
    ''' per gift item.
    ''' </summary>
    Public Function InserisciPromozioneInTransito(ByRef DBdata As Odbc.OdbcConnection,
                                                  ByRef DBdataTran As Odbc.OdbcTransaction,
                                                  ByVal CodiceCliente As String,
                                                  ByVal ClienteFatturazione As String,
                                                  ByVal CausaleVendita As String,
                                                  ByVal Valuta As String,
                                                  ByVal ChiaveDettaglioPromozione As Integer,
                                                  ByVal DataConsegnaRichiesta As Integer,
                                                  ByVal Quantita As Decimal,
                                                  ByVal DataConsegnaPrevista As Integer,
                                                  ByVal ChiaveListino As Integer) As Boolean

        Try

            ' Helper objects for products, price lists, campaigns and customers are built with the
            ' same Login, so they all share the company database settings and the current user.
            Dim FunzioniProd As New FunzioniProdotti(Me.Login)
            Dim FunzioniList As New FunzioniListini(Me.Login)
            Dim FunzioniCamp As New FunzioniCampagnePromozionali(Me.Login)
            Dim FunzioniElem As New FunzioniElementi(Me.Login)

            ' Loads the customer record without addresses. The boolean arguments select which
            ' parts of the record are loaded, and the later code relies on AttributiFinanziari,
            ' the agent fields and the grouping fields.
            Dim AnaElemento As FunzioniElementi.AnagraficaElementi = FunzioniElem.PrelevaAnagraficaElementi(DBdata,
                                                                                           DBdataTran,
                                                                                           CodiceCliente,
                                                                                           FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare,
                                                                                           False,
                                                                                           True,
                                                                                           False,
                                                                                           False,
                                                                                           False)
            ' An empty Codice after trimming means the customer was not found, and the whole
            ' insertion stops before any line is written.
            If Trim(AnaElemento.Codice) = "" Then

                Throw New System.Exception("er_PrelevaAnagraficaElementi")

            End If

            ' Picks the tier of the campaign detail that matches the requested Quantita. The key
            ' it returns, not ChiaveDettaglioPromozione, is stored on every line written below.
            Dim ScaglioneAdeguatoDettaglioCampagna As FunzioniCampagnePromozionali.DettaglioCampagna =
                FunzioniCamp.RecuperaScaglioneAdeguatoDettaglioCampagna(DBdata,
                                                                        DBdataTran,
                                                                        ChiaveDettaglioPromozione,
                                                                        Quantita)

            ' A key of zero or less means no tier applies to this quantity. The detail key is
            ' added to the error text so the log shows which detail failed.
            If ScaglioneAdeguatoDettaglioCampagna.Chiave <= 0 Then

                Throw New System.Exception("er_RecuperaDettaglioCampagna_" & ChiaveDettaglioPromozione)

            End If

            ' The campaign is loaded through the tier's ChiaveCampagna. Its description feeds the
            ' description line and the gift line texts.
            Dim CampagnaPromo As FunzioniCampagnePromozionali.CampagnaPromozionale =
                FunzioniCamp.RecuperaCampagnaPromozionale(DBdata,
                                                          DBdataTran,
                                                          ScaglioneAdeguatoDettaglioCampagna.ChiaveCampagna,
                                                          False)

            ' Same rule as for the tier: a non-positive key means the campaign was not found.
            If CampagnaPromo.Chiave <= 0 Then

                Throw New System.Exception("er_RecuperaCampagnaPromozionale_" & ScaglioneAdeguatoDettaglioCampagna.ChiaveCampagna)

            End If

            ' The company parameter UMNUMERICA is required even when every product has its own
            ' unit, because it is the fallback unit for products without one.
            Dim UMNumerica As String = ""

            ' Appending an empty string before Trim turns a Nothing value into an empty string, so
            ' a key that is present but blank fails this check the same way a missing key does.
            If Login.ParametriAziendali.ContainsKey("UMNUMERICA") AndAlso
                (Login.ParametriAziendali("UMNUMERICA") & "").trim <> "" Then

                UMNumerica = Login.ParametriAziendali("UMNUMERICA")

            Else

                Throw New System.Exception("er_UMNUMERICA")

            End If

            ' A description-only line is written only when the campaign asks for it through
            ' InsDescPromo and also has a non-empty description.
            If CampagnaPromo.InsDescPromo AndAlso
                CampagnaPromo.Descrizione <> "" Then

                ' Promotion-type line with no product, no unit and every amount set to zero. It
                ' carries the campaign description, the tier key, and the delivery and price-list
                ' keys. This insert runs before the product line, so the description line comes
                ' first among the lines written.
                If InserisciRigaOffertaInTransito(DBdata,
                                                  DBdataTran,
                                                  CausaleVendita,
                                                  CodiceCliente,
                                                  ClienteFatturazione,
                                                  Valuta,
                                                  DataConsegnaRichiesta,
                                                  "",
                                                  TipoRigaCicloAttivo.Promozione,
                                                  "",
                                                  "",
                                                  Decimal.Zero,
                                                  Decimal.Zero,
                                                  Decimal.Zero,
                                                  Decimal.Zero,
                                                  Decimal.Zero,
                                                  Decimal.Zero,
                                                  Decimal.Zero,
                                                  Decimal.Zero,
                                                  Decimal.Zero,
                                                  Decimal.Zero,
                                                  Decimal.Zero,
                                                  Decimal.Zero,
                                                  "",
                                                  0,
                                                  "",
                                                  False,
                                                  "",
                                                  "",
                                                  Decimal.Zero,
                                                  "",
                                                  Decimal.Zero,
                                                  "",
                                                  Decimal.Zero,
                                                  ScaglioneAdeguatoDettaglioCampagna.Chiave,
                                                  "",
                                                  False,
                                                  CampagnaPromo.Descrizione,
                                                  Decimal.Zero,
                                                  Decimal.Zero,
                                                  Decimal.Zero,
                                                  "",
                                                  Decimal.Zero,
                                                  0,
                                                  "",
                                                  Decimal.Zero,
                                                  Decimal.Zero,
                                                  "",
                                                  DataConsegnaPrevista,
                                                  ChiaveListino,
                                                  Decimal.Zero) <= 0 Then

                    Throw New System.Exception("er_InserisciRigaOffertaInTransito")

                End If

            End If

            ' Loads the tier's promoted product. The same variable is reused for each gift product
            ' in the loop further down.
            Dim ProdottoPromo As FunzioniProdotti.Prodotto =
                FunzioniProd.PrelevaProdotto(DBdata,
                                             DBdataTran,
                                             ScaglioneAdeguatoDettaglioCampagna.CodiceProdotto,
                               False,
                                             False)

            ' An empty Codice means the product does not exist. The product code is added to the
            ' error key.
            If ProdottoPromo.Codice = "" Then

                Throw New System.Exception("ER_PrelevaProdotto_" & ScaglioneAdeguatoDettaglioCampagna.CodiceProdotto)

            End If

            ' The product's own unit of measure is used when it has one, otherwise the UMNUMERICA
            ' fallback. The fallback was already checked to be non-blank, so UnitaMisura is never
            ' empty after this line.
            Dim UnitaMisura As String = ProdottoPromo.UnitaMisura
            If UnitaMisura = "" Then UnitaMisura = UMNumerica

            Dim Lingua As String = ""

            ' Lingua takes the customer's ListinoVendita only when the financial attributes were
            ' loaded (Codice > 0) and that field is not blank. Otherwise it stays empty for the
            ' price-list lookup.
            If AnaElemento.AttributiFinanziari.Codice > 0 AndAlso
                (AnaElemento.AttributiFinanziari.ListinoVendita & "").trim <> "" Then

                Lingua = AnaElemento.AttributiFinanziari.ListinoVendita

            End If
            ' Declared empty on purpose, so the check after the VAT lookup always takes the code
            ' computed for this customer and product.
            Dim IvaSpedizioneCliente As String = ""

            ' Finds the VAT treatment for the sale of this product to this customer. The boolean
            ' argument is False here and True in the gift loop, which is the only difference
            ' between the two lookups.
            Dim AssogFisc As FunzioniAnagrafiche.AssoggettamentoFiscale =
                FunzioniList.RecuperaAssoggettamentoIva(DBdata,
                                                        DBdataTran,
                                                        CodiceCliente,
                                                        ScaglioneAdeguatoDettaglioCampagna.CodiceProdotto,
                                                        "",
                                                        0,
                                                        False,
                                                        FunzioniAnagrafiche.TipoCausale.Vendita)

            ' IvaSpedizioneCliente is still empty at this point, so it always receives
            ' AssogFisc.Codice.
            If IvaSpedizioneCliente = "" Then IvaSpedizioneCliente = AssogFisc.Codice

            ' The price tier starts as Nothing and is looked up only when the campaign names a
            ' product code.
            Dim ScaglioneRiferimento As FunzioniListini.Scaglione = Nothing
            If ScaglioneAdeguatoDettaglioCampagna.CodiceProdotto <> "" Then

                ' Looks up the price-list tier valid today. Today's date is turned into an
                ' eight-digit integer in year-month-day order. The lookup uses quantity one, the
                ' company currency, the customer's groupings, the resolved unit and the requested
                ' price list.
                ScaglioneRiferimento = FunzioniList.RecuperaScaglioneValiditaAl(DBdata,
                                                                                DBdataTran,
                                                                                ProdottoPromo,
                                                                                Integer.Parse(Date.Now.ToString("yyyyMMdd")),
                                                                                Decimal.One,
                                                                                Login.ValutaAzienda,
                                                                                AnaElemento.Tipo,
                                                                                TipoOrdine.Vendita,
                                                                                AnaElemento.Codice,
                                                                                AnaElemento.ClienteFatturazione,
                                                                                AnaElemento.CategoriaAppartenenza,
                                                                                AnaElemento.Consorzio,
                                                                                AnaElemento.Associazione,
                                                                                "",
                                                                                False,
                                                                                Lingua,
                                                                                "",
                                                                                UnitaMisura,
                                                                                ChiaveListino)

            End If

            ' All pricing values start at zero. If no valid price tier is found, the product line
            ' is written with zero price and zero discounts, unless the campaign calculation below
            ' changes them.
            Dim PrezzoUnittario As Decimal = Decimal.Zero
            Dim Sconto1 As Decimal = Decimal.Zero
            Dim Sconto2 As Decimal = Decimal.Zero
            Dim Sconto3 As Decimal = Decimal.Zero
            Dim Sconto4 As Decimal = Decimal.Zero
            Dim Sconto5 As Decimal = Decimal.Zero
            Dim Sconto6 As Decimal = Decimal.Zero
            Dim Sconto7 As Decimal = Decimal.Zero
            Dim Sconto8 As Decimal = Decimal.Zero
            Dim Sconto9 As Decimal = Decimal.Zero
            Dim ScontoNC As Decimal = Decimal.Zero
            Dim PrezzoNettoListino As Decimal = Decimal.Zero

            ' Only a tier with a positive key is used to fill in the price and the nine discounts.
            ' Otherwise the zeros above are kept.
            If ScaglioneRiferimento.Chiave > 0 Then

                ' Expands the tier into its list price, the discount chain and the real net value.
                ' That net value becomes PrezzoNettoListino on the product line.
                With FunzioniList.CalcolaListinoDettagliato(ScaglioneRiferimento)

                    PrezzoUnittario = .Prezzo
                    Sconto1 = .Sconto1
                    Sconto2 = .Sconto2
                    Sconto3 = .Sconto3
                    Sconto4 = .Sconto4
                    Sconto5 = .Sconto5
                    Sconto6 = .Sconto6
                    Sconto7 = .Sconto7
                    Sconto8 = .Sconto8
                    Sconto9 = .Sconto9
                    ScontoNC = .ScontoNC
                    PrezzoNettoListino = .ValoreFinaleReale

                End With


            End If

            ' Commissions start with the agents assigned to the customer and zero rates.
            ' CalcolaProvvigioni receives these variables and a price tier, and the values they
            ' hold afterwards are the ones written to the line.
            Dim Capozona As String = AnaElemento.Capozona
            Dim ProvvCapozona As Decimal = Decimal.Zero
            Dim Agente As String = AnaElemento.Agente
            Dim ProvvAgente As Decimal = Decimal.Zero
            Dim Negozio As String = AnaElemento.Negozio
            Dim ProvvNegozio As Decimal = Decimal.Zero

            ' A False result stops the whole promotion, including the lines already inserted in
            ' this transaction once the caller rolls back.
            If FunzioniList.CalcolaProvvigioni(DBdata,
                                               DBdataTran,
                                               ScaglioneRiferimento,
                                               AnaElemento,
                                               AnaElemento.AttributiFinanziari,
                                               Capozona,
                                               ProvvCapozona,
                                               Agente,
                                               ProvvAgente,
                                               Negozio,
                                               ProvvNegozio) = False Then

                Throw New System.Exception("er_CalcolaProvvigioni")

            End If


            ' The description is taken in the form used for sales documents for this customer. The
            ' helper returns the literal "er_description" when it fails, and that is checked next.
            Dim DescrizioneProdotto As String = FunzioniProd.RecuperaDescrizioneProdotto(DBdata,
                                                                                         DBdataTran,
                                                                                         ProdottoPromo,
                                                                                         AnaElemento,
                                                                                         FunzioniProdotti.TipoDesc.CicloAttivo)

            ' The failure is reported by a marker string, not by an exception, so the string
            ' compare is the only error check here.
            If DescrizioneProdotto = "er_description" Then

                Throw New System.Exception("er_recuperaDescrizioneProdotto_" & ScaglioneAdeguatoDettaglioCampagna.CodiceProdotto & "_" & CodiceCliente & " _Attivo_generica")

            End If

            ' Applies the campaign tier to the price, the discounts and the three commission
            ' rates. The values held by these variables after the call are the ones written to the
            ' product line. ScontoNC and PrezzoNettoListino are not passed, so they keep their
            ' price-list values.
            If FunzioniCamp.CalcolaValoriDettaglioPromozione(PrezzoUnittario,
                                                             Sconto1,
                                                             Sconto2,
                                                             Sconto3,
                                                             Sconto4,
                                                             Sconto5,
                                                             Sconto6,
                                                             Sconto7,
                                                             Sconto8,
                                                             Sconto9,
                                                             ProvvAgente,
                                                             ProvvCapozona,
                                                             ProvvNegozio,
                                                             ScaglioneAdeguatoDettaglioCampagna) = False Then

                Throw New System.Exception("er_CalcolaValoriDettaglioPromozione_" & ScaglioneAdeguatoDettaglioCampagna.Chiave)

            End If

            ' The product line is written for exactly the quantity requested, the same quantity
            ' that chose the tier.
            Dim QuantitaAgg As Decimal = Decimal.Zero

            QuantitaAgg = Quantita

            ' Writes the promoted product as an Abbinata line. It carries the resolved unit,
            ' price, discounts, VAT code, commissions and tier key, with the free-item flags set
            ' to False. The unit, quantity and price are passed a second time for the sale-unit
            ' fields, and PrezzoNettoListino comes from the price-list expansion.
            If InserisciRigaOffertaInTransito(DBdata,
                                              DBdataTran,
                                              CausaleVendita,
                                              CodiceCliente,
                                              ClienteFatturazione,
                                              Valuta,
                                              DataConsegnaRichiesta,
                                              ProdottoPromo.TipoProdotto,
                                              TipoRigaCicloAttivo.Abbinata,
                                              ScaglioneAdeguatoDettaglioCampagna.CodiceProdotto,
                                              UnitaMisura,
                                              QuantitaAgg,
                                              PrezzoUnittario,
                                              Sconto1,
                                              Sconto2,
                                              Sconto3,
                                              Sconto4,
                                              Sconto5,
                                              Sconto6,
                                              Sconto7,
                                              Sconto8,
                                              Sconto9,
                                              ScontoNC,
                                              "",
                                              0,
                                              "",
                                              False,
                                              IvaSpedizioneCliente,
                                              Capozona,
                                              ProvvCapozona,
                                              Agente,
                                              ProvvAgente,
                                              Negozio,
                                              ProvvNegozio,
                                              ScaglioneAdeguatoDettaglioCampagna.Chiave,
                                              "",
                                              False,
                                              DescrizioneProdotto,
                                              Decimal.Zero,
                                              Decimal.Zero,
                                              Decimal.Zero,
                                              "",
                                              Decimal.Zero,
                                              0,
                                              UnitaMisura,
                                              QuantitaAgg,
                                              PrezzoUnittario,
                                               "",
                                              DataConsegnaPrevista,
                                              ChiaveListino,
                                              PrezzoNettoListino) <= 0 Then

                Throw New System.Exception("er_InserisciRigaOffertaInTransito")

            End If


            ' One free line is added for each gift item of the tier. If the tier has no gifts, the
            ' method ends after the product line.
            For Each GadgetOmaggio As FunzioniCampagnePromozionali.GadgetInOmaggioDettaglioCampagna In ScaglioneAdeguatoDettaglioCampagna.ListaGadgetInOmaggio

                ' Each gift product is loaded into the same variable used for the promoted
                ' product, which is safe because the product line has already been written.
                ProdottoPromo = FunzioniProd.PrelevaProdotto(DBdata,
                                                             DBdataTran,
                                                             GadgetOmaggio.CodiceProdotto,
                                       False,
                           False)

                If ProdottoPromo.Codice = "" Then

                    Throw New System.Exception("ER_PrelevaProdotto_" & GadgetOmaggio.CodiceProdotto)

                End If

                ' The VAT code is reset for each gift, so a code from the previous item is never
                ' carried over.
                IvaSpedizioneCliente = ""

                ' The VAT lookup for a gift passes True in place of the False used for the
                ' promoted product. Everything else matches the earlier call.
                AssogFisc = FunzioniList.RecuperaAssoggettamentoIva(DBdata,
                                                                    DBdataTran,
                                                                    CodiceCliente,
                                                                    GadgetOmaggio.CodiceProdotto,
                                                                    "",
                                                                    0,
                                                                    True,
                                                            FunzioniAnagrafiche.TipoCausale.Vendita)

                If IvaSpedizioneCliente = "" Then IvaSpedizioneCliente = AssogFisc.Codice

                ' The price tier is reset before each lookup, so a gift without a product code
                ' does not inherit the previous item's tier.
                ScaglioneRiferimento = Nothing
                If GadgetOmaggio.CodiceProdotto <> "" Then

                    ' The lookup for a gift passes an empty unit of measure, unlike the promoted
                    ' product's lookup, which passes the resolved unit. The other arguments are
                    ' the same.
                    ScaglioneRiferimento = FunzioniList.RecuperaScaglioneValiditaAl(DBdata,
                                                                                DBdataTran,
                                                                                ProdottoPromo,
                                                                                Integer.Parse(Date.Now.ToString("yyyyMMdd")),
                                                                                Decimal.One,
                                                                                Login.ValutaAzienda,
                                                                                AnaElemento.Tipo,
                                                                                TipoOrdine.Vendita,
                                                                                AnaElemento.Codice,
                                                                                AnaElemento.ClienteFatturazione,
                                                                                AnaElemento.CategoriaAppartenenza,
                                                                                AnaElemento.Consorzio,
                                                                                AnaElemento.Associazione,
                                                                                "",
                                                                                False,
                                                                                Lingua,
                                                                                "",
                                                                                "",
                                                                                ChiaveListino)

                End If

                ' The discounts reset to zero and stay zero for gifts. Only a unit price may be
                ' taken from the tier, and no campaign calculation is applied to gift lines.
                PrezzoUnittario = Decimal.Zero
                Sconto1 = Decimal.Zero
                Sconto2 = Decimal.Zero
                Sconto3 = Decimal.Zero
                Sconto4 = Decimal.Zero
                Sconto5 = Decimal.Zero
                Sconto6 = Decimal.Zero
                Sconto7 = Decimal.Zero
                Sconto8 = Decimal.Zero
                Sconto9 = Decimal.Zero
                ScontoNC = Decimal.Zero

                ' For gifts only the tier's stored PrezzoUnitario is read, without the detailed
                ' price-list expansion used for the promoted product.
                If ScaglioneRiferimento.Chiave > 0 Then

                    PrezzoUnittario = ScaglioneRiferimento.PrezzoUnitario

                End If

                ' The agents and rates are reset to the customer's values before each commission
                ' calculation, because the previous call may have changed them.
                Capozona = AnaElemento.Capozona
                ProvvCapozona = Decimal.Zero
                Agente = AnaElemento.Agente
                ProvvAgente = Decimal.Zero
                Negozio = AnaElemento.Negozio
                ProvvNegozio = Decimal.Zero

                ' Commissions are calculated again for each gift, using that gift's price tier.
                If FunzioniList.CalcolaProvvigioni(DBdata,
                                                   DBdataTran,
                                                   ScaglioneRiferimento,
                                                   AnaElemento,
                                                   AnaElemento.AttributiFinanziari,
                                                   Capozona,
                                                   ProvvCapozona,
                                                   Agente,
                                                   ProvvAgente,
                                                   Negozio,
                                                   ProvvNegozio) = False Then

                    Throw New System.Exception("er_CalcolaProvvigioni")

                End If

                ' Same marker-string check as for the promoted product. The error key ends in
                ' "_Attivo_Generico" here, not "_Attivo_generica".
                DescrizioneProdotto = FunzioniProd.RecuperaDescrizioneProdotto(DBdata,
                                                                               DBdataTran,
                                                                               ProdottoPromo,
                                                                               AnaElemento,
                                                                               FunzioniProdotti.TipoDesc.CicloAttivo)

                If DescrizioneProdotto = "er_description" Then

                    Throw New System.Exception("er_recuperaDescrizioneProdotto_" & GadgetOmaggio.CodiceProdotto & "_" & CodiceCliente & "_Attivo_Generico")

                End If

                ' The gift quantity comes from the tier definition and does not depend on the
                ' Quantita requested.
                Dim QuantitaOMG As Decimal = Decimal.Zero

                QuantitaOMG = GadgetOmaggio.Quantita

                ' The unit is resolved for each gift product, with the same UMNUMERICA fallback as
                ' before.
                UnitaMisura = ProdottoPromo.UnitaMisura
                If UnitaMisura = "" Then UnitaMisura = UMNumerica

                ' The line note says the item is a gift for the campaign. Its language depends on
                ' the customer's Nazione value.
                Dim DescrRiga As String = ""

                ' When Nazione equals 82, the Italian text with the campaign's main description is
                ' used. Any other value uses the English text.
                If AnaElemento.Nazione = 82 Then

                    DescrRiga = "Omaggio per la promozione: " & CampagnaPromo.Descrizione

                Else

                    Dim DescrInEng As String = ""

                    ' Takes the first translation whose language code is "EN". If there is none,
                    ' DescrInEng stays empty and the note is only the English prefix.
                    For Each DescrInLng As FunzioniLingue.StrutturaLingua In CampagnaPromo.DescrizioniInLingua

                        If DescrInLng.Lingua = "EN" Then

                            DescrInEng = DescrInLng.Valore

                            Exit For

                        End If

                    Next

                    ' The English prefix is always added, even when no English description was
                    ' found.
                    DescrRiga = "Gift for the promotion: " & DescrInEng

                End If

                ' Writes the gift as an Abbinata line with the gift text and both free-item flags
                ' set to True. The gift quantity fills both quantity fields. PrezzoUnittario fills
                ' both price fields and also the last argument, where the product line passes
                ' PrezzoNettoListino.
                If InserisciRigaOffertaInTransito(DBdata,
                                                  DBdataTran,
                                                  CausaleVendita,
                                                  CodiceCliente,
                                                  ClienteFatturazione,
                                                  Valuta,
                                                  DataConsegnaRichiesta,
                                                  ProdottoPromo.TipoProdotto,
                                                  TipoRigaCicloAttivo.Abbinata,
                                                  GadgetOmaggio.CodiceProdotto,
                                                  UnitaMisura,
                                                  QuantitaOMG,
                                                  PrezzoUnittario,
                                                  Sconto1,
                                                  Sconto2,
                                                  Sconto3,
                                                  Sconto4,
                                                  Sconto5,
                                                  Sconto6,
                                                  Sconto7,
                                                  Sconto8,
                                                  Sconto9,
                                                  ScontoNC,
                                                  "",
                                                  0,
                                                  DescrRiga,
                                                  True,
                                                  IvaSpedizioneCliente,
                                                  Capozona,
                                                  ProvvCapozona,
                                                  Agente,
                                                  ProvvAgente,
                                                  Negozio,
                                                  ProvvNegozio,
                                                  ScaglioneAdeguatoDettaglioCampagna.Chiave,
                                                  "",
                                                  True,
                                                  DescrizioneProdotto,
                                                  Decimal.Zero,
                                                  Decimal.Zero,
                                                  Decimal.Zero,
                                                  "",
                                                  Decimal.Zero,
                                                  0,
                                                  UnitaMisura,
                                                  QuantitaOMG,
                                                  PrezzoUnittario,
                                                  "",
                                                  DataConsegnaPrevista,
                                                  ChiaveListino,
                                                  PrezzoUnittario) <= 0 Then

                    Throw New System.Exception("er_InserisciRigaOffertaInTransito")

                End If

            Next

            ' Reached only when every insert succeeded. Committing is still the caller's job.
            Return True

        Catch ex As Exception

            ' Errors are logged under the current user and reported only as False. The transaction
            ' stays open with whatever lines were already inserted, so the caller must roll it
            ' back.
            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function

#End Region

#End Region

End Class
