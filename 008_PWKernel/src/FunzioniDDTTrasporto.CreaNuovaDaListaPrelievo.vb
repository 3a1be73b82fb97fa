' Turns a confirmed picking list into a new transport delivery note (DDT). When the list's
' configuration enables packing, it also builds a packing list for that note. The single function
' first checks the list configuration, confirms the list, and reads the sale reason and the
' customer. It then writes the note header and turns each picked row into one or more "in transit"
' note rows, which one later call converts into rows of the new header. Configuration and master
' data are read through a second connection on the company database, while all writes go through
' the caller's connection and transaction, which the function neither commits nor rolls back.
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc

Partial Public Class FunzioniDDTTrasporto

    ''' <summary>
    ''' Returns the key of the new note header, or -1 when any step throws. NumeroDDT and DataDDT go
    ''' on the header and are also used to set the numbering counters; DataDDT is an integer whose
    ''' first four digits are read as the year. Each element of ListaRigheListaPrelievo is treated
    ''' as a RigaListaMovimentazione by the loops. MagaOrigine and MagaDest go unchanged to the
    ''' header and to every transit row, and MagaOrigine is also the warehouse given to the lot
    ''' picks.
    ''' </summary>
    Public Function CreaNuovaDDTDaRigheListaPrelievo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumeroDDT As String, ByVal DataDDT As Integer, ByVal DataOraSpedizione As Date, _
                                                     ByVal Causale As String, ByVal IndirizzoAlternativo As String, ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal Vettore As String, ByVal Vettore2 As String, _
                                                     ByVal PesoNetto As Double, ByVal PesoLordo As Double, ByVal NumeroColli As Integer, ByVal AspettoEsterioreBeni1 As String, ByVal AspettoEsterioreBeni2 As String, ByVal UMPeso As String, _
                                                     ByVal ObjListaPrel As FunzioniMagazzino.ListaMovimentazione, ByVal ListaRigheListaPrelievo As ArrayList, ByVal UtilizzaSegnalazioni As Boolean, _
                                                     ByVal NumeroPallet As Integer, ByVal PesoPallet As Decimal, ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, ByVal PrelieviAutomaticiLotti As Boolean, _
                                                     ByVal TotaleVolume As Decimal, _
                                                     ByVal MagaOrigine As String, ByVal MagaDest As String _
                                                    ) As Integer

        ' Separate connection to the company database, opened inside the Try. Lookups use it
        ' instead of the caller's transaction, and the Finally block closes it on every path.
        Dim DBNewData As New OdbcConnection
        Dim FunzioniAnagrafiche As FunzioniAnagrafiche
        Dim FunzioniElementi As FunzioniElementi
        Dim FunzioniMagazzino As FunzioniMagazzino
        Dim FunzioniProdotti As FunzioniProdotti
        Dim FunzioniPegasoWeb As FunzioniPegasoWeb
        Dim FunzioniOrdiniContoLavoro As FunzioniOrdiniContoLavoro
        Dim FunzioniControlloQualita As FunzioniControlloQualita
        Dim FunzioniCommessa As FunzioniCommessa
        Dim FunzioniPackingList As FunzioniPackingList
        Dim Variazioni As System.Collections.Generic.Dictionary(Of String, String)

        Try

            DBNewData.ConnectionString = Login.DBAziendaString
            DBNewData.Open()

            FunzioniAnagrafiche = New FunzioniAnagrafiche(Login)
            FunzioniElementi = New FunzioniElementi(Login)
            FunzioniMagazzino = New FunzioniMagazzino(Login)
            FunzioniProdotti = New FunzioniProdotti(Login)
            FunzioniPegasoWeb = New FunzioniPegasoWeb(Login)
            FunzioniOrdiniContoLavoro = New FunzioniOrdiniContoLavoro(Login)
            FunzioniControlloQualita = New FunzioniControlloQualita(Login)
            FunzioniCommessa = New FunzioniCommessa(Login)
            FunzioniPackingList = New FunzioniPackingList(Login)

            ' Delivery note management parameters; the only key read here is USADESCRIZIONEBREVI,
            ' which chooses between full and short product descriptions.
            Variazioni = Utility.GetParameters("GestioneDDTTrasporto", "", True)
            ' Cache of products keyed by code, shared by the row loops and by the packing section
            ' (pallet and box products too), so each code is read at most once per call.
            Dim Prodotti As New Dictionary(Of String, FunzioniProdotti.Prodotto)
            ' Maps a product code to the list row it came from; the packing section uses it to
            ' find the list row behind each note row, so one product code resolves to exactly one
            ' list row.
            Dim RigheListaMovimentazione As New Dictionary(Of String, FunzioniMagazzino.RigaListaMovimentazione)
            ' The same list rows keyed by their own row key, filled alongside the map above.
            Dim RigheListaMovimentazione_PerChiave As New Dictionary(Of Integer, FunzioniMagazzino.RigaListaMovimentazione)
            ' Reused holder for the current product; each TryGetValue or fetch overwrites it, so
            ' it always refers to the product of the row being handled.
            Dim ProdottoTemp As New FunzioniProdotti.Prodotto

            ' The list configuration later decides whether a packing list is built and whether the
            ' recorded pick weights are used; an empty code means it was not found, and the call
            ' aborts.
            Dim ParametriListaMagazzinoDefault As FunzioniMagazzino.ListaMagazzinoDefault = FunzioniMagazzino.RecuperaConfigurazioneListaDefault(DBNewData, ObjListaPrel.CodiceConfigurazione)
            If If(ParametriListaMagazzinoDefault.Codice, "").Trim = "" Then
                Throw New Exception("er_RecuperaListaConfigurazioniListeMagazzinoDefault_" & ObjListaPrel.CodiceConfigurazione)
            End If

            ' The list is confirmed through the caller's transaction before anything is written
            ' for the note, so the confirmation belongs to the same transaction as every later
            ' write.
            If Not FunzioniMagazzino.ConfermaListaMovimentazione(DBNewData, DBdata, DBdataTran, ObjListaPrel.Chiave) Then
                Throw New Exception("er_ConfermaListaMovimentazioni_" & ObjListaPrel.Chiave)
            End If

            ' The sale reason's type and code are needed later to pick the note's numbering
            ' configuration.
            Dim DatiCausale As FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBNewData, Causale)
            If DatiCausale.Codice = "" Then
                Throw New Exception("ER_RecuperaCausaleVendita_" & Causale)
            End If

            ' The list entity is read as the customer, without addresses; its type and code go on
            ' the header and on every transit row.
            Dim DatiCliente As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBNewData, ObjListaPrel.Entita, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            If If(DatiCliente.Codice, "").Trim = "" Then
                Throw New Exception("er_PrelevaELemento_" & ObjListaPrel.Entita)
            End If

            ' The header is created first because its key is the target of the later transit-row
            ' conversion and of the packing list.
            Dim NuovaChiave As Integer = CreaTestataDDTTrasporto(DBdata, DBdataTran, DBNewData, NumeroDDT, DataDDT, DatiCliente.Tipo, DatiCliente.Codice, _
            MagaOrigine, MagaDest, _
            Causale, IndirizzoAlternativo, DataOraSpedizione, ModalitaConsegna, ModalitaSpedizione, Vettore, Vettore2, PesoNetto, PesoLordo, NumeroColli, AspettoEsterioreBeni1, AspettoEsterioreBeni2, UMPeso, NumeroPallet, PesoPallet, ContattoRifFatturazione, ContattoRifSpedizione, TotaleVolume _
            )

            If NuovaChiave <= 0 Then
                Throw New Exception("er_CreaTestataDDTTrasporto")
            End If

            ' Comma-separated keys of the transit rows created below, for example "15,16," before
            ' the trailing comma is removed.
            Dim CodiceMovimentazione As String = ""
            Dim DettaglioRigaOrdine As New FunzioniOrdiniContoLavoro.DistintaRigaOrdineContoLavoro
            Dim DettaglioRigaCommessa As New FunzioniCommessa.DettaglioRigaCommessa
            Dim QtaDaElaborare As Decimal = 0
            Dim QtaDaElaborareTemp As Decimal = 0

            ' Lists that come from subcontractor orders spread each picked quantity over the order
            ' rows named in the list row. Other lists get one transit row per picked row.
            If ObjListaPrel.TipoChiaviOrigine = FunzioniMagazzino.TipoListaChiaviOrigine.OrdiniTerzista Then

                For Each RigaLista As FunzioniMagazzino.RigaListaMovimentazione In ListaRigheListaPrelievo

                    ' A product code is fetched from the database only the first time it is met,
                    ' and an empty code returned means the product does not exist.
                    If Not Prodotti.TryGetValue(RigaLista.CodiceProdotto, ProdottoTemp) Then
                        ProdottoTemp = FunzioniProdotti.PrelevaProdotto(DBdata, DBdataTran, RigaLista.CodiceProdotto, False, False)
                        If If(ProdottoTemp.Codice, "").Trim = "" Then
                            Throw New Exception("er_PrelevaProdotto_" & RigaLista.CodiceProdotto)
                        End If
                        Prodotti.Add(RigaLista.CodiceProdotto, ProdottoTemp)
                    End If

                    ' Rows with nothing picked produce no note row and, in this branch, are not
                    ' added to the row maps either.
                    If RigaLista.QuantitaCompletata > 0 Then

                        ' Starts from the full completed quantity; each order row takes a share,
                        ' and this variable tracks what is still left to place.
                        QtaDaElaborare = RigaLista.QuantitaCompletata 'cerco di preparare tutta la qta prelevata dalla lista
                        Dim Descrizione As String = ProdottoTemp.Descrizione
                        ' The short description is used only when it is non-empty and the
                        ' parameter exists and parses as True. A value that Boolean.Parse rejects
                        ' throws, and the call then returns -1.
                        If ProdottoTemp.DescrizioneBreve <> "" AndAlso Variazioni.ContainsKey("USADESCRIZIONEBREVI") AndAlso Boolean.Parse(Variazioni("USADESCRIZIONEBREVI")) Then Descrizione = ProdottoTemp.DescrizioneBreve

                        ' Quality parameters are read once per list row and decide whether lot
                        ' picks are copied onto the new transit rows.
                        Dim ParametriControlloQualita As FunzioniProdotti.ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBNewData, RigaLista.CodiceProdotto)

                        ' ListaChiaviRigheOrigine holds order-row keys separated by commas. Blank
                        ' entries are skipped, and a non-numeric entry makes the CType below
                        ' throw.
                        Dim ArListaRighe() As String = RigaLista.ListaChiaviRigheOrigine.Split(","c)
                        For Each CodiceRigaOrdine As String In ArListaRighe
                            If If(CodiceRigaOrdine, "").Trim <> "" Then

                                DettaglioRigaOrdine = FunzioniOrdiniContoLavoro.RecuperaDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, CType(CodiceRigaOrdine, Integer))
                                If DettaglioRigaOrdine.Chiave <= 0 Then
                                    Throw New Exception("er_RecuperaDistintaRigaOrdineContoLavoro_" & CodiceRigaOrdine)
                                End If

                                ' An order row's share is what it still needs (QuantitaNecessaria
                                ' minus QuantitaInviata), capped by what is left. Example: with 10
                                ' left, needed 6 and sent 2, the share is 4. An order row that was
                                ' already over-sent gives a negative value, which the next line
                                ' clamps to 0.
                                QtaDaElaborareTemp = CType(Math.Min(QtaDaElaborare, DettaglioRigaOrdine.QuantitaNecessaria - DettaglioRigaOrdine.QuantitaInviata), Decimal)
                                If QtaDaElaborareTemp < 0 Then QtaDaElaborareTemp = 0
                                ' Reset on each order row, so a row without a job detail does not
                                ' inherit the previous row's job code.
                                DettaglioRigaCommessa = New FunzioniCommessa.DettaglioRigaCommessa
                                If DettaglioRigaOrdine.ChiaveDettaglioRigaCommessa > 0 Then
                                    ' When the order row is tied to a job detail, the share is
                                    ' also capped by the job quantity. Continuing the example, a
                                    ' job quantity of 3 lowers the share from 4 to 3.
                                    DettaglioRigaCommessa = FunzioniCommessa.RecuperaDettaglioRigaCommessa(DBNewData, DettaglioRigaOrdine.ChiaveDettaglioRigaCommessa)
                                    If DettaglioRigaCommessa.Chiave <= 0 Then
                                        Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & DettaglioRigaOrdine.ChiaveDettaglioRigaCommessa)
                                    End If

                                    'la centro con quella dell'ordine oggetto qta in commessa
                                    QtaDaElaborareTemp = CType(Math.Min(QtaDaElaborareTemp, DettaglioRigaCommessa.QuantitaInCommessa), Decimal)

                                End If

                                ' A positive share becomes a blocked transit row that carries the
                                ' order, order row, distinta row and job code, so the later
                                ' conversion can update those order rows. A zero share creates
                                ' nothing, and the loop moves on.
                                If QtaDaElaborareTemp > 0 Then

                                    'devo cmq creare una riga in ddt trasporto per tracciare la qta prepararata
                                    Dim NewChiaveRigaDDT As Integer = InserisciRigaDDTTrasportoInTransito(DBdata, DBdataTran, DatiCliente.Tipo, DatiCliente.Codice, _
                MagaOrigine, MagaDest, _
                                                                     RigaLista.CodiceProdotto, RigaLista.UM, QtaDaElaborareTemp, _
                                                                     DettaglioRigaOrdine.ChiaveOrdine, DettaglioRigaOrdine.ChiaveRigaOrdine, DettaglioRigaOrdine.Chiave, If(DettaglioRigaCommessa.CodiceCommessa, "").Trim, _
                                                                     Causale, "", False, TipoRigaCicloAttivo.Bloccato, Descrizione, False)
                                    If NewChiaveRigaDDT <= 0 Then
                                        Throw New Exception("er_InserisciRigaDDTTrasportoInTransito_" & RigaLista.CodiceProdotto)
                                    End If
                                    ' Uses the indexer rather than Add, so several list rows with
                                    ' the same product, or one list row split over several order
                                    ' rows, overwrite without error; the last one written wins.
                                    RigheListaMovimentazione(ProdottoTemp.Codice) = RigaLista
                                    RigheListaMovimentazione_PerChiave(RigaLista.Chiave) = RigaLista

                                    ' With traceability on, each lot pick of the list row is
                                    ' copied as a pick of the new transit row, with its lot,
                                    ' quantity, date and MagaOrigine. Picks are looked up by
                                    ' list-row key, so every transit row made from the same list
                                    ' row receives the same set.
                                    If ParametriControlloQualita.Tracciabilita Then

                                        Dim ListaPrelieviListaMovimentazione As ArrayList = FunzioniMagazzino.RecuperaPrelieviListaMovimentazione(DBNewData, RigaLista.Chiave, "CHIAVE")
                                        If ListaPrelieviListaMovimentazione Is Nothing Then
                                            Throw New Exception("er_RecuperaParametriControlloQualitaDaCodiceProdotto_" & RigaLista.CodiceProdotto)
                                        End If

                                        Dim PrelievoListaMovimentazione As FunzioniMagazzino.PrelievoListaMovimentazione
                                        For Each tmpObject As Object In ListaPrelieviListaMovimentazione
                                            PrelievoListaMovimentazione = CType(tmpObject, FunzioniMagazzino.PrelievoListaMovimentazione)

                                            ' InserisciPrelievo gets both the lookup connection
                                            ' and the caller's transaction; a key of zero or less
                                            ' aborts the call.
                                            Dim ChiaveNewPrelievo As Integer = FunzioniControlloQualita.InserisciPrelievo(DBNewData, DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTTrasportoInTransito, _
                                            NewChiaveRigaDDT, False, PrelievoListaMovimentazione.ChiaveLotto, RigaLista.CodiceProdotto, PrelievoListaMovimentazione.Quantita, _
                                            PrelievoListaMovimentazione.Data, MagaOrigine, 0, 0, 0)
                                            If ChiaveNewPrelievo <= 0 Then
                                                Throw New Exception("er_InserisciPrelievo")
                                            End If

                                        Next

                                    End If

                                    'Utilizzo la chiave della riga documento come chiave nelle righe ordine da aggiornare
                                    CodiceMovimentazione &= NewChiaveRigaDDT & ","

                                End If

                                ' Subtracts the share even when it is zero. In the example, 10
                                ' minus 3 leaves 7 for the next order row.
                                QtaDaElaborare -= QtaDaElaborareTemp

                                ' Once the picked quantity is fully placed, the remaining order
                                ' rows are not read. For example, a second row needing 20 takes
                                ' the 7 and the loop ends here.
                                If QtaDaElaborare = 0 Then Exit For

                            End If
                        Next

                        ' Quantity that no order row absorbed still gets a transit row, without
                        ' order or job references. For example, 10 picked against rows that can
                        ' take only 8 leaves a row of 2.
                        If QtaDaElaborare > 0 Then

                            'devo cmq creare una riga in ddt trasporto per tracciare la qta prepararata
                            Dim NewChiaveRigaDDT As Integer = InserisciRigaDDTTrasportoInTransito(DBdata, DBdataTran, DatiCliente.Tipo, DatiCliente.Codice, _
            MagaOrigine, MagaDest, _
            RigaLista.CodiceProdotto, RigaLista.UM, QtaDaElaborare, _
            0, 0, 0, "", _
            Causale, "", False, TipoRigaCicloAttivo.Bloccato, Descrizione, False)
                            If NewChiaveRigaDDT <= 0 Then
                                Throw New Exception("er_InserisciRigaDDTTrasportoInTransito_" & RigaLista.CodiceProdotto)
                            End If

                            RigheListaMovimentazione(ProdottoTemp.Codice) = RigaLista
                            RigheListaMovimentazione_PerChiave(RigaLista.Chiave) = RigaLista

                            ' Same lot-pick copying as above, applied to the remainder row.
                            If ParametriControlloQualita.Tracciabilita Then

                                Dim ListaPrelieviListaMovimentazione As ArrayList = FunzioniMagazzino.RecuperaPrelieviListaMovimentazione(DBNewData, RigaLista.Chiave, "CHIAVE")
                                If ListaPrelieviListaMovimentazione Is Nothing Then
                                    Throw New Exception("er_RecuperaParametriControlloQualitaDaCodiceProdotto_" & RigaLista.CodiceProdotto)
                                End If

                                Dim PrelievoListaMovimentazione As FunzioniMagazzino.PrelievoListaMovimentazione
                                For Each tmpObject As Object In ListaPrelieviListaMovimentazione
                                    PrelievoListaMovimentazione = CType(tmpObject, FunzioniMagazzino.PrelievoListaMovimentazione)

                                    Dim ChiaveNewPrelievo As Integer = FunzioniControlloQualita.InserisciPrelievo(DBNewData, DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTTrasportoInTransito, _
                                    NewChiaveRigaDDT, False, PrelievoListaMovimentazione.ChiaveLotto, RigaLista.CodiceProdotto, PrelievoListaMovimentazione.Quantita, _
                                    PrelievoListaMovimentazione.Data, MagaOrigine, 0, 0, 0)
                                    If ChiaveNewPrelievo <= 0 Then
                                        Throw New Exception("er_InserisciPrelievo")
                                    End If

                                Next

                            End If

                            'Utilizzo la chiave della riga documento come chiave nelle righe ordine da aggiornare
                            CodiceMovimentazione &= NewChiaveRigaDDT & ","

                        End If

                    End If

                Next

            Else

                ' Every list row is recorded in both maps whatever its quantity. Add throws on a
                ' repeated product code or row key, so in this branch each product may appear in
                ' only one list row.
                For Each RigaLista As FunzioniMagazzino.RigaListaMovimentazione In ListaRigheListaPrelievo

                    If Not Prodotti.TryGetValue(RigaLista.CodiceProdotto, ProdottoTemp) Then
                        ProdottoTemp = FunzioniProdotti.PrelevaProdotto(DBdata, DBdataTran, RigaLista.CodiceProdotto, False, False)
                        If If(ProdottoTemp.Codice, "").Trim = "" Then
                            Throw New Exception("er_PrelevaProdotto_" & RigaLista.CodiceProdotto)
                        End If
                        Prodotti.Add(RigaLista.CodiceProdotto, ProdottoTemp)
                    End If

                    RigheListaMovimentazione.Add(ProdottoTemp.Codice, RigaLista)
                    RigheListaMovimentazione_PerChiave.Add(RigaLista.Chiave, RigaLista)

                    ' Only rows with a positive picked quantity get a transit row, carrying the
                    ' whole completed quantity and no order references.
                    If RigaLista.QuantitaCompletata > 0 Then

                        Dim Descrizione As String = ProdottoTemp.Descrizione
                        If ProdottoTemp.DescrizioneBreve <> "" AndAlso Variazioni.ContainsKey("USADESCRIZIONEBREVI") AndAlso Boolean.Parse(Variazioni("USADESCRIZIONEBREVI")) Then Descrizione = ProdottoTemp.DescrizioneBreve

                        'devo cmq creare una riga in ddt trasporto per tracciare la qta prepararata
                        Dim NewChiaveRigaDDT As Integer = InserisciRigaDDTTrasportoInTransito(DBdata, DBdataTran, DatiCliente.Tipo, DatiCliente.Codice, _
                        MagaOrigine, MagaDest, _
                        RigaLista.CodiceProdotto, RigaLista.UM, RigaLista.QuantitaCompletata, 0, 0, 0, "", _
                        Causale, "", False, TipoRigaCicloAttivo.Bloccato, Descrizione, False)
                        If NewChiaveRigaDDT <= 0 Then
                            Throw New Exception("er_InserisciRigaDDTTrasportoInTransito_" & RigaLista.CodiceProdotto)
                        End If

                        ' Quality parameters are read after the transit row exists, because the
                        ' copied picks are attached to its key.
                        Dim ParametriControlloQualita As FunzioniProdotti.ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBNewData, RigaLista.CodiceProdotto)
                        If ParametriControlloQualita.Tracciabilita Then

                            Dim ListaPrelieviListaMovimentazione As ArrayList = FunzioniMagazzino.RecuperaPrelieviListaMovimentazione(DBNewData, RigaLista.Chiave, "CHIAVE")
                            If ListaPrelieviListaMovimentazione Is Nothing Then
                                Throw New Exception("er_RecuperaParametriControlloQualitaDaCodiceProdotto_" & RigaLista.CodiceProdotto)
                            End If

                            Dim PrelievoListaMovimentazione As FunzioniMagazzino.PrelievoListaMovimentazione
                            For Each tmpObject As Object In ListaPrelieviListaMovimentazione
                                PrelievoListaMovimentazione = CType(tmpObject, FunzioniMagazzino.PrelievoListaMovimentazione)

                                Dim ChiaveNewPrelievo As Integer = FunzioniControlloQualita.InserisciPrelievo(DBNewData, DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTTrasportoInTransito, _
                                NewChiaveRigaDDT, False, PrelievoListaMovimentazione.ChiaveLotto, RigaLista.CodiceProdotto, PrelievoListaMovimentazione.Quantita, _
                                PrelievoListaMovimentazione.Data, MagaOrigine, 0, 0, 0)
                                If ChiaveNewPrelievo <= 0 Then
                                    Throw New Exception("er_InserisciPrelievo")
                                End If

                            Next

                        End If

                        'Utilizzo la chiave della riga documento come chiave nelle righe ordine da aggiornare
                        CodiceMovimentazione &= NewChiaveRigaDDT & ","

                    End If

                Next

            End If

            ' Drops the trailing comma, so "15,16," becomes "15,16" before the string is passed
            ' on.
            If If(CodiceMovimentazione, "").Trim.EndsWith(",") Then CodiceMovimentazione = CodiceMovimentazione.TrimEnd(","c)

            ' When no transit row was created, the conversion is skipped and the header stays
            ' without rows.
            If If(CodiceMovimentazione, "").Trim <> "" Then

                'chiamo la funzione di evasione automatica delle righe in transito
                Dim ErorriEvas As New ArrayList

                ' One call converts all the listed transit rows into rows of the new header,
                ' passing UtilizzaSegnalazioni and PrelieviAutomaticiLotti through; a False result
                ' aborts.
                If Not DaRigheInTransitoARigheDDT(DBdata, DBdataTran, DBNewData, NuovaChiave, CodiceMovimentazione, UtilizzaSegnalazioni, PrelieviAutomaticiLotti, ErorriEvas) Then
                    Throw New Exception("er_DaRigheInTransitoARigheDDT")
                End If

            End If

            ' The numbering configuration for document type DDTTRA is chosen from the sale
            ' reason's type and code. Only the first value of the result is used, and it must hold
            ' at least one entry.
            Dim ConfNumDoc As ArrayList = FunzioniPegasoWeb.recuperaConfNumDocDaCausale(DBdata, DBdataTran, "DDTTRA", FunzioniAnagrafiche.TipoCausale.Vendita, DatiCausale.TipoCausale, DatiCausale.Codice).Values(0)
            If ConfNumDoc.Count <= 0 Then
                Throw New Exception("er_recuperaConfNumDocDaCausale_DDTTRA")
            End If

            ' Moves the note counter to NumeroDDT for the year taken from the first four digits of
            ' DataDDT.
            If Not SettaContatoreNumeroDDTTrasporto(DBdata, DBdataTran, NumeroDDT, DataDDT.ToString.Substring(0, 4), ConfNumDoc) Then
                Throw New Exception("ER_SettaContatoreNumeroDDTTrasporto")
            End If

            ' Relinks the list to the new note: its type becomes picking for a transport note and
            ' its origin becomes NuovaChiave, so the list no longer points to its former origin.
            If Not FunzioniMagazzino.ModificaOrigineChiaveListaMovimentazione(DBdata, DBdataTran, ObjListaPrel.Chiave, FunzioniMagazzino.TipoListaMovimentazione.PrelievoDDTTra, NuovaChiave, FunzioniMagazzino.TipoListaChiaviOrigine.DDTTrasporto) Then
                Throw New Exception("er_ModificaOrigineChiaveListaMovimentazione_" & ObjListaPrel.Chiave)
            End If

            If ParametriListaMagazzinoDefault.AbilitaFunzioniPacking Then

                ' Packaging parameters supply the default pallet and box product codes used when a
                ' pick carries none.
                Dim VariazioniImballi As System.Collections.Generic.Dictionary(Of String, String) = Utility.GetParameters("ImpostazioniPegaso", "Imballi", True)

                ' Maps a collo to its pallet number across all list rows, so a collo cannot appear
                ' on two pallets.
                Dim ListaPallet As New Dictionary(Of String, Integer)
                ' Maps a pallet number to its pallet product code, allowing one code per pallet.
                Dim ListaCodPallet As New Dictionary(Of Integer, String)
                ' Maps a collo to its box product code, allowing one box code per collo.
                Dim ListaCodBox As New Dictionary(Of Integer, String)
                ' Maps a grouping key to a packing row key, so picks with the same product, pallet
                ' number, pallet code and box code share one packing row.
                Dim ListaRigheNewPackingList As New Dictionary(Of String, Integer)
                ' Maps a list-row key to the first note row that handled it.
                Dim ListaRigheListaMovElaborate As New Dictionary(Of Integer, Integer)
                Dim ListaRigheDDTTrasporto As ArrayList
                Dim ArErroriPackingList As ArrayList = Nothing


                ' Note rows are read back after the conversion because they carry the note-row
                ' keys that packing rows point to.
                ListaRigheDDTTrasporto = RecuperaRigheDDTTrasporto(DBdata, DBdataTran, NuovaChiave, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "")
                If ListaRigheDDTTrasporto Is Nothing Then
                    Throw New Exception("er_RecuperaRigheDDTTrasporto_" & NuovaChiave)
                End If

                ' The billing code falls back to the customer itself when no separate billing
                ' customer is set.
                Dim CodFattura As String = If(If(DatiCliente.ClienteFatturazione, "").Trim = "", DatiCliente.Codice, DatiCliente.ClienteFatturazione)

                ' The packing list number is computed for the note date; its counter is set only
                ' at the end, once everything has been inserted.
                Dim NumeroDoc As String = FunzioniPegasoWeb.calcolaNumDoc(DBdata, DBdataTran, "PKLIST", FunzioniAnagrafiche.TipoCausale.Nessuno, "", "", DataDDT, "", 0, "", "", ArErroriPackingList, True, False)
                If If(NumeroDoc, "").Trim = "" Then
                    Throw New Exception("ER_calcolaNumDoc_PKLIST")
                End If

                ' The packing list header is tied to the new note by its key, number and date,
                ' with both customer and billing codes.
                Dim NewChiavePackingList As Integer = FunzioniPackingList.InserisciTestataPackingList(DBdata, DBdataTran, NumeroDoc, DataDDT, 0, "", 0, TipoDDT.DDTTrasporto, NuovaChiave, NumeroDDT, DataDDT, DatiCliente.Codice, CodFattura, _
                    "", 0, 0, 0, 0, 0, 0, True, "", 0)
                If NewChiavePackingList <= 0 Then
                    Throw New Exception("er_InserisciTestataPackingList_DDTTRasporto_ListaMov_" & ObjListaPrel.Chiave)
                End If

                For Each tmpRigaDDT As RigaDDT In ListaRigheDDTTrasporto

                    If Not Prodotti.TryGetValue(tmpRigaDDT.Prodotto, ProdottoTemp) Then
                        ProdottoTemp = FunzioniProdotti.PrelevaProdotto(DBdata, DBdataTran, tmpRigaDDT.Prodotto, False, False)
                        If If(ProdottoTemp.Codice, "").Trim = "" Then
                            Throw New Exception("er_PrelevaProdotto_" & tmpRigaDDT.Prodotto)
                        End If
                        Prodotti.Add(tmpRigaDDT.Prodotto, ProdottoTemp)
                    End If

                    ' A note row is matched to its list row by product code. The indexer throws if
                    ' the product has no entry, and a row key of zero or less is rejected too.
                    Dim RigaListaMovimentazione As FunzioniMagazzino.RigaListaMovimentazione = RigheListaMovimentazione(tmpRigaDDT.Prodotto)
                    If RigaListaMovimentazione.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRigaListaMovimentazione_" & tmpRigaDDT.Prodotto)
                    End If

                    ' The picks of a list row are packed only once, under the first note row that
                    ' refers to it.
                    If ListaRigheListaMovElaborate.ContainsKey(RigaListaMovimentazione.Chiave) Then Continue For
                    ListaRigheListaMovElaborate.Add(RigaListaMovimentazione.Chiave, tmpRigaDDT.Chiave)

                    Dim ACPallet As String = ""
                    Dim ACBox As String = ""
                    Dim PesoLordoTemp As Decimal = 0
                    Dim PesoNettoTemp As Decimal = 0

                    ' Grouped picks of the list row; each one carries a collo, a pallet number,
                    ' pallet and box codes, a weight and a quantity.
                    Dim ListaPrelieviListaMovimentazione As ArrayList = FunzioniMagazzino.RecuperaPrelieviListaMovimentazioneRaggruppate(DBNewData, RigaListaMovimentazione.Chiave, "CHIAVE")
                    If ListaPrelieviListaMovimentazione Is Nothing Then
                        Throw New Exception("er_RecuperaPrelieviListaMovimentazioneRaggruppate_" & RigaListaMovimentazione.Chiave)
                    End If

                    Dim PrelievoListaMovimentazione As FunzioniMagazzino.PrelievoListaMovimentazione
                    For Each tmpObject As Object In ListaPrelieviListaMovimentazione
                        PrelievoListaMovimentazione = CType(tmpObject, FunzioniMagazzino.PrelievoListaMovimentazione)

                        Dim Pallet As New FunzioniProdotti.Prodotto
                        Dim Box As New FunzioniProdotti.Prodotto

                        ' A pallet product is looked up only for picks on a numbered pallet, using
                        ' the pick's own code first and the AUTO_PRODOTTOPALLET default second.
                        ' Otherwise Pallet stays an empty product with no code.
                        If PrelievoListaMovimentazione.NumeroPallet > 0 Then

                            If If(PrelievoListaMovimentazione.CodicePallet, "").Trim <> "" Then
                                If Not Prodotti.TryGetValue(PrelievoListaMovimentazione.CodicePallet, Pallet) Then
                                    Pallet = FunzioniProdotti.PrelevaProdotto(DBNewData, PrelievoListaMovimentazione.CodicePallet, False, False)
                                    If If(Pallet.Codice, "").Trim = "" Then
                                        Throw New Exception("er_PrelevaProdotto_" & PrelievoListaMovimentazione.CodicePallet)
                                    End If
                                    Prodotti.Add(PrelievoListaMovimentazione.CodicePallet, Pallet)
                                End If

                            ElseIf VariazioniImballi.ContainsKey("AUTO_PRODOTTOPALLET") AndAlso If(VariazioniImballi("AUTO_PRODOTTOPALLET"), "").Trim <> "" Then
                                If Not Prodotti.TryGetValue(VariazioniImballi("AUTO_PRODOTTOPALLET"), Pallet) Then
                                    Pallet = FunzioniProdotti.PrelevaProdotto(DBNewData, VariazioniImballi("AUTO_PRODOTTOPALLET"), False, False)
                                    If If(Pallet.Codice, "").Trim = "" Then
                                        Throw New Exception("er_PrelevaProdotto_" & VariazioniImballi("AUTO_PRODOTTOPALLET"))
                                    End If
                                    Prodotti.Add(VariazioniImballi("AUTO_PRODOTTOPALLET"), Pallet)
                                End If
                            End If

                        End If

                        ' The box lookup does not depend on the pallet number: the pick's code is
                        ' used first, then the AUTO_PRODOTTOBOX default, otherwise an empty
                        ' product.
                        If If(PrelievoListaMovimentazione.CodiceBox, "").Trim <> "" Then
                            If Not Prodotti.TryGetValue(PrelievoListaMovimentazione.CodiceBox, Box) Then
                                Box = FunzioniProdotti.PrelevaProdotto(DBNewData, PrelievoListaMovimentazione.CodiceBox, False, False)
                                If If(Box.Codice, "").Trim = "" Then
                                    Throw New Exception("er_PrelevaProdotto_" & PrelievoListaMovimentazione.CodiceBox)
                                End If
                                Prodotti.Add(PrelievoListaMovimentazione.CodiceBox, Box)
                            End If

                        ElseIf VariazioniImballi.ContainsKey("AUTO_PRODOTTOBOX") AndAlso If(VariazioniImballi("AUTO_PRODOTTOBOX"), "").Trim <> "" Then
                            If Not Prodotti.TryGetValue(VariazioniImballi("AUTO_PRODOTTOBOX"), Box) Then
                                Box = FunzioniProdotti.PrelevaProdotto(DBNewData, VariazioniImballi("AUTO_PRODOTTOBOX"), False, False)
                                If If(Box.Codice, "").Trim = "" Then
                                    Throw New Exception("er_PrelevaProdotto_" & VariazioniImballi("AUTO_PRODOTTOBOX"))
                                End If
                                Prodotti.Add(VariazioniImballi("AUTO_PRODOTTOBOX"), Box)
                            End If

                        End If

                        'controllo che dai med arrivano numpallet e coldo coerMeflusso
                        If ListaPallet.ContainsKey(PrelievoListaMovimentazione.NumeroCollo) Then
                            ' A collo already seen on another pallet throws. For example, collo 3
                            ' on pallet 1 followed by collo 3 on pallet 2 aborts the call.
                            If ListaPallet(PrelievoListaMovimentazione.NumeroCollo) <> PrelievoListaMovimentazione.NumeroPallet Then
                                Throw New Exception("er_collo_in_piu_pallet_" & PrelievoListaMovimentazione.Chiave)
                            End If
                        Else
                            ListaPallet.Add(PrelievoListaMovimentazione.NumeroCollo, PrelievoListaMovimentazione.NumeroPallet)
                        End If

                        'controllo che dai med arrivano codice pallet coerente con n° pallet
                        If ListaCodPallet.ContainsKey(PrelievoListaMovimentazione.NumeroPallet) Then
                            ' Pallet codes are compared trimmed, and a pick with no pallet product
                            ' records an empty code. A later pick on the same pallet that does
                            ' carry a code therefore conflicts and throws.
                            If ListaCodPallet.Item(PrelievoListaMovimentazione.NumeroPallet) <> If(Pallet.Codice, "").Trim Then
                                Throw New Exception("er_diff_cod_pallet_" & PrelievoListaMovimentazione.Chiave)
                            End If
                        Else
                            ListaCodPallet.Add(PrelievoListaMovimentazione.NumeroPallet, If(Pallet.Codice, "").Trim)
                        End If

                        'STESSA COSA X BOX
                        If ListaCodBox.ContainsKey(PrelievoListaMovimentazione.NumeroCollo) Then
                            ' Each collo must keep the box code recorded for it the first time it
                            ' was seen.
                            If ListaCodBox.Item(PrelievoListaMovimentazione.NumeroCollo) <> Box.Codice Then
                                Throw New Exception("er_diff_cod_box_" & PrelievoListaMovimentazione.Chiave)
                            End If
                        Else
                            ListaCodBox.Add(PrelievoListaMovimentazione.NumeroCollo, Box.Codice)
                        End If

                        'cerco di raggrupare per prodotto, dimensioni ecc
                        Dim ChiaveRigaPackingList As Integer = 0
                        'chiave: codice prodotto, numero pallet, cod pallet , cod box
                        If Not ListaRigheNewPackingList.TryGetValue(tmpRigaDDT.Prodotto & "-" & PrelievoListaMovimentazione.NumeroPallet & "-" & Pallet.Codice & "-" & Box.Codice, ChiaveRigaPackingList) Then

                            ' A new packing row is inserted only for an unseen grouping key such
                            ' as "A-1-PAL-BOX". Its quantity is the whole completed quantity of
                            ' the list row, and its box and pallet dimensions and volumes come
                            ' from those products.
                            ChiaveRigaPackingList = FunzioniPackingList.InserisciRigaPackingList(DBdata, DBdataTran, _
                             NewChiavePackingList, 0, 0, TipoDDT.DDTTrasporto, tmpRigaDDT.ChiaveDDT, tmpRigaDDT.Chiave, _
                             ProdottoTemp.Codice, TipoRigaCicloAttivo.Bloccato, RigaListaMovimentazione.QuantitaCompletata, PrelievoListaMovimentazione.NumeroPallet, PrelievoListaMovimentazione.NumeroPallet, Pallet.Codice, 0, "", Box.Codice, _
                             0, 0, 0, 0, ProdottoTemp.UnitaMisuraPeso, 0, 0, _
                             Box.DimensioniLun, Box.DimensioniLar, Box.DimensioniAlt, Box.Dimensioni, Box.Volume, _
                             Pallet.DimensioniLun, Pallet.DimensioniLar, Pallet.DimensioniAlt, Pallet.Dimensioni, Pallet.Volume, _
                             False, ProdottoTemp.Descrizione, Pallet.Peso, 0 _
                             )
                            If ChiaveRigaPackingList <= 0 Then
                                Throw New Exception("er_InserisciRigaPackingList_DDTTRasporto_RigaListaMov_" & RigaListaMovimentazione.Chiave)
                            End If

                            ' The key is stored after the insert, so later picks in the same group
                            ' attach their details to this packing row.
                            ListaRigheNewPackingList.Add(tmpRigaDDT.Prodotto & "-" & PrelievoListaMovimentazione.NumeroPallet & "-" & Pallet.Codice & "-" & Box.Codice, ChiaveRigaPackingList)
                        End If

                        ' With UtilizzaPeso, the recorded pick weight serves as both net and gross
                        ' weight. Otherwise product weights are multiplied by the quantity: 0.5
                        ' net and 0.6 gross per unit times 10 gives 5 and 6.
                        If ParametriListaMagazzinoDefault.UtilizzaPeso Then
                            PesoNettoTemp = PrelievoListaMovimentazione.Peso
                            PesoLordoTemp = PrelievoListaMovimentazione.Peso
                        Else
                            PesoNettoTemp = CType(ProdottoTemp.Peso * PrelievoListaMovimentazione.Quantita, Decimal)
                            PesoLordoTemp = CType(ProdottoTemp.PesoLordo * PrelievoListaMovimentazione.Quantita, Decimal)
                        End If

                        ' Each pick becomes one detail of its packing row, with its collo,
                        ' quantity and the weights just computed.
                        Dim RigaNewPackingRigaDett As Integer = FunzioniPackingList.InserisciDettaglioRigaPackingList(DBdata, DBdataTran, ChiaveRigaPackingList, NewChiavePackingList, _
                        ProdottoTemp.Codice, _
                        "", _
                        PrelievoListaMovimentazione.NumeroCollo, PrelievoListaMovimentazione.Quantita, _
                        ACBox, _
                        PesoNettoTemp, PesoLordoTemp, _
                        True, False _
                    )
                        If RigaNewPackingRigaDett <= 0 Then
                            Throw New Exception("er_InserisciDettaglioRigaPackingList_" & PrelievoListaMovimentazione.Chiave)
                        End If

                    Next

                Next
                ' Called once, after every packing row and detail has been inserted.
                If Not FunzioniPackingList.AggiornaTestataPackingList(DBdata, DBdataTran, NewChiavePackingList) Then
                    Throw New Exception("er_AggiornaTestataPackingList")
                End If

                ' Sets the packing list counter to NumeroDoc for the year read from the first four
                ' digits of DataDDT.
                If Not FunzioniPackingList.SettaContatoreNumeroPackingList(DBdata, DBdataTran, NumeroDoc, DataDDT.ToString.Substring(0, 4), ArErroriPackingList) Then
                    Throw New Exception("ER_SettaContatoreNumeroPackingList")
                End If

            End If


            ' Closed here on success; on the exception path the Finally block closes it instead.
            DBNewData.Close()

            Return NuovaChiave

        Catch ex As Exception
            ' The error is logged with the current user and -1 is returned; the caller's
            ' transaction is left untouched.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBNewData.State <> ConnectionState.Closed Then DBNewData.Close()
        End Try

    End Function

End Class
