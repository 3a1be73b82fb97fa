' Applies a promotional campaign detail to an existing sales delivery-note (DDT) row, removes a
' promotion from a DDT's rows, and reads, inserts and edits notes attached to DDT rows. Most
' operations come in pairs: an outer overload opens its own connection from Login.DBAziendaString,
' starts a transaction when it writes, calls the overload that takes a connection and transaction,
' then commits or rolls back. The inner overloads do the actual work inside whatever transaction
' the caller passes. Every method catches its exceptions, logs them with Utility.LogRecord and
' reports failure only as False or Nothing, so callers must check the return value. Internal
' errors are raised as exceptions carrying "er_" codes, which end up only in the log.
Imports System.Data.Odbc
Partial Public Class FunzioniDDTVendita

    '' Inserisce una riga di promozione sul ddt in questione
    Public Function ApplicaPromozioneSuRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef dbDataRead As OdbcConnection, ByVal ChiaveRiga As Integer, ByVal ChiaveDettaglioPromozione As Integer, ByVal SalvaDistinta As Boolean, ByVal AbilitaApprovigionamento As Boolean, ByVal aggTestataDDT As Boolean, ByVal RicalcolaAutoPesiColli As Boolean, ByVal aggFlagStampato As Boolean, ByVal PrelieviAutomaticiLotti As Boolean) As Boolean
        ' Row and header are read, and every write is made, through DBdata inside DBdataTran,
        ' while campaign, customer and product data are read through the separate dbDataRead
        ' connection. The steps are: load the row and its header, load the campaign detail and its
        ' campaign, load the customer, recompute price, discounts and commissions for the
        ' promotion, rewrite the row, then insert one gift row per gadget. No rollback happens
        ' here, so on a False return any rows already written stay in the caller's transaction.
        Try
            Dim fe As New FunzioniElementi(Login)
            Dim fc As New FunzioniCampagnePromozionali(Login)
            Dim FC1 As New FunzioniListini(Login)
            Dim fp As New FunzioniProdotti(Login)
            Dim RigaD As RigaDDT
            Dim test As TestataDDTVendita
            Dim DP As FunzioniCampagnePromozionali.DettaglioCampagna
            Dim CP As FunzioniCampagnePromozionali.CampagnaPromozionale
            Dim Testata As FunzioniElementi.AnagraficaElementi
            Dim Panag As FunzioniElementi.AnagraficaElementi
            Dim codmc As String
            Dim um As String
            Dim listinoapp As String
            Dim pr As Decimal
            Dim prven As Decimal
            Dim Sconto1 As Decimal
            Dim Sconto2 As Decimal
            Dim Sconto3 As Decimal
            Dim Sconto4 As Decimal
            Dim Sconto5 As Decimal
            Dim Sconto6 As Decimal
            Dim Sconto7 As Decimal
            Dim Sconto8 As Decimal
            Dim Sconto9 As Decimal
            Dim ScontoNC As Decimal
            Dim CapoZona As String
            Dim Provv1 As Decimal
            Dim Agente As String
            Dim Provv2 As Decimal
            Dim Negozio As String
            Dim Provv3 As Decimal
            Dim Peso As Decimal
            Dim umc As String
            Dim codiva As String
            Dim ass As FunzioniAnagrafiche.AssoggettamentoFiscale
            Dim scaglione As FunzioniListini.Scaglione
            Dim DesProd As String
            Dim Qtamov As Decimal

            ' A Chiave of zero or less means the row was not found, and each later lookup uses the
            ' same convention.
            RigaD = RecuperaRigaDDTVendita(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            If RigaD.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTVendita_" & ChiaveRiga)

            test = RecuperaTestataDDTVendita(DBdata, DBdataTran, RigaD.ChiaveDDT)
            If test.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita_" & RigaD.ChiaveOrdine)

            DP = fc.RecuperaDettaglioCampagna(dbDataRead, ChiaveDettaglioPromozione)
            If DP.Chiave <= 0 Then Throw New Exception("er_recuperaDettaglioCampagna_" & ChiaveDettaglioPromozione)
            CP = fc.RecuperaCampagnaPromozionale(dbDataRead, DP.ChiaveCampagna, False)
            If CP.Chiave <= 0 Then Throw New Exception("er_RecuperaCampagnaPromozionale_" & DP.ChiaveCampagna)

            ' The header's IntestatarioOriginale is the delivery customer; Panag is switched to
            ' the billing customer only when that code differs. Panag then supplies the
            ' mega-consortium, consortium and association for the gift rows.
            Testata = fe.PrelevaAnagraficaElementi(dbDataRead, test.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            If Trim(Testata.Codice) = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")
            Panag = Testata
            If Not Testata.Codice = Testata.ClienteFatturazione Then
                Panag = fe.PrelevaAnagraficaElementi(dbDataRead, Testata.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                If Trim(Panag.Codice) = "" Then Throw New Exception("er_Clientefatt_" & Testata.ClienteFatturazione)
            End If
            codmc = fe.RecuperaMegaConsorzio(dbDataRead, Panag)
            ' Only Nothing counts as failure here; an empty code is accepted and passed on.
            If codmc Is Nothing Then Throw New Exception("er_RecuperaMegaConsorzio_" & Panag.Codice)
            um = ""
            ' The UMNUMERICA company parameter is required even if no gift is added, because it is
            ' checked before any write; a missing or blank value aborts the whole operation.
            If Login.ParametriAziendali.ContainsKey("UMNUMERICA") AndAlso (Login.ParametriAziendali("UMNUMERICA") & "").trim <> "" Then
                um = Login.ParametriAziendali("UMNUMERICA")
            Else
                Throw New Exception("er_UMNUMERICA")
            End If

            listinoapp = ""
            ' The customer's own sales price list is used only when financial attributes exist
            ' (Codice > 0) and name a non-blank list; otherwise an empty list code goes to the
            ' price band lookup.
            If Not Testata.AttributiFinanziari.Codice <= 0 Then
                If Not Trim(Testata.AttributiFinanziari.ListinoVendita) = "" Then
                    listinoapp = Testata.AttributiFinanziari.ListinoVendita
                End If
            End If

            ' These locals start from the row's current values. After
            ' CalcolaValoriDettaglioPromozione, they are exactly what ModificaRigaDDTVendita
            ' writes back. Note the call takes agent, area-manager and shop commissions in the
            ' order Provv2, Provv1, Provv3.
            pr = RigaD.Prezzo
            prven = RigaD.PrezzoVendita
            Sconto1 = RigaD.Sconto1
            Sconto2 = RigaD.Sconto2
            Sconto3 = RigaD.Sconto3
            Sconto4 = RigaD.Sconto4
            Sconto5 = RigaD.Sconto5
            Sconto6 = RigaD.Sconto6
            Sconto7 = RigaD.Sconto7
            Sconto8 = RigaD.Sconto8
            Sconto9 = RigaD.Sconto9
            ScontoNC = RigaD.ScontoNC
            CapoZona = RigaD.Capozona
            Provv1 = RigaD.ProvvigioneCapozona
            Agente = RigaD.Agente
            Provv2 = RigaD.ProvvigioneAgente
            Negozio = RigaD.Negozio
            Provv3 = RigaD.ProvvigioneNegozio
            ' ScontoNC and pr are not passed; pr is rebuilt below from prven, so the promotion
            ' acts on the sales price.
            If Not fc.CalcolaValoriDettaglioPromozione(prven, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, Provv2, Provv1, Provv3, DP) Then Throw New Exception("er_CalcolaValoriDettaglioPromozione_" & DP.Chiave)

            ' When UTILIZZAUMVENDITA parses to True and the row is a product, the stored price is
            ' the sales-unit price times that unit's ratio: prven 10 with Valore 6 gives pr 60.
            ' Boolean.Parse throws on text that is not a boolean, which ends in a False return.
            If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) AndAlso RigaD.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                Dim tmpUm As FunzioniProdotti.UMProdotto = fp.RecuperaUMProdottoDaProdUM(RigaD.Prodotto, RigaD.UMVendita, True, 0)
                If Trim(tmpUm.UM) = "" Then
                    'impossibile recuperare il rapporto unità di misura, interrompiamo l'inserimento
                    Throw New Exception("er_RecuperaUMProdottoDaProdUM_" & RigaD.Prodotto & "_" & RigaD.UMVendita)
                End If
                pr = prven * tmpUm.Valore
            Else
                ' Without sales units the stored price equals the promotional sales price.
                pr = prven
            End If

            'rimodificare la riga iniziale
            If Not ModificaRigaDDTVendita(dbDataRead, DBdata, DBdataTran, RigaD.Chiave, RigaD.Prodotto, RigaD.DescrizioneProdotto, RigaD.Magazzino, RigaD.UnitaMisura, RigaD.Quantita, pr, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, RigaD.CodiceIva, RigaD.DataConsegnaRichiesta, CapoZona, Provv1, Agente, Provv2, Negozio, Provv3, RigaD.Riferimenti, RigaD.DataRiferimenti, RigaD.Omaggio, SalvaDistinta, SalvaDistinta, True, RicalcolaAutoPesiColli, DP.Chiave, aggFlagStampato, RigaD.UMVendita, RigaD.QuantitaVendita, prven, RigaD.Commessa) Then
                ' The rewrite keeps the row's product, description, warehouse, unit, quantity, VAT
                ' code, references and sales quantity, and passes DP.Chiave together with the
                ' recomputed values.
                Throw New Exception("er_ModificaRigaDDTVendita_" & RigaD.Chiave)
            End If

            'aggiunge le righe peri gadget in promozione sempre in vedita
            For Each gad As FunzioniCampagnePromozionali.GadgetInOmaggioDettaglioCampagna In DP.ListaGadgetInOmaggio
                ' A gadget whose product cannot be loaded (empty Codice) aborts before its row is
                ' written.
                Dim ProdGadEt As FunzioniProdotti.Prodotto = fp.PrelevaProdotto(dbDataRead, gad.CodiceProdotto, False, False)
                If ProdGadEt.Codice = "" Then
                    Throw New Exception("ER_PrelevaProdotto_" & gad.CodiceProdotto)
                End If
                codiva = ""
                ' The VAT code comes from the customer's VAT subjection for that product on a
                ' sales causal, since codiva is reset just before the check.
                ass = FC1.RecuperaAssoggettamentoIva(dbDataRead, test.IntestatarioOriginale, gad.CodiceProdotto, "", 0, True, FunzioniAnagrafiche.TipoCausale.Vendita)

                If codiva = "" Then
                    codiva = ass.Codice
                End If
                'prelevo il prezzo offerto da promozione + sconti
                scaglione = Nothing
                ' The gift price is the price band valid today, as the integer yyyyMMdd, for
                ' quantity 1 in company currency. It is matched on the customer's type, code,
                ' billing customer, category, consortium, association, price list and the original
                ' row's warehouse, and read through DBdata inside the transaction.
                If gad.CodiceProdotto <> "" Then
                    scaglione = FC1.RecuperaScaglioneValiditaAl(DBdata, DBdataTran, ProdGadEt, Integer.Parse(DateTime.Now.ToString("yyyyMMdd")), 1, Login.ValutaAzienda, Testata.Tipo, TelnoVan.TelnoVan.TipoOrdine.Vendita, Testata.Codice, Testata.ClienteFatturazione, Testata.CategoriaAppartenenza, Testata.Consorzio, Testata.Associazione, "", False, listinoapp, RigaD.Magazzino, "", 0)
                End If

                ' With no valid band (Chiave <= 0), the gift row is priced at 0.
                pr = 0
                If scaglione.Chiave > 0 Then
                    pr = scaglione.PrezzoUnitario
                End If

                ' Gift rows carry no discounts. Area manager, agent and shop come from the
                ' customer record, and their commissions are recalculated from the band by
                ' CalcolaProvvigioni.
                Sconto1 = 0
                Sconto2 = 0
                Sconto3 = 0
                Sconto4 = 0
                Sconto5 = 0
                Sconto6 = 0
                Sconto7 = 0
                Sconto8 = 0
                Sconto9 = 0
                ScontoNC = 0
                CapoZona = Testata.Capozona
                Provv1 = 0
                Agente = Testata.Agente
                Provv2 = 0
                Negozio = Testata.Negozio
                Provv3 = 0
                If Not FC1.CalcolaProvvigioni(DBdata, DBdataTran, scaglione, Testata, Testata.AttributiFinanziari, CapoZona, Provv1, Agente, Provv2, Negozio, Provv3) Then
                    Throw New Exception("er_CalcolaProvvigioni")
                End If
                DesProd = fp.RecuperaDescrizioneProdotto(dbDataRead, ProdGadEt, Testata, FunzioniProdotti.TipoDesc.CicloAttivo)
                ' The sentinel "er_description" is how RecuperaDescrizioneProdotto reports a
                ' failed lookup.
                If DesProd = "er_description" Then Throw New Exception("er_recuperaDescrizioneProdotto_" & gad.CodiceProdotto & "_" & test.IntestatarioOriginale & "_Attivo_generica")

                Peso = Utility.ConversionePesoProdotti(dbDataRead, ProdGadEt.UnitaMisuraPeso, ProdGadEt.Peso)
                ' A result of -1 from the weight conversion is treated as failure.
                If Peso = -1 Then Throw New Exception("er_ ConversionePesoProdotti")
                Qtamov = 0
                Qtamov = gad.Quantita

                ' Gift products with no unit of measure fall back to the UMNUMERICA unit.
                umc = ProdGadEt.UnitaMisura
                If umc = "" Then umc = um

                ' Valuta holds the text describing the gift row, not a currency. When
                ' Testata.Nazione is 82, the Italian text uses the campaign description; otherwise
                ' the English text uses the campaign's "EN" description, left empty if the
                ' campaign has none.
                Dim Valuta As String = ""
                ''MODIFICA GIUGNO 2023 DESCRIZIONI IN LINGUA PER LE PROMOZIONI
                If Testata.Nazione = 82 Then
                    Valuta = "Omaggio per la promozione: " & CP.Descrizione
                Else
                    Dim ValutaPromo As String = ""
                    For Each lin As FunzioniLingue.StrutturaLingua In CP.DescrizioniInLingua
                        If lin.Lingua = "EN" Then
                            ValutaPromo = lin.Valore
                            Exit For
                        End If
                    Next
                    Valuta = "Gift for the promotion: " & ValutaPromo
                End If
                ' The gift row is built from the DDT header's number, date, causal, warehouse,
                ' customers and currency, and from the original row's requested delivery date.
                ' umc, Qtamov and pr are passed a second time near the end, next to DP.Chiave,
                ' DP.Imballi, the consortium data and codmc.
                If Not InserisciRigaDDTVendita(dbDataRead, DBdata, DBdataTran, test.Chiave, test.NumeroDDT, test.DataDDT, 0, 0, test.Causale, test.Magazzino,
                                           test.IntestatarioOriginale, test.ClienteFatturazione, test.Valuta, RigaD.DataConsegnaRichiesta, ProdGadEt.TipoProdotto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto, gad.CodiceProdotto, umc, Qtamov, pr,
                                           Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, "", 0, codiva, Peso, 1, CapoZona,
                                           Provv1, Agente, Provv2, Negozio, Provv3, Valuta, True, DP.Chiave, "", 0, True, aggTestataDDT, True, SalvaDistinta, SalvaDistinta, DP.Imballi, Nothing, RicalcolaAutoPesiColli, DesProd, Panag.Consorzio, Panag.Associazione, Testata.AreaManager, aggFlagStampato, PrelieviAutomaticiLotti, 0, codmc, "", umc, Qtamov, pr, True) > 0 Then
                    Throw New Exception("er_InserisciRigaDDTVendita")
                End If
            Next

            Return True
        Catch ex As Exception
            ' Only logging happens here; undoing the writes is left to the owner of DBdataTran.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the transactional overload in its own connection and transaction, committing on success
    ''' and rolling back on any failure. The Finally block closes the connection in every case.
    ''' </summary>
    Public Function SlegaPromozione(ByVal ChiaveDDT As Integer, ByVal ChiaveDettaglioPromozione As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not SlegaPromozione(DBdata, DBdataTran, ChiaveDDT, ChiaveDettaglioPromozione) Then
                Throw New Exception("er_SlegaPromozione_KD_" & ChiaveDDT & "_KDP_" & ChiaveDettaglioPromozione)
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing when Open or BeginTransaction failed, so there is
            ' nothing to roll back.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' The update runs on DBData inside DBDataTran, so it commits or rolls back with the caller.
    ''' </summary>
    Public Function SlegaPromozione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveDDT As Integer, ByVal ChiaveDettaglioPromozione As Integer) As Boolean
        ' Utility.SetFlag receives table dt_ddtven_rows, value 0 for field PROMOZIONE, and the
        ' filters PROMOZIONE= and CHIAVEDDT=. A result of zero or less is treated as failure, so
        ' the call returns False when no row of that DDT carries that promotion.
        Try
            Dim listacampi As New Specialized.StringCollection
            listacampi.Add("PROMOZIONE=" & ChiaveDettaglioPromozione)
            listacampi.Add("CHIAVEDDT=" & ChiaveDDT)

            If Utility.SetFlag(DBData, DBDataTran, "dt_ddtven_rows", 0, "PROMOZIONE", listacampi) <= 0 Then
                Throw New Exception("er_SlegaPromozione_KD_" & ChiaveDDT & "_KDP_" & ChiaveDettaglioPromozione)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


#Region "Gestione Note"

    ''' <summary>
    ''' A read-only wrapper: it opens a connection without a transaction and passes Nothing as the
    ''' transaction. It returns Nothing on error, so callers must distinguish that from an empty
    ''' list.
    ''' </summary>
    Public Function RecuperaNoteRigaDDT(ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Output As ArrayList = RecuperaNoteRigaDDT(DBData, Nothing, ChiaveRiga, ModalitaRestituzione)
            DBData.Close()
            Return Output
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function


    ''' <summary>
    ''' Reuses the caller's open connection without a transaction.
    ''' </summary>
    Public Function RecuperaNoteRigaDDT(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Return RecuperaNoteRigaDDT(DBdata, Nothing, ChiaveRiga, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Notes are filtered by CHIAVERIGA and ordered by TIPONOTA, then CHIAVE. Each note also
    ''' carries the row, DDT, note type and the two print flags as extra fields.
    ''' </summary>
    Public Function RecuperaNoteRigaDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Dim FC As New FunzioniCommenti(Login)
            Dim ListaFiltri As New Specialized.StringCollection
            ListaFiltri.Add("CHIAVERIGA=" & ChiaveRiga)
            Dim CampiDaRestituire As New Specialized.StringCollection
            CampiDaRestituire.Add("CHIAVERIGA")
            CampiDaRestituire.Add("CHIAVEDDT")
            CampiDaRestituire.Add("TIPONOTA")
            CampiDaRestituire.Add("RIPORTASUDDT")
            CampiDaRestituire.Add("RIPORTASUFATTURA")
            Return FC.PrelevaNote(DBdata, DBdataTran, "dt_ddtven_rows_note", ModalitaRestituzione, ListaFiltri, CampiDaRestituire, True, "", "TIPONOTA,CHIAVE")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' This wrapper defaults to Html mode, unlike the row-list lookups, which take the mode
    ''' explicitly.
    ''' </summary>
    Public Function RecuperaNotaRigaDDT(ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Output As FunzioniCommenti.Nota = RecuperaNotaRigaDDT(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)
            DBdata.Close()
            Return Output
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaNotaRigaDDT(ByRef DBdata As OdbcConnection, ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Try
            Return RecuperaNotaRigaDDT(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaNotaRigaDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, _
                                        Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        ' A single note is looked up by its own CHIAVE in dt_ddtven_rows_note, with the same extra
        ' fields as the list lookup. ModificaNotaRigaDDT relies on the CHIAVEDDT field returned
        ' here.
        Try
            Dim FC As New FunzioniCommenti(Login)
            Dim ListaFiltri As New Specialized.StringCollection
            ListaFiltri.Add("CHIAVE=" & ChiaveNota)
            Dim CampiDaRestituire As New Specialized.StringCollection
            CampiDaRestituire.Add("CHIAVERIGA")
            CampiDaRestituire.Add("CHIAVEDDT")
            CampiDaRestituire.Add("TIPONOTA")
            CampiDaRestituire.Add("RIPORTASUDDT")
            CampiDaRestituire.Add("RIPORTASUFATTURA")
            Return FC.PrelevaNota(DBdata, DBdataTran, "dt_ddtven_rows_note", ModalitaRestituzione, ListaFiltri, CampiDaRestituire, True, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function InserisciNotaRigaDDT(ByVal ChiaveRiga As Integer, ByVal ChiaveDDT As Integer, ByVal Nota As String, ByVal TipoNota As FunzioniCommenti.TipoNota, ByVal RiportaSuDDT As Boolean, ByVal RiportaSuFattura As Boolean) As Boolean
        ' Inserts the note in its own transaction, so a failure in the header flag update also
        ' undoes the note insert.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            If Not InserisciNotaRigaDDT(DBdata, DBdataTran, ChiaveRiga, ChiaveDDT, Nota, TipoNota, RiportaSuDDT, RiportaSuFattura) Then Throw New Exception("er_InserisciNotaRigaDDT")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function InserisciNotaRigaDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal ChiaveDDT As Integer, ByVal Nota As String, ByVal TipoNota As FunzioniCommenti.TipoNota, ByVal RiportaSuDDT As Boolean, ByVal RiportaSuFattura As Boolean) As Boolean
        ' TipoNota is stored as its integer value, and the two flags as lowercase "true"/"false"
        ' text; ModificaNotaRigaDDT writes the same text format.
        Try
            Dim FC As New FunzioniCommenti(Login)
            Dim Chiavi As New Hashtable
            Chiavi.Add("CHIAVERIGA", ChiaveRiga)
            Chiavi.Add("CHIAVEDDT", ChiaveDDT)
            Chiavi.Add("TIPONOTA", CInt(TipoNota))
            Chiavi.Add("RIPORTASUDDT", (RiportaSuDDT.ToString.ToLower))
            Chiavi.Add("RIPORTASUFATTURA", (RiportaSuFattura.ToString.ToLower))

            If FC.InserisciNuovoCommento(DBdata, DBdataTran, "dt_ddtven_rows_note", Chiavi, Nota, True, "", False, "", False) <= 0 Then
                Throw New Exception("er_InserisciNuovoCommento")
            End If

            ' A note to be printed on the DDT calls SettaFlagStampatoTestataDDTVendita with False
            ' for the header. This happens after the insert and within the same transaction, so
            ' failure here undoes the note too.
            If RiportaSuDDT Then
                If Not SettaFlagStampatoTestataDDTVendita(DBdata, DBdataTran, ChiaveDDT, False) Then
                    Throw New Exception("er_SettaFlagStampatoTestataDDTVendita_" & ChiaveDDT)
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    Public Function ModificaNotaRigaDDT(ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal RiportaSuDDT As Boolean, ByVal RiportaSuFattura As Boolean, ByVal IfAggiornaTestataDDTVendita As Boolean, ByVal aggFlagStampato As Boolean) As Boolean
        ' Same open, transaction, commit or rollback, and Finally-close pattern as the other
        ' writing wrappers.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If Not ModificaNotaRigaDDT(DBData, DBDataTran, ChiaveNota, Nota, RiportaSuDDT, RiportaSuFattura, IfAggiornaTestataDDTVendita, aggFlagStampato) Then Throw New Exception("er_ModificaNotaRigaDDT")
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function ModificaNotaRigaDDT(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveNota As Integer, _
                                        ByVal Nota As String, ByVal RiportaSuDDT As Boolean, ByVal RiportaSuFattura As Boolean, _
                                        ByVal IfAggiornaTestataDDTVendita As Boolean, ByVal aggFlagStampato As Boolean) As Boolean
        ' The note is read first, inside the transaction, both to confirm it exists before any
        ' write and to get its CHIAVEDDT for the optional header update.
        Try
            Dim FC As New FunzioniCommenti(Login)
            Dim NotRichiesta As FunzioniCommenti.Nota = RecuperaNotaRigaDDT(DBdata, DBDataTran, ChiaveNota)
            If NotRichiesta.Chiave <= 0 Then Throw New Exception("er_RecuperaNotaRigaDDT")

            Dim CampiUpdate As New Specialized.StringCollection
            ' The flags are quoted lowercase text, matching the format InserisciNotaRigaDDT
            ' writes, because they go straight into the update field list.
            CampiUpdate.Add("RIPORTASUDDT='" & (RiportaSuDDT.ToString.ToLower) & "'")
            CampiUpdate.Add("RIPORTASUFATTURA='" & (RiportaSuFattura.ToString.ToLower) & "'")

            If Not FC.ModificaCommento(DBdata, DBDataTran, "dt_ddtven_rows_note", ChiaveNota, Nota, CampiUpdate, False, True) Then
                Throw New Exception("er_ModificaCommento")
            End If

            ' The header update is optional. It uses the DDT key read from the note before the
            ' change, passing aggFlagStampato through.
            If IfAggiornaTestataDDTVendita Then
                If Not AggiornaTestataDDTVendita(DBdata, DBDataTran, CInt(NotRichiesta.CampiCodice("CHIAVEDDT")), False, aggFlagStampato) Then
                    Throw New Exception("er_AggiornaTestataDDTVendita")
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region
End Class
