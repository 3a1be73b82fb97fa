' Builds the lines a promotion tier puts into a sales document for one customer: an optional
' descriptive line, the promoted product line, then one gift line per gadget.
' CalcolaRighePromozione reads the customer, the tier matching the quantity and its campaign, then
' runs each product through the product, VAT, price-list, commission and description lookups.
' Every lookup shares the caller's connection and transaction, and any failed step throws into the
' single Catch, so no partial list is ever returned.
Partial Public Class FunzioniCampagnePromozionali

    'Una riga da scrivere nel documento per una promozione (riga descrittiva, prodotto promozionato, omaggi).
    Public Structure RigaPromozione
        Public TipoProdotto As String, TipoRiga As TipoRigaCicloAttivo, Prodotto As String, UM As String, Quantita As Decimal, Prezzo As Decimal
        Public Sconti() As Decimal, ScontoNC As Decimal, Nota As String, RiportaNota As Boolean, CodiceIva As String
        Public Capozona As String, ProvvCapozona As Decimal, Agente As String, ProvvAgente As Decimal, Negozio As String, ProvvNegozio As Decimal
        Public Promozione As Integer, Omaggio As Boolean, Descrizione As String, PrezzoNettoListino As Decimal
    End Structure

    'Calcola le righe della promozione per il cliente (stessa logica di FunzioniOfferteVendita.InserisciPromozioneInTransito); Nothing su errore. Sconti(1..9).
    Public Function CalcolaRighePromozione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceCliente As String, ByVal ChiaveDettaglioPromozione As Integer,
                                           ByVal Quantita As Decimal, ByVal DataValidita As Integer, ByVal ChiaveListino As Integer) As List(Of RigaPromozione)
        Try
            Dim FProd As New FunzioniProdotti(Login), FList As New FunzioniListini(Login), FElem As New FunzioniElementi(Login)
            Dim Ana As FunzioniElementi.AnagraficaElementi = FElem.PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceCliente, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            ' An empty customer code means the record was not found, and the throw sends control
            ' to the Catch.
            If Trim(Ana.Codice) = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")
            ' The tier is picked by quantity; a key of zero or below means no tier matched.
            Dim Det As DettaglioCampagna = RecuperaScaglioneAdeguatoDettaglioCampagna(DBdata, DBdataTran, ChiaveDettaglioPromozione, Quantita)
            If Det.Chiave <= 0 Then Throw New Exception("er_RecuperaDettaglioCampagna_" & ChiaveDettaglioPromozione)
            Dim Camp As CampagnaPromozionale = RecuperaCampagnaPromozionale(DBdata, DBdataTran, Det.ChiaveCampagna, False)
            If Camp.Chiave <= 0 Then Throw New Exception("er_RecuperaCampagnaPromozionale_" & Det.ChiaveCampagna)
            ' UMNUMERICA must exist and be non-blank, because it is the fallback unit for products
            ' that have no unit of measure.
            If Not Login.ParametriAziendali.ContainsKey("UMNUMERICA") OrElse (Login.ParametriAziendali("UMNUMERICA") & "").Trim = "" Then Throw New Exception("er_UMNUMERICA")
            Dim UMNumerica As String = Login.ParametriAziendali("UMNUMERICA")
            ' The customer's sales price list code is passed on only when financial attributes
            ' exist (Codice above zero); otherwise an empty string goes to the price lookup.
            Dim Lingua As String = If(Ana.AttributiFinanziari.Codice > 0 AndAlso (Ana.AttributiFinanziari.ListinoVendita & "").Trim <> "", Ana.AttributiFinanziari.ListinoVendita, "")
            ' Zero or a negative value means today, as an eight-digit year, month and day integer.
            If DataValidita <= 0 Then DataValidita = Integer.Parse(Date.Now.ToString("yyyyMMdd"))
            Dim Righe As New List(Of RigaPromozione)
            If Camp.InsDescPromo AndAlso Camp.Descrizione <> "" Then
                ' New Decimal(9) {} has ten elements, indices 0 to 9, so index 0 stays unused as
                ' on the priced lines.
                Righe.Add(New RigaPromozione With {.TipoProdotto = "", .TipoRiga = TipoRigaCicloAttivo.Promozione, .Prodotto = "", .UM = "", .Sconti = New Decimal(9) {}, .Nota = "", .CodiceIva = "",
                          .Capozona = "", .Agente = "", .Negozio = "", .Promozione = Det.Chiave, .Descrizione = Camp.Descrizione})
            End If
            'Indice 0 = prodotto promozionato, poi gli omaggi.
            Dim Codici As New List(Of String)({Det.CodiceProdotto}), QuantitaRighe As New List(Of Decimal)({Quantita})
            ' Each gadget adds its code and fixed quantity, so a tier with two gadgets gives three
            ' entries and three product lines.
            For Each G As GadgetInOmaggioDettaglioCampagna In Det.ListaGadgetInOmaggio
                Codici.Add(G.CodiceProdotto) : QuantitaRighe.Add(G.Quantita)
            Next
            For i As Integer = 0 To Codici.Count - 1
                Dim Omaggio As Boolean = i > 0
                Dim P As FunzioniProdotti.Prodotto = FProd.PrelevaProdotto(DBdata, DBdataTran, Codici(i), False, False)
                If P.Codice = "" Then Throw New Exception("ER_PrelevaProdotto_" & Codici(i))
                ' The promoted product takes the caller's quantity; gifts take the gadget
                ' quantity.
                Dim R As New RigaPromozione With {.TipoProdotto = P.TipoProdotto, .TipoRiga = TipoRigaCicloAttivo.Abbinata, .Prodotto = Codici(i), .UM = If(P.UnitaMisura = "", UMNumerica, P.UnitaMisura),
                                                 .Quantita = QuantitaRighe(i), .Sconti = New Decimal(9) {}, .Nota = "", .Promozione = Det.Chiave, .Omaggio = Omaggio}
                ' The gift flag goes into the VAT lookup, so a gift can get a different VAT code
                ' from the promoted product.
                R.CodiceIva = FList.RecuperaAssoggettamentoIva(DBdata, DBdataTran, CodiceCliente, Codici(i), "", 0, Omaggio, FunzioniAnagrafiche.TipoCausale.Vendita).Codice
                Dim Scag As FunzioniListini.Scaglione = Nothing
                ' The price tier is looked up for quantity one, and for gifts the unit is passed
                ' empty.
                If Codici(i) <> "" Then Scag = FList.RecuperaScaglioneValiditaAl(DBdata, DBdataTran, P, DataValidita, Decimal.One, Login.ValutaAzienda, Ana.Tipo, TipoOrdine.Vendita, Ana.Codice,
                        Ana.ClienteFatturazione, Ana.CategoriaAppartenenza, Ana.Consorzio, Ana.Associazione, "", False, Lingua, "", If(Omaggio, "", R.UM), ChiaveListino)
                ' Gifts keep only the unit price; the promoted product gets the full breakdown.
                ' With no tier found the price stays zero.
                If Scag.Chiave > 0 AndAlso Omaggio Then
                    R.Prezzo = Scag.PrezzoUnitario
                ElseIf Scag.Chiave > 0 Then
                    With FList.CalcolaListinoDettagliato(Scag)
                        R.Prezzo = .Prezzo : R.ScontoNC = .ScontoNC : R.PrezzoNettoListino = .ValoreFinaleReale
                        ' Index 0 is set to zero so the nine discounts line up with Sconti(1) to
                        ' Sconti(9).
                        R.Sconti = New Decimal() {0, .Sconto1, .Sconto2, .Sconto3, .Sconto4, .Sconto5, .Sconto6, .Sconto7, .Sconto8, .Sconto9}
                    End With
                End If
                R.Capozona = Ana.Capozona : R.Agente = Ana.Agente : R.Negozio = Ana.Negozio
                If Not FList.CalcolaProvvigioni(DBdata, DBdataTran, Scag, Ana, Ana.AttributiFinanziari, R.Capozona, R.ProvvCapozona, R.Agente, R.ProvvAgente, R.Negozio, R.ProvvNegozio) Then Throw New Exception("er_CalcolaProvvigioni")
                R.Descrizione = FProd.RecuperaDescrizioneProdotto(DBdata, DBdataTran, P, Ana, FunzioniProdotti.TipoDesc.CicloAttivo)
                ' "er_description" is the value the description lookup gives on failure.
                If R.Descrizione = "er_description" Then Throw New Exception("er_recuperaDescrizioneProdotto_" & Codici(i) & "_" & CodiceCliente)
                If Omaggio Then
                    ' A gift's net list price equals its unit price, and its note is carried onto
                    ' the document.
                    R.PrezzoNettoListino = R.Prezzo : R.RiportaNota = True
                    Dim Eng As String = ""
                    For Each L As FunzioniLingue.StrutturaLingua In Camp.DescrizioniInLingua
                        ' The first entry with language code EN wins; with none, the English note
                        ' ends after its prefix.
                        If L.Lingua = "EN" Then Eng = L.Valore : Exit For
                    Next
                    ' Nazione 82 gets the Italian note with the campaign description; every other
                    ' country gets the English one.
                    R.Nota = If(Ana.Nazione = 82, "Omaggio per la promozione: " & Camp.Descrizione, "Gift for the promotion: " & Eng)
                ElseIf Not CalcolaValoriDettaglioPromozione(R.Prezzo, R.Sconti(1), R.Sconti(2), R.Sconti(3), R.Sconti(4), R.Sconti(5), R.Sconti(6), R.Sconti(7), R.Sconti(8), R.Sconti(9),
                                                            R.ProvvAgente, R.ProvvCapozona, R.ProvvNegozio, Det) Then
                    ' A False result from CalcolaValoriDettaglioPromozione, which receives the
                    ' promoted line's price, nine discounts and three commissions by reference
                    ' along with the tier, aborts the whole calculation.
                    Throw New Exception("er_CalcolaValoriDettaglioPromozione_" & Det.Chiave)
                End If
                Righe.Add(R)
            Next
            ' The order is the descriptive line if any, then the promoted product, then the gifts
            ' in the tier's order.
            Return Righe
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
