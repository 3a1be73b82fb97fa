Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.Extensions

Partial Public Class FunzioniFattureFornitore


    ''' <summary>
    ''' Inserts one supplier invoice line and then updates everything linked to it. It returns the
    ''' key of the new line, or -1 on any failure: every error is thrown as an exception carrying a
    ''' code string and caught at the end. Writes go through DBdata/DBdataTran, while some lookups
    ''' use DBdataRead. ListaKTicketLegatiPerNotifiche is ByRef and only ever added to, so a caller
    ''' that passes the same list for several lines gets at most one note per ticket.
    ''' </summary>
    Public Function InserisciRigaFatturaFornitore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBdataRead As OdbcConnection, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal Prodotto As String, ByVal UnitaMisura As String, ByVal Quantita As Double, ByVal PrezzoInValutaFattura As Double, ByVal TestataFattura As TestataFatturaFornitore, ByVal ChiaveDDT As Integer, ByVal ChiaveRigaDDT As Integer, ByVal ChiaveOrdine As Integer, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByVal ChiaveRigaOrdine As Integer, ByVal AggiornaTestataFattura As Boolean, ByVal AggiornaAvanzamentoTestataDDT As Boolean, ByVal AggiornaAvanzamentoTestataOrdine As Boolean, ByVal DescProdotto As String, ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, ByVal CodiceCommessa As String, ByVal CodiceIva As String, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String, ByVal ContoStandard As String, ByVal Omaggio As Boolean, ByVal Magazzino As String, ByVal objCausale As FunzioniAnagrafiche.CausaleAcquisto, ByVal kkit As Integer, ByRef ListaKTicketLegatiPerNotifiche As ArrayList, ByVal MadeIn As String, ByVal OriPrefEU As FunzioniProdotti.OriginePreferenziale, ByVal CreaComponenteInCommessa As FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa, ByVal ChiaveStazione As Integer, Optional ByVal EscludiRitenutaEnasarco As Boolean = False, Optional ByVal DataCompetenzaForzata As Integer = 0) As Integer
        Dim ris As Integer

        Try
            Dim objSupportoAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim objSupportoProdotti As New FunzioniProdotti(Login)
            Dim objSupportoMagazzino As New FunzioniMagazzino(Login)
            Dim objSupportoPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim TariffaDoganale As String = ""
            Dim UnitaMisuraPeso As String = ""
            Dim FattoreConversione As Decimal = 1
            Dim PesoNetto As Decimal = 0
            Dim Prodotto_ As New FunzioniProdotti.Prodotto

            'prima di tutto ricalcola l'eventuale tariffa doganale
            TariffaDoganale = objSupportoAnagrafiche.CalcolaTariffaDoganale(DBdataRead, Prodotto, TestataFattura.Data, CodiceElemento)
            ' The tariff lookup reports failure with this sentinel string instead of throwing. It
            ' is turned into an exception so the catch returns -1.
            If TariffaDoganale = "Er_CalcolaTariffaDoganale" Then
                Throw New Exception("Er_CalcolaTariffaDoganale")
            End If

            'recupera l'eventuale unità di misura peso
            If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                Dim UnitaMisuraManuale As Boolean = False

                '----------------------------------------------------------------------------
                'se l'unità di misura passata è un'unità di misura di peso allora
                'lo scarico a magazzino è manuale
                '----------------------------------------------------------------------------
                Dim cmdStr As String
                Dim cmd As OdbcCommand
                Dim ritorno As Integer


                ' If the line's unit is itself a weight unit, the quantity already is a weight.
                ' Net weight is then quantity times factor, and the product's unit weight is not
                ' read.
                cmdStr = "SELECT COUNT(*) from an_unitmisurapeso WHERE CODICE=?"
                cmd = Nothing

                ' The command has to join the pending transaction when there is one. ADO.NET
                ' refuses to run a command without its Transaction on a connection that has one
                ' open.
                If DBdataTran Is Nothing Then
                    cmd = New OdbcCommand(cmdStr, DBdata)
                Else
                    cmd = New OdbcCommand(cmdStr, DBdata, DBdataTran)
                End If
                ' Appending "" turns Nothing into an empty string, so the parameter is never null.
                cmd.Parameters.AddWithValue("@CODICE", UnitaMisura & "")

                ritorno = Integer.Parse(cmd.ExecuteScalar())
                cmd.Dispose()

                If ritorno > 0 Then
                    UnitaMisuraManuale = True
                    UnitaMisuraPeso = UnitaMisura
                    FattoreConversione = 1
                    Prodotto_ = objSupportoProdotti.PrelevaProdotto(DBdataRead, Prodotto, False, False)
                Else ' altrimenti la determino in automatico
                    UnitaMisuraManuale = False
                    Prodotto_ = objSupportoProdotti.PrelevaProdotto(DBdataRead, Prodotto, False, False)
                    If (Prodotto_.Codice Is Nothing) OrElse (Prodotto_.Codice.Trim = "") Then
                        Throw New Exception("er_PrelevaProdotto_" & Prodotto)
                    Else
                        UnitaMisuraPeso = Prodotto_.UnitaMisuraPeso
                        If UnitaMisuraPeso = "" Then
                            ' A product with no weight unit is weighed in KG.
                            UnitaMisuraPeso = "KG"
                        End If
                        FattoreConversione = 1
                    End If
                End If

                ' The factor is taken from the CAMBIO column of the weight unit when that column
                ' has a value; otherwise it stays 1.
                Dim obj_ As Object = Utility.GetCodeValue(DBdataRead, "an_unitmisurapeso", UnitaMisuraPeso, "CODICE", "CAMBIO", True, Nothing, "", -1)
                If Not obj_ Is Nothing AndAlso Not obj_ Is DBNull.Value Then
                    FattoreConversione = Decimal.Parse(obj_)
                End If
                If UnitaMisuraManuale Then
                    PesoNetto = Quantita * FattoreConversione
                Else
                    ' Example: product weight 0.25, quantity 40 and factor 1 give a net weight of
                    ' 10.
                    PesoNetto = Convert.ToDecimal(Convert.ToDouble(Prodotto_.Peso) * Quantita * FattoreConversione)
                End If
            End If

            'calcola il prezzo in valuta di interfaccia
            Dim PrezzoInValutaInterfaccia As Double = 0
            ' A Cambio of 0 is treated as 1 to avoid dividing by zero. Example: 110 in invoice
            ' currency at Cambio 1.1 is 100 in interface currency.
            If TestataFattura.Cambio <> 0 Then
                PrezzoInValutaInterfaccia = PrezzoInValutaFattura / TestataFattura.Cambio
            Else
                PrezzoInValutaInterfaccia = PrezzoInValutaFattura
            End If

            'calcola il prezzo extravaluta
            Dim PrezzoInValutaFattura_ As Decimal = PrezzoInValutaFattura * Quantita
            Dim PrezzoInValutaInterfaccia_ As Decimal = PrezzoInValutaInterfaccia * Quantita

            'istanzia il supporto degli ordini acquisto
            Dim objsupportoOrdAcq As New FunzioniOrdiniAcquisto(Login)

            Dim objSupportoordiniContoLavoro As New FunzioniOrdiniContoLavoro(Login)
            Dim objSupportoElementi As New FunzioniElementi(Login)
            Dim objSupportoDDT As New FunzioniDDTFornitore(Login)
            ' Dates are integers and 0 means not set. A non-zero DataCompetenzaForzata skips the
            ' whole derivation below and is used as is.
            Dim DataCompetenzaRiga As Integer = DataCompetenzaForzata

            'calcola la data di competenza della riga e il mese di competenza
            '--------------------------------------------------------------------------
            If DataCompetenzaRiga = 0 Then
                '-----------------------
                ' 1) Se è un ordine
                '-----------------------
                If objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.FornitoreServizi Then
                    'legge la riga ordine acquisto e prende la sua data di appr
                    If ChiaveRigaOrdine > 0 AndAlso TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Acquisto Then
                        Dim RigaOrdine As FunzioniOrdiniAcquisto.RigaOrdineAcquisto = objsupportoOrdAcq.RecuperaRigaOrdineAcquisto(DBdata, DBdataTran, ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

                        If RigaOrdine.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaRigaOrdineAcquisto_" & ChiaveRigaOrdine)
                        Else
                            If RigaOrdine.DataAppr > 0 Then
                                DataCompetenzaRiga = RigaOrdine.DataAppr
                            Else
                                DataCompetenzaRiga = TestataFattura.Data
                            End If
                        End If
                    ElseIf ChiaveRigaOrdine > 0 AndAlso TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro Then
                        Dim RigaOrdine As FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro = objSupportoordiniContoLavoro.RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveRigaOrdine, False, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                        If RigaOrdine.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaRigaOrdineContoLavoro_" & ChiaveRigaOrdine)
                        Else
                            If RigaOrdine.DataAppr > 0 Then
                                DataCompetenzaRiga = RigaOrdine.DataAppr
                            Else
                                DataCompetenzaRiga = TestataFattura.Data
                            End If
                        End If
                    End If
                Else ' il caso del fornitore di servizi è risolto, quindi non si prende in considerazione
                    '-----------------------
                    ' 2) Se è una bolla
                    '-----------------------
                    If ChiaveRigaDDT <> 0 Then
                        'legge la riga bolla e prende la sua data di appr
                        Dim RigaDDT As FunzioniDDTFornitore.RigaDDT = objSupportoDDT.RecuperaRigaDDTFornitore(DBdataRead, ChiaveRigaDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                        If RigaDDT.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaRigaDDTFornitore_" & ChiaveRigaDDT)
                        Else
                            DataCompetenzaRiga = RigaDDT.DataDDT
                        End If

                    Else '---------------------------------------
                        '3) se non esiste bolla d'origine: è  nota di credito o fattura forzata:
                        ' Estrae la data appena maggiore fra quelle delle righe della fattura
                        '----------------------------------------
                        ' setta la data di competenza della riga intanto alla data di testata..
                        ' e poi fa le determinazioni successive
                        Dim lstRighe As ArrayList = Nothing
                        'estrae le ultime linee inserite in fattura.

                        If TestataFattura.TipoFattura = TipoFatturaFornitore.FatturaFornitore Then
                            lstRighe = Me.RecuperaRigheFatturaFornitore(DBdata, DBdataTran, TestataFattura.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")
                            If Not lstRighe Is Nothing AndAlso lstRighe.Count > 0 Then
                                Dim TempObj As New Object
                                Dim Riga As New RigaFattura
                                For Each TempObj In lstRighe
                                    Riga = CType(TempObj, RigaFattura)
                                    ' DataCompetenzaRiga is still 0 on entry here, so after the
                                    ' loop it holds the greatest accrual date among the existing
                                    ' lines.
                                    If Riga.DataCompetenzaRiga > DataCompetenzaRiga Then
                                        DataCompetenzaRiga = Riga.DataCompetenzaRiga
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If

                'se la data di competenza della riga è ancora zero
                '--------------------------------------------------------------------
                If DataCompetenzaRiga = 0 Then
                    DataCompetenzaRiga = TestataFattura.Data
                End If

            End If
            '--------------------------------------------------------------------------

            'legge i parametri finanziari
            Dim ParametriFinanziari = objSupportoElementi.PrelevaAnagraficaParametriFinanziariDaElemento(DBdataRead, CodiceElemento)
            Dim CodiceRitenuta As String = ""
            Dim CodiceRitenutaEnasarco As String = ""
            ' Both withholding codes stay empty unless the financial parameters exist (Codice > 0)
            ' and withholding is recorded at invoice registration. EscludiRitenutaEnasarco clears
            ' the ordinary withholding code too, not only the Enasarco one.
            If (Not EscludiRitenutaEnasarco) AndAlso (ParametriFinanziari.Codice > 0) AndAlso (ParametriFinanziari.ModRilevRitenuta = FunzioniContabilita.ModRilevRitenuta.RegFattura) Then
                CodiceRitenuta = (ParametriFinanziari.CodRitenuta & "").Trim
                CodiceRitenutaEnasarco = (ParametriFinanziari.CodEnasarco & "").Trim
            End If

            'ripassa per il calcolo dei conti contabili perché 
            'potrebbe essere diversa la causale
            '-------------------------------------------------------------------------
            If objSupportoPegasoWeb.CalcolaContiCont(DBdata, DBdataTran, FunzioniAnagrafiche.TipoCausale.Acquisto, TipoRiga, ContoStandard, CentroDiCosto, VoceDiCosto, Prodotto, Magazzino, TestataFattura.Causale, Omaggio, False, (CodiceElemento & "").Trim) = False Then
                Throw New Exception("er_CalcolaContiContRigatransito")
            End If

            'inserisce la riga fattura fornitore
            '-------------------------------------------------------------------------
            ris = InserisciRigaFatturaFornitore_Dati(DBdata, DBdataTran, TipoElemento, CodiceElemento, Prodotto, UnitaMisura, Quantita, PrezzoInValutaInterfaccia, PrezzoInValutaFattura, TestataFattura.Chiave, TestataFattura.Numero, TestataFattura.Data, ChiaveDDT, ChiaveRigaDDT, ChiaveOrdine, TipoOrdine, ChiaveRigaOrdine, CodiceCommessa, TestataFattura.Valuta, TestataFattura.Cambio, CodiceIva, DescProdotto, TipoRiga, PrezzoInValutaFattura_, PrezzoInValutaInterfaccia_, CentroDiCosto, VoceDiCosto, ContoStandard, Omaggio, Magazzino, kkit, CodiceRitenuta, DataCompetenzaRiga, TariffaDoganale, PesoNetto, CodiceRitenutaEnasarco, MadeIn, OriPrefEU)
            If ris <= 0 Then
                Throw New Exception("er_InserisciRigaFatturaFornitore")
            End If

            'se è una riga legata a un ordine d'acquisto
            '-----------------------------------------------
            If ChiaveRigaOrdine > 0 AndAlso TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Acquisto Then
                'aggiorna l'avanzamento di fatturazione della riga d'ordine
                If objsupportoOrdAcq.aggAvanzFattRigaOrdAcq(DBdata, DBdataTran, ChiaveRigaOrdine, AggiornaAvanzamentoTestataOrdine) = False Then
                    Throw New Exception("er_aggAvanzFattRigaOrdAcq_" & ChiaveRigaOrdine & "_" & TestataFattura.Chiave)
                End If

                'se la causale selezionata per la fattura non è un fornitore di servizi
                If objCausale.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.FornitoreServizi Then
                    'aggiorna l'avanzamento di appr della riga d'ordine
                    If objsupportoOrdAcq.aggAvanzBolleRigaOrdAcq(DBdata, DBdataTran, ChiaveRigaOrdine, AggiornaAvanzamentoTestataOrdine) = False Then
                        Throw New Exception("er_aggAvanzBolleRigaOrdAcq_Servizi_" & ChiaveRigaOrdine & "_" & TestataFattura.Chiave)
                    End If
                End If
            End If
            '-----------------------------------------------

            'se è una riga legata a un contoLavoro
            '-----------------------------------------------
            If ChiaveRigaOrdine > 0 AndAlso TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro Then
                'aggiorna l'avanzamento di fatturazione della riga di contoLavoro
                If (objSupportoordiniContoLavoro.aggAvanzFattRigaOrdTer(DBdata, DBdataTran, ChiaveRigaOrdine, AggiornaAvanzamentoTestataOrdine) = False) Then
                    Throw New Exception("er_aggAvanzFattRigaOrdTer")
                End If
            End If
            '-----------------------------------------------

            '----------------------------------------------------
            'se la riga fattura deriva da una riga bolla fornitore
            'aggiorna la data di competenza e il costo della riga 
            'bolla fornitore
            If ChiaveRigaDDT <> 0 Then
                'aggiorna la data di competenza e il costo della riga DDTFornitore corrispondente
                If objSupportoDDT.ModificaPrezzoRigaDDTFornitore(DBdata, DBdataTran, ChiaveRigaDDT, TestataFattura.Valuta, TestataFattura.Cambio, PrezzoInValutaFattura, PrezzoInValutaInterfaccia, True, True) = False Then
                    Throw New Exception("er_ModificaPrezzoRigaDDTFornitore")
                End If

                'aggiorna l'avanzamento di fatturazione della riga ddt
                '-----------------------------------------------------------------------
                If objSupportoDDT.aggAvanzFattRigaDDT(DBdata, DBdataTran, ChiaveRigaDDT, AggiornaAvanzamentoTestataDDT) = False Then
                    Throw New Exception("er_aggAvanzFattRigaDDT_" & ChiaveRigaDDT)
                End If

            End If
            '----------------------------------------------------

            'se la tabella è prodotto (ma non luc) e il tipo ordine è preso da magazzino
            'inserisce gli eventuali piani di prelievo e riferimenti commessa
            '--------------------------------------------------------------------------
            If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                'solo se non è una riga legata a ordine o a bolla
                'perchè se il riferimento alla commessa è presente sull'ordine o sulla bolla
                'o è presente o è stato cambiato in fase di modifica della riga 
                If ChiaveRigaOrdine = 0 AndAlso ChiaveRigaDDT = 0 Then
                    'se l'interfaccia di magazzino è esludente allora nella commessa inserisce 
                    'i riferimenti al pl e al dettaglio della commessa preso da magazzino
                    'INOLTRE NELLA COMMESSA INVIA IL QUANTITATIVO ORDINATO (PRESO DAL MAGAZZINO)
                    If CreaComponenteInCommessa <> 0 Then

                        If Not InserisciRiferimentiCommessa(DBdata, DBdataTran, ris, Prodotto_, CodiceCommessa, ChiaveStazione, CreaComponenteInCommessa, Quantita, UnitaMisura, TestataFattura) Then
                            Throw New Exception("er_InserisciRiferimentiCommessa")
                        End If
                    End If
                End If
            End If
            '--------------------------------------------------------------------------

            Dim QuantitaDaAggRiga As Double = Quantita

            'istanzia il supporto alle commesse
            Dim objSupportoCommesse As New FunzioniCommessa(Login)

            'istanzia il supporto alle richieste
            Dim objSupportoRichieste As New FunzioniRichieste(Login)

            'recupera le corse di legame all'ordine di origine
            Dim libroCorseLegameRichiesteRigaOrdAcq As ArrayList = Nothing
            ' The request links are looked up from the order line first, then from the DDT line,
            ' and only if neither is given from the new invoice line itself (ris). Nothing from a
            ' lookup aborts the insert, while an empty list just skips the distribution below. The
            ' order branch tests <> 0 but the DDT branch tests > 0.
            If ChiaveOrdine <> 0 AndAlso ChiaveRigaOrdine <> 0 Then
                libroCorseLegameRichiesteRigaOrdAcq = objSupportoRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, ChiaveRigaOrdine, ChiaveOrdine, TipoOrdine)
                If libroCorseLegameRichiesteRigaOrdAcq Is Nothing Then
                    Throw New Exception("er_RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine_" & ChiaveRigaOrdine)
                End If
            ElseIf ChiaveDDT > 0 AndAlso ChiaveRigaDDT > 0 Then
                libroCorseLegameRichiesteRigaOrdAcq = objSupportoRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaDDT(DBdata, DBdataTran, ChiaveRigaDDT, ChiaveDDT, TelnoVan.TelnoVan.TipoDDT.DDTFornitore)
                If libroCorseLegameRichiesteRigaOrdAcq Is Nothing Then
                    Throw New Exception("er_RecuperaRichiestaRigaOrdineLegameDaChiaveRigaDDT_" & ChiaveRigaDDT)
                End If
            Else
                libroCorseLegameRichiesteRigaOrdAcq = objSupportoRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaFattura(DBdata, DBdataTran, ris, TestataFattura.Chiave, TelnoVan.TelnoVan.TipoFattura.Fornitore)
                If libroCorseLegameRichiesteRigaOrdAcq Is Nothing Then
                    Throw New Exception("er_RecuperaRichiestaRigaOrdineLegameDaChiaveRigaFattura_" & ris)
                End If
            End If


            'le corse di legame agli ordini portano la quantita 
            'richiesta da distribuire. quindi se e' 0, non e' una fattura
            'emessa a seguito di una richiesta
            '--------------------------------------------------------
            If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then

                'recupera il magazzino per INSERISCIMOVIMENTOMAGAZZINOCONCOMPORTAMENTOCAUSALE
                Dim InfoMag As FunzioniMagazzino.Magazzino = objSupportoMagazzino.RecuperaInformazioniMazzino(DBdataRead, Magazzino)

                ' The warehouse must be readable before any request is processed. A missing
                ' warehouse aborts even when there are no links to serve.
                If InfoMag.Codice.IsEmpty Then
                    Throw New Exception("er_RecuperaInformazioniMazzino_" & Magazzino)
                End If

                'per ogni corsa di legame estratta non evasa cerca un richiesta
                For Each CorsaLegame As FunzioniRichieste.RichiestaRigaOrdineLegame In libroCorseLegameRichiesteRigaOrdAcq
                    ' QuantitaDaAggRiga is the part of the invoice quantity not yet handed out to
                    ' linked requests. Links are served in list order, and once it reaches zero
                    ' the later links get nothing.
                    If QuantitaDaAggRiga <= 0 Then
                        Exit For
                    End If
                    'solo se c'era una richiesta evasa
                    'recupera la richiesta padre
                    Dim Richiesta As New FunzioniRichieste.Richiesta
                    Richiesta = objSupportoRichieste.RecuperaRichiesta(DBdata, DBdataTran, CorsaLegame.ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)

                    ' A link pointing at a request that can no longer be read aborts the whole
                    ' insert.
                    If Richiesta.Chiave <= 0 Then
                        'la richiesta è stata cancellata
                        Throw New Exception("er_RecuperaRichiesta_" & CorsaLegame.ChiaveRichiesta)
                    End If

                    'aggiorna i campi avanzamento e carico di magazzino della richiesta
                    If Richiesta.TipoRichiesta = FunzioniRichieste.TipoRichiesta.PerRigaCommessa _
                    AndAlso Richiesta.ChiaveDettaglioRigaCommessa > 0 Then

                        Dim QuantitaEvadibileSuRichiesta As Double = 0
                        'Esempio:
                        'se la quantità richiesta è 100
                        'la quantità ddt disponibile per la bollatura è 150
                        'la quantità di bollatura possibile su richiesta effettuate dal ddt è 110

                        'determina quanto è possibile raccogliere dalla richiesta
                        If CorsaLegame.Competenza > (Richiesta.Quantita - Richiesta.QuantitaEvasa) Then
                            'copre solo quello che manca
                            QuantitaEvadibileSuRichiesta = Richiesta.Quantita - Richiesta.QuantitaEvasa
                        Else
                            QuantitaEvadibileSuRichiesta = CorsaLegame.Competenza
                        End If

                        'ora si limita alla quantita ddt che possiede
                        If QuantitaDaAggRiga < QuantitaEvadibileSuRichiesta Then
                            QuantitaEvadibileSuRichiesta = QuantitaDaAggRiga
                        End If

                        If QuantitaEvadibileSuRichiesta > 0 Then
                            'aggiorno lavanzamento della richiesta
                            If objSupportoRichieste.AggiornaAvanzamentoFatturazioneSuRichiesta(DBdata, DBdataTran, Richiesta.Chiave, QuantitaEvadibileSuRichiesta) = False Then
                                Throw New Exception("er_AggiornaAvanzamentoFatturazioneRigaDDTFornitore")
                            End If
                        End If

                        'diminuisce la quantita ddt da assegnare alle altre corse di legame
                        QuantitaDaAggRiga = QuantitaDaAggRiga - QuantitaEvadibileSuRichiesta
                        '-----------------------------------------------------------------------

                        If CorsaLegame.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Nessuno AndAlso _
                        CorsaLegame.TipoDDT = TelnoVan.TelnoVan.TipoDDT.Nessuno Then
                            'aggiorna l'avanzamento di bollatura della richiesta
                            Dim PrezzoMedio As Decimal = 0

                            If objSupportoRichieste.AggiornaAvanzamentoBollattezioneSuRichiesta(DBdata, DBdataTran, Richiesta.Chiave, QuantitaEvadibileSuRichiesta, TestataFattura.Data, TelnoVan.TelnoVan.TipoOrdine.Nessuno, False, PrezzoMedio, False, False, False) = False Then
                                Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta")
                            End If

                            'verifica se va incrementato il carico di magazzino delle qta caricate in commessa
                            '----------------------------------------------------------------------
                            Dim ModCaricoCommessa As Integer = objSupportoCommesse.CalcolaModalitaCaricamentoQtaInCommessa(TipoOrdine)
                            If ModCaricoCommessa = FunzioniCommessa.ModalitaCaricoInCommessa.CaricaOrdinato OrElse ModCaricoCommessa = FunzioniCommessa.ModalitaCaricoInCommessa.CaricaResiduo Then

                                If PrezzoMedio > 0 Then
                                    Dim UbicRicezione As String = objSupportoMagazzino.CalcoloUbiRicezioneDefault(DBdata, DBdataTran, InfoMag.Codice, Prodotto_.Codice, InfoMag.UbicazioneDefaultRicezione)
                                    Dim ris1 As Integer = objSupportoMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBdataRead, DBdata, DBdataTran, InfoMag, Prodotto_.Codice, FunzioniMagazzino.ComportamentoCausale.CaricoComponentiSuCommessa, UnitaMisura, PrezzoMedio, PrezzoInValutaInterfaccia, TestataFattura.Data, "", "", 0, 0, "", 0, TelnoVan.TelnoVan.TipoDDT.Nessuno, 0, 0, "", 0, TelnoVan.TelnoVan.TipoOrdine.Nessuno, 0, 0, TelnoVan.TelnoVan.TipoFattura.Nessuna, "", 0, Richiesta.CodiceCommessa, Richiesta.ChiaveDettaglioRigaCommessa, 0, "", 0, 0, 0, 0, "", "", UbicRicezione, Richiesta.ChiaveDettaglioRigaCommessa)
                                    If ris1 <= 0 Then
                                        Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")
                                    End If
                                End If
                            End If
                            '----------------------------------------------------------------------

                            'aggiorna i campi descrittivi del dettaglio riga commessa
                            If objSupportoCommesse.AggiornaCampiDescrittiviDettaglioRigaCommessa(DBdata, DBdataTran, True, Richiesta.ChiaveDettaglioRigaCommessa, ChiaveRigaOrdine, ChiaveOrdine, TipoOrdine) = False Then
                                Throw New Exception("er_AggiornaCampiDescrittiviDettaglioRigaCommessa")
                            End If

                        End If

                    ElseIf Richiesta.TipoRichiesta = FunzioniRichieste.TipoRichiesta.PerVendita Then
                        'se è una richiesta per vendita aggiorna solo l'avanzamento di fatturazione

                        Dim QuantitaEvadibileSuRichiesta As Double = 0
                        'Esempio:
                        'se la quantità richiesta è 100
                        'la quantità ddt disponibile per la bollatura è 150
                        'la quantità di bollatura possibile su richiesta effettuate dal ddt è 110

                        'determina quanto è possibile raccogliere dalla richiesta
                        If CorsaLegame.Competenza > (Richiesta.Quantita - Richiesta.QuantitaEvasa) Then
                            'copre solo quello che manca
                            QuantitaEvadibileSuRichiesta = Richiesta.Quantita - Richiesta.QuantitaEvasa
                        Else
                            QuantitaEvadibileSuRichiesta = CorsaLegame.Competenza
                        End If

                        'ora si limita alla quantita ddt che possiede
                        If QuantitaDaAggRiga < QuantitaEvadibileSuRichiesta Then
                            QuantitaEvadibileSuRichiesta = QuantitaDaAggRiga
                        End If

                        If QuantitaEvadibileSuRichiesta > 0 Then
                            'aggiorno lavanzamento della richiesta
                            If objSupportoRichieste.AggiornaAvanzamentoFatturazioneSuRichiesta(DBdata, DBdataTran, Richiesta.Chiave, QuantitaEvadibileSuRichiesta) = False Then
                                Throw New Exception("er_AggiornaAvanzamentoFatturazioneRigaDDTFornitore")
                            End If
                        End If

                        'diminuisce la quantita ddt da assegnare alle altre corse di legame
                        QuantitaDaAggRiga = QuantitaDaAggRiga - QuantitaEvadibileSuRichiesta
                    End If
                Next

            End If
            '--------------------------------------------------------

            'se richiesto, aggiorna i campi descrittivi della testata fattura
            'e prende il peso calcolato aggiornato
            If AggiornaTestataFattura Then
                If AggiornaTestataFatturaFornitore(DBdata, DBdataTran, DBdataRead, TestataFattura.Chiave, True, "inserisciriga", True, True, True, True) = False Then
                    Throw New Exception("er_AggiornaTestataFatturaFornitore")
                End If
            End If

            'se è legata a un ordine
            '----------------------------------------------
            If ChiaveRigaOrdine > 0 Then
                'se le attività sono state raggruppate porta il valore nel costo della riga fattura che ho inserito
                '----------------------------------------------------------------------------
                Dim supportoCespiti As New FunzioniCespiti(Login)

                'controlla se sono gestite le ditte
                Dim usaDitta As Boolean = True
                Dim param As Dictionary(Of String, String) = Utility.GetParameters("GestioneCespiti", "", True)
                If param.ContainsKey("USADITTA") AndAlso param.Item("USADITTA") <> "" Then
                    usaDitta = Boolean.Parse(param.Item("USADITTA"))
                End If


                Dim cespitePrecedente As New FunzioniCespiti.Cespite
                Dim CodiceProdCespite As String = ""

                Dim TipoCostoOrd As FunzioniCespiti.TipoCosto
                If TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Acquisto Then
                    TipoCostoOrd = FunzioniCespiti.TipoCosto.Acquisto
                ElseIf TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro Then
                    TipoCostoOrd = FunzioniCespiti.TipoCosto.ContoLavoro
                End If

                Dim listapratchecoinvolteInit As ArrayList = New ArrayList()
                Dim ListaAtt As ArrayList = supportoCespiti.RecuperaListaAttivitaOrdineDaChiaveOrdine(DBdata, DBdataTran, TipoCostoOrd, ChiaveOrdine, ChiaveRigaOrdine, usaDitta)
                For Each AttOrd As FunzioniCespiti.AttivitaOrdine In ListaAtt
                    'calcola la quantita della riga fattura da inserire
                    Dim QuantAttivita As Decimal = Quantita
                    If ListaAtt.Count > 0 Then
                        QuantAttivita = System.Math.Min(QuantAttivita, AttOrd.Quantita)
                    End If
                    Dim PrezzoRigaInValuta As Decimal = PrezzoInValutaFattura * QuantAttivita
                    Dim PrezzoRigaInInterfaccia As Decimal = PrezzoInValutaInterfaccia * QuantAttivita


                    Dim CespiteSaCapitalizzato As Boolean
                    CespiteSaCapitalizzato = supportoCespiti.ControllaCapitalizzatoCespite(DBdata, DBdataTran, AttOrd.ChiavePratica, usaDitta)

                    'se esiste già una riga costo legata a questa attività estrae il costo e lo aggiunge a quello in training
                    Dim CostoHospite As FunzioniCespiti.CostoFattura = supportoCespiti.RecuperaCostoFatturaSimile(DBdata, DBdataTran, AttOrd.ChiavePratica, AttOrd.ChiaveAttivitaPratica, TestataFattura.Chiave, AttOrd.Cespite, usaDitta)
                    If CostoHospite.Chiave > 0 Then
                        'modifica elemento e lo aggiunge al valore trained
                        PrezzoRigaInInterfaccia += CostoHospite.Valore
                        PrezzoRigaInValuta += CostoHospite.ValoreInValuta

                        Dim ChiaveRigaF As String = CostoHospite.ChiaveRigaFattura & "," & ris

                        If supportoCespiti.ModificaCostoFattura(DBdata, DBdataTran, CostoHospite.Chiave, TipoCostoOrd, AttOrd.Cespite, AttOrd.ChiavePratica _
                                                           , AttOrd.ChiaveAttivitaPratica, AttOrd.NumeroPratica, AttOrd.DataPratica, AttOrd.OggettoPratica _
                                                           , AttOrd.TipoCostoPratica, TestataFattura.Chiave, ChiaveRigaF, TestataFattura.Numero, TestataFattura.Data _
                                                           , TestataFattura.CodiceElemento, PrezzoRigaInInterfaccia, TestataFattura.Valuta, TestataFattura.Cambio _
                                                           , PrezzoRigaInValuta, UnitaMisura, 1, False, CostoHospite.Manuale, CostoHospite.DataCompetenza _
                                                           , CostoHospite.CostoAggiuntivo, CostoHospite.Nota, CespiteSaCapitalizzato, usaDitta, param) = False Then
                            Throw New Exception("er_ModificaCostoFattura_" & CostoHospite.Chiave)
                        End If
                    Else
                        'crea un nuovo costo su fattura e lo etichetta come cespite
                        '-------------------------------------------------
                        If (AttOrd.Cespite & "").Trim() <> "" Then

                            If supportoCespiti.InserisciCostoFattura(DBdata, DBdataTran, TipoCostoOrd, AttOrd.Cespite, AttOrd.ChiavePratica _
                                                          , AttOrd.ChiaveAttivitaPratica, AttOrd.NumeroPratica, AttOrd.DataPratica, AttOrd.OggettoPratica _
                                                          , AttOrd.TipoCostoPratica, TestataFattura.Chiave, ris, TestataFattura.Numero, TestataFattura.Data _
                                                          , TestataFattura.CodiceElemento, PrezzoRigaInInterfaccia, TestataFattura.Valuta, TestataFattura.Cambio _
                                                          , PrezzoRigaInValuta, UnitaMisura, 1, False, FunzioniCespiti.Manuale.ManualeDaPegaso, -1, False, "", CespiteSaCapitalizzato, usaDitta, 0, param) <= 0 Then

                                Throw New Exception("Er_InserisciCostoFattura")
                            End If
                        End If
                    End If
                    CodiceProdCespite = AttOrd.Cespite

                    If (CodiceProdCespite & "").Trim() <> "" Then
                        cespitePrecedente = supportoCespiti.PrelevaCespite(DBdataRead, (CodiceProdCespite & "").Trim(), usaDitta, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                        If cespitePrecedente.CodiceProdotto Is Nothing OrElse cespitePrecedente.CodiceProdotto.Trim() = "" Then
                            Throw New Exception("er_PrelevaCespite_" & CodiceProdCespite)
                        End If
                    End If
                    Dim CespSaCapit As Boolean
                    If CespiteSaCapitalizzato = True AndAlso (cespitePrecedente.CodiceProdotto & "").Trim() <> "" Then
                        CespSaCapit = cespitePrecedente.Capitalizzato
                    Else
                        CespSaCapit = False
                    End If
                    'controlla se è capitalizzato, se ha la categoria contabile imposta, se la modalita' è' acquisizione, e se il cespite appartiene all'elenco delle categorie da gestire
                    If CespSaCapit Then
                        If (cespitePrecedente.CategoriaContabile & "").Trim() <> "" Then
                            Dim contoCG As String = supportoCespiti.RecuperaContoContDaCategCespite(DBdataRead, (cespitePrecedente.CategoriaContabile & "").Trim(), usaDitta)
                            If (contoCG & "").Trim() <> "" Then
                                Dim rigaCostoFatt As FunzioniFattureFornitore.RigaFattura = RecuperaRigaFatturaFornitore(DBdata, DBdataTran, ris, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                                If (rigaCostoFatt.Chiave <= 0) Then
                                    Throw New Exception("ER_RecuperaRigaFatturaFornitore_" & ris)
                                End If

                                If (Not ModificaRigaFatturaFornitoreDatiCoge(DBdata, DBdataTran, ris, (contoCG & "").Trim(), rigaCostoFatt.CentroDiCosto, rigaCostoFatt.VoceDiCosto, rigaCostoFatt.DataCompetenzaRiga, False)) Then
                                    Throw New Exception("ER_ModificaRigaFatturaFornitoreDatiCoge_" & ris)
                                End If
                            End If
                        End If
                    End If

                    'recupera la commessa originale e il suo ticket e lo accoda
                    '------------------------------------------------------------------------
                    'accoda il ticket se è collegato a commessa via legame pratica
                    'e se non è gia stato accodato e il ticket è presente
                    If AttOrd.ChiavePratica > 0 Then
                        If Not listapratchecoinvolteInit.Contains(AttOrd.ChiavePratica) Then
                            Dim pratica As FunzioniCespiti.Pratica = supportoCespiti.RecuperaPratica(DBdata, DBdataTran, AttOrd.ChiavePratica, usaDitta)
                            If pratica.ChiaveTicket > 0 Then
                                Dim usaditta_Ticket As Boolean = True
                                Dim param_Ticket As Dictionary(Of String, String) = Utility.GetParameters("GestioneTicket", "", True)
                                If param_Ticket.ContainsKey("USADITTA") AndAlso param_Ticket.Item("USADITTA") <> "" Then
                                    usaditta_Ticket = Boolean.Parse(param_Ticket.Item("USADITTA"))
                                End If

                                ' The activity language comes from CODLINGUAATTIVITALINK when it
                                ' is set; otherwise the user's language is used.
                                Dim codLinguaDaUsareTicket_Ticket As String = Login.Lingua
                                If param_Ticket.ContainsKey("CODLINGUAATTIVITALINK") AndAlso (param_Ticket.Item("CODLINGUAATTIVITALINK") & "").Trim() <> "" Then
                                    codLinguaDaUsareTicket_Ticket = param_Ticket.Item("CODLINGUAATTIVITALINK")
                                End If

                                'RICONOSCE LA LINGUA IN CUI VA GENERATA L'ATTIVITA
                                Dim ObjDictionaryInLinguaAttività_Ticket As Dictionary(Of String, String) = Utility.GetDictionary(codLinguaDaUsareTicket_Ticket, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")

                                Dim objSupportoTicket As New FunzioniTicket(Login, usaditta_Ticket)
                                Dim Ticket As FunzioniTicket.Ticket

                                Ticket = objSupportoTicket.RecuperaTicket(DBdata, DBdataTran, pratica.ChiaveTicket)

                                If Ticket.Chiave <= 0 Then
                                    Throw New Exception("Er_RecuperaTicket_" & pratica.ChiaveTicket)
                                Else
                                    ' A ticket is added to the list only after its note is
                                    ' inserted. That is why repeated lines or activities on the
                                    ' same ticket add a single note.
                                    If Not ListaKTicketLegatiPerNotifiche.Contains(Ticket.Chiave) Then
                                        'legge la testata dell'ordine e il suo cliente e crea il testo da accodare

                                        Dim NotaDaAccodareAlTicket_Ticket As String = ""
                                        ' A dictionary key with no translation is written into the
                                        ' note as the bare key text.
                                        If ObjDictionaryInLinguaAttività_Ticket.ContainsKey("creatarigainfatturafornitore") Then
                                            NotaDaAccodareAlTicket_Ticket = NotaDaAccodareAlTicket_Ticket & ObjDictionaryInLinguaAttività_Ticket.Item("creatarigainfatturafornitore")
                                        Else
                                            NotaDaAccodareAlTicket_Ticket = NotaDaAccodareAlTicket_Ticket & "creatarigainfatturafornitore"
                                        End If
                                        NotaDaAccodareAlTicket_Ticket = NotaDaAccodareAlTicket_Ticket & " " & TestataFattura.Numero & " "
                                        If ObjDictionaryInLinguaAttività_Ticket.ContainsKey("legataallapratica") Then
                                            NotaDaAccodareAlTicket_Ticket = NotaDaAccodareAlTicket_Ticket & ObjDictionaryInLinguaAttività_Ticket.Item("legataallapratica")
                                        Else
                                            NotaDaAccodareAlTicket_Ticket = NotaDaAccodareAlTicket_Ticket & "legataallapratica"
                                        End If
                                        NotaDaAccodareAlTicket_Ticket = NotaDaAccodareAlTicket_Ticket & " "
                                        If ObjDictionaryInLinguaAttività_Ticket.ContainsKey("indata") Then
                                            NotaDaAccodareAlTicket_Ticket = NotaDaAccodareAlTicket_Ticket & ObjDictionaryInLinguaAttività_Ticket.Item("indata")
                                        Else
                                            NotaDaAccodareAlTicket_Ticket = NotaDaAccodareAlTicket_Ticket & "indata"
                                        End If
                                        ' The note carries today's clock date in a fixed
                                        ' dd/MM/yyyy format, not the invoice date.
                                        NotaDaAccodareAlTicket_Ticket = NotaDaAccodareAlTicket_Ticket & " " & DateTime.Now.ToString("dd/MM/yyyy")

                                        'accoda la nota all'attivita del ticket
                                        '----------------------------------------------------------------------
                                        If objSupportoTicket.InserisciAttivitaTicket(DBdata, DBdataTran, Ticket.Chiave, Login.Utente, DateTime.Now, NotaDaAccodareAlTicket_Ticket, FunzioniTicket.TipoAttivita.FTTFornitore, "", "", "", Ticket.StatoTicket, Ticket.StatoTicket, Ticket.Avanzamento, FunzioniTicket.Esito.NessunEsito, ObjDictionaryInLinguaAttività_Ticket, FunzioniTicket.TipoRiferimentoAttivita.FatturaFornitore, TestataFattura.Chiave, ris, 0, Ticket.Priorita, Ticket.Priorita, FunzioniTicket.approvazioneProject.inAttesa, Nothing) <= 0 Then
                                            Throw New Exception("er_InserisciAttivitaTicket")
                                        Else
                                            ListaKTicketLegatiPerNotifiche.Add(Ticket.Chiave)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                Next
            End If
            InserisciRigaFatturaFornitore = ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            InserisciRigaFatturaFornitore = -1
        End Try
    End Function

End Class
