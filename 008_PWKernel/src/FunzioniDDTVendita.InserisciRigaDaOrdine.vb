' Creates a sales delivery-note (DDT) row from a sales order row. It also provides a wrapper that
' inserts a DDT row inside its own connection and transaction. The order-based function loads the
' DDT header, the order row and the order header, and stops on any missing record. It then
' branches on the row type. Product rows get a weight and a sales-UM quantity and are inserted;
' then either the order row's packaging is copied or the row's packaging is recalculated. Comment
' and descriptive rows are inserted with zero weight. Notes flagged for the DDT are copied last.
' Both functions log errors and return a sentinel instead of throwing. Only the wrapper commits;
' the order-based function leaves its transaction to the caller.
Imports Siberix.ReportWriter
Imports System.Data.Odbc
Partial Public Class FunzioniDDTVendita
#Region "DDT Vendita - Generazione da Documento"

#Region "DDT Vendita - Generazione da Ordine"
    ''' <summary>
    ''' Inserisce una riga in DDT da riga ordine senza controlli sulla progressione
    ''' </summary>
    ''' <param name="dbDataRead"></param>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ChiaveDDT"></param>
    ''' <param name="ChiaveRigaOrdine"></param>
    ''' <param name="Quantita"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InserisciRigaDDTVenditaDaOrdine(ByRef dbDataRead As System.Data.Odbc.OdbcConnection, ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveDDT As Int32, ByVal ChiaveRigaOrdine As Integer, ByVal Quantita As Decimal, ByVal ComportamentoKitElos As Boolean, ByVal MemorizzaDistintaElos As Boolean, ByVal RicalcolaAutoPesiColli As Boolean, ByVal PrelieviAutomaticiLotti As Boolean) As Int32
        ' Every failure, including the "er_" marker exceptions thrown below, ends in the Catch and
        ' returns -1. Nothing is rolled back here, so the caller owning DBdataTran must roll back.
        Try
            'Recupero dati di testata DDT
            Dim objTestataDDT As TestataDDTVendita
            ' The header is read through the transactional connection, not dbDataRead, so it sees
            ' changes already made in this transaction.
            objTestataDDT = RecuperaTestataDDTVendita(DBdata, DBdataTran, ChiaveDDT)
            ' A key of zero or less is how a missing header is reported.
            If objTestataDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita")

            'Recupero riga ordine
            Dim ObjFunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)
            ' The row's ListaNote, loaded here, is what the note loop at the end copies onto the
            ' new DDT row.
            Dim ObjRigaOrdine As FunzioniOrdiniVendita.RigaOrdine = ObjFunzioniOrdiniVendita.RecuperaRigaOrdineVendita(DBdata, DBdataTran, ChiaveRigaOrdine, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If ObjRigaOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVendita")

            'Recupero l'ordine
            Dim objTestataOrdine As FunzioniOrdiniVendita.TestataOrdineVendita = ObjFunzioniOrdiniVendita.RecuperaTestataOrdineVendita(DBdata, DBdataTran, ObjRigaOrdine.ChiaveOrdine)
            ' A missing order header aborts the insertion before anything is written.
            If objTestataOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineVendita")

            'Se la riga è un prodotto e c'è la distinta imballi recupero una serie di informazioni
            Dim ObjProdotto As New FunzioniProdotti(Login)
            Dim DatiProdotto As FunzioniProdotti.Prodotto = Nothing
            ' ChiaveRigaDDT stays 0 for a row type that matches neither branch below. The function
            ' then returns 0, and the note loop skips every note.
            Dim ChiaveRigaDDT As Integer = 0
            If ObjRigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.prodotto Then
                ' Product master data is read on the separate read connection, outside the
                ' transaction.
                DatiProdotto = ObjProdotto.PrelevaProdotto(dbDataRead, ObjRigaOrdine.Prodotto, False, False)
                ' A blank or Nothing product code is treated as product not found.
                If If(DatiProdotto.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")

                'Recupero il peso del prodotto nell'U.M. del Ddt
                Dim Peso As Decimal = Utility.ConversionePesoProdotti(dbDataRead, DatiProdotto.UnitaMisuraPeso, DatiProdotto.Peso)
                ' The conversion reports failure with -1. Otherwise net weight is quantity times
                ' unit weight: for example, 3 units at 2.5 give 7.5.
                If Peso = -1 Then Throw New Exception("er_ ConversionePesoProdotti")

                'Calcolo il peso 
                Dim PesoProdotto As Decimal = Quantita * Peso

                ' QtaVendita defaults to the shipped quantity. With the sales-UM parameter on, it
                ' is scaled by the UM factor: 10 units with factor 12 give 120.
                Dim QtaVendita As Decimal = Quantita
                ' The parameter must exist, be non-blank and parse as a Boolean. Text that
                ' Boolean.Parse rejects throws, which lands in the Catch and returns -1.
                If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim() <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) AndAlso ObjRigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.prodotto Then
                    Dim ObjUMProdotto As FunzioniProdotti.UMProdotto = ObjProdotto.RecuperaUMProdottoDaProdUM(ObjRigaOrdine.Prodotto, ObjRigaOrdine.UMVendita, True, 0)
                    ' A missing conversion for the product and sales UM aborts. The message
                    ' carries both codes so the failing pair can be identified.
                    If If(ObjUMProdotto.UM, "").Trim = "" Then Throw New Exception("er_RecuperaUMProdottoDaProdUM_" & ObjRigaOrdine.Prodotto & "_" & ObjRigaOrdine.UMVendita)

                    QtaVendita = QtaVendita * ObjUMProdotto.Valore
                End If
                ' PesoLordo stays 0 and goes in the Colli position of the call below; the computed
                ' net weight goes in the Peso position.
                Dim PesoLordo As Integer = 0
                ' Positions follow the wrapper's parameter list. Quantita is the requested
                ' quantity, not the order row's. The empty Nota is followed by True for
                ' RiportaNotaSuFattura, AggiornaTestataDDT,
                ' AggiornaAvanzamentoTestataOrdineVendita, aggFlagStampato and CalcolaNote. False
                ' goes to InserisciImballoProdotto and Nothing to ArrayPrelieviDaLotto.
                ChiaveRigaDDT = InserisciRigaDDTVendita(dbDataRead, DBdata, DBdataTran,
                                     ChiaveDDT, objTestataDDT.NumeroDDT, objTestataDDT.DataDDT,
                                     ObjRigaOrdine.Chiave,
                                     ObjRigaOrdine.ChiaveOrdine, objTestataDDT.Causale,
                                     ObjRigaOrdine.Magazzino,
                                     objTestataDDT.IntestatarioOriginale, objTestataDDT.ClienteFatturazione, objTestataDDT.Valuta,
                                     ObjRigaOrdine.DataConsegnaRichiesta,
                                     ObjRigaOrdine.TipoProdotto, ObjRigaOrdine.TipoRiga,
                                     ObjRigaOrdine.Prodotto, ObjRigaOrdine.UnitaMisura, Quantita,
                                     ObjRigaOrdine.Prezzo, ObjRigaOrdine.Sconto1, ObjRigaOrdine.Sconto2,
                                     ObjRigaOrdine.Sconto3, ObjRigaOrdine.Sconto4,
                                     ObjRigaOrdine.Sconto5, ObjRigaOrdine.Sconto6,
                                     ObjRigaOrdine.Sconto7, ObjRigaOrdine.Sconto8, ObjRigaOrdine.Sconto9, ObjRigaOrdine.ScontoNC, ObjRigaOrdine.Riferimenti,
                                     ObjRigaOrdine.DataRiferimenti, ObjRigaOrdine.CodiceIva,
                                     PesoProdotto, PesoLordo,
                                     ObjRigaOrdine.Capozona, ObjRigaOrdine.ProvvigioneCapozona, ObjRigaOrdine.Agente,
                                     ObjRigaOrdine.ProvvigioneAgente,
                                     ObjRigaOrdine.Negozio, ObjRigaOrdine.ProvvigioneNegozio, "",
                                     True, ObjRigaOrdine.Promozione, ObjRigaOrdine.DistintaBase, ObjRigaOrdine.Coupon,
                                     ObjRigaOrdine.Omaggio, True, True,
                                     ComportamentoKitElos,
                                     MemorizzaDistintaElos, False,
                                     Nothing, RicalcolaAutoPesiColli, ObjRigaOrdine.DescrizioneProdotto,
                                     ObjRigaOrdine.Consorzio, ObjRigaOrdine.Associazione, ObjRigaOrdine.AreaManager, True,
                                     PrelieviAutomaticiLotti, ObjRigaOrdine.KKit, ObjRigaOrdine.MegaCons, ObjRigaOrdine.Commessa, ObjRigaOrdine.UMVendita, QtaVendita, ObjRigaOrdine.PrezzoVendita, True)
                ' A non-positive key means the row was not created, so packaging and notes are
                ' never attempted.
                If ChiaveRigaDDT <= 0 Then Throw New Exception("er_InserisciRigaDDT")

                'Inserimento imballi di riga
                Dim gestioneImballiTRAD As Boolean = True
                ' Order packaging is copied only on a full shipment whose package assignments add
                ' up to it. In every other case gestioneImballiTRAD stays True and the packaging
                ' is recalculated below.
                If ObjRigaOrdine.Chiave > 0 Then
                    ' The whole order row quantity must ship at once. Ordering 10 and shipping 10
                    ' copies; shipping 6 falls through to recalculation.
                    If ObjRigaOrdine.Quantita = Quantita Then
                        Dim QuantitaAssegnataComponenti As Decimal = 0
                        ' The packaging is read inside the transaction. The same list is walked
                        ' twice: first to total, then to copy.
                        Dim ListaImballi As ArrayList = ObjFunzioniOrdiniVendita.RecuperaImballiRigaOrdine(DBdata, DBdataTran, ObjRigaOrdine.Chiave)
                        For Each Imb As FunzioniOrdiniVendita.ImballoRigaOrdine In ListaImballi
                            ' Only entries without a component code count toward the assigned
                            ' total; component entries are skipped.
                            If If(Imb.CodiceComponente, "").Trim = "" Then
                                QuantitaAssegnataComponenti += Imb.QuantitaAssegnata
                            End If
                        Next

                        ' For example, blank-code entries assigning 6 and 4 total 10, which
                        ' matches a shipment of 10. Any other total copies nothing.
                        If QuantitaAssegnataComponenti = Quantita Then
                            Dim ChiaveImballoPrev As Integer = 0
                            ' ChiaveImballoNew starts at 1. It keeps that value when the MAX query
                            ' returns nothing, as on an empty table.
                            Dim ChiaveImballoNew As Integer = 1

                            For Each Imb As FunzioniOrdiniVendita.ImballoRigaOrdine In ListaImballi
                                ' A new key is drawn only when the order's package key changes
                                ' from the previous entry. Consecutive entries sharing
                                ' ChiaveImballo get the same DDT key; keys 5,5,7 draw twice. A key
                                ' that reappears non-consecutively draws again.
                                If ChiaveImballoPrev <> Imb.ChiaveImballo Then
                                    Dim SqlChiaveT As String = "SELECT MAX(CHIAVEIMBALLO) FROM dt_ddtven_rows_imb"
                                    Dim commandChiaveT = New OdbcCommand(SqlChiaveT, DBdata, DBdataTran)
                                    ' Concatenating with "" turns a null result into an empty
                                    ' string, so the Trim check below does not fail.
                                    Dim ritornoT As String = commandChiaveT.ExecuteScalar() & ""
                                    If ritornoT.Trim <> "" Then
                                        ChiaveImballoNew = Integer.Parse(ritornoT) + 1
                                    End If
                                End If

                                ' Each order packaging entry becomes one DDT packaging row under
                                ' ChiaveImballoNew. It carries the group, component, counts,
                                ' capacity, assigned quantity, unloading and rounding data, plus
                                ' the DDT header fields.
                                Dim ChiaveRigaImbDDT As Integer = InserisciImballoRigaDDT(dbDataRead, DBdata, DBdataTran, ChiaveRigaDDT, objTestataDDT.Chiave, ChiaveImballoNew, Imb.CodiceGruppoImballi, Imb.CodiceComponente, Imb.QuantitaImballi, Imb.CapacitaImballo, Imb.QuantitaAssegnata, Imb.ScaricoComponente, Imb.MultiploArrotondamento, Imb.TipoComponente, objTestataDDT.NumeroDDT, objTestataDDT.DataDDT, objTestataDDT.IntestatarioOriginale)
                                ' One failed packaging insert aborts the whole row; the packaging
                                ' already written stays in the caller's transaction.
                                If ChiaveRigaImbDDT <= 0 Then Throw New Exception("er_InserisciImballoRigaDDT")

                                ' Once any entry has been copied, the recalculation below is
                                ' skipped.
                                gestioneImballiTRAD = False

                                ' Remembers the order-side key so the next entry can tell whether
                                ' it starts a new package.
                                ChiaveImballoPrev = Imb.ChiaveImballo
                            Next

                            ' The package count of the DDT row is updated only after all copied
                            ' packaging exists; a failure aborts with -1.
                            If Not AggiornaColliRigaDDTVendita(DBdata, DBdataTran, ChiaveRigaDDT) Then Throw New Exception("er_AggiornaColliRigaDDTVendita")
                        End If
                    End If
                End If

                If gestioneImballiTRAD Then
                    ' Used when nothing was copied: partial quantity, no packaging on the order,
                    ' or assigned quantity not matching. The header is updated here, after the row's
                    ' packages exist.
                    If Not RicalcolaGruppoImballiRigaDDT(dbDataRead, DBdata, DBdataTran, ChiaveRigaDDT, True, True) Then Throw New Exception("er_RicalcolaGruppoImballiRigaDDT")
                End If
            ElseIf ObjRigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.riga_commento OrElse ObjRigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.riga_descrittiva Then
                ' Comment and descriptive rows pass weight 0 and kitMaster (1) in the Colli
                ' position. No weight or UM conversion is computed.
                Dim kitMaster As Integer = 1
                ' Unlike the product branch, the sales quantity comes straight from the order
                ' row's QuantitaVendita, not from the shipped Quantita.
                ChiaveRigaDDT = InserisciRigaDDTVendita(dbDataRead, DBdata, DBdataTran,
                                    ChiaveDDT, objTestataDDT.NumeroDDT, objTestataDDT.DataDDT,
                                    ObjRigaOrdine.Chiave,
                                    ObjRigaOrdine.ChiaveOrdine, objTestataDDT.Causale,
                                    ObjRigaOrdine.Magazzino,
                                    objTestataDDT.IntestatarioOriginale, objTestataDDT.ClienteFatturazione, objTestataDDT.Valuta,
                                    ObjRigaOrdine.DataConsegnaRichiesta,
                                    ObjRigaOrdine.TipoProdotto, ObjRigaOrdine.TipoRiga,
                                    ObjRigaOrdine.Prodotto, ObjRigaOrdine.UnitaMisura, Quantita,
                                    ObjRigaOrdine.Prezzo, ObjRigaOrdine.Sconto1, ObjRigaOrdine.Sconto2,
                                    ObjRigaOrdine.Sconto3, ObjRigaOrdine.Sconto4,
                                    ObjRigaOrdine.Sconto5, ObjRigaOrdine.Sconto6,
                                    ObjRigaOrdine.Sconto7, ObjRigaOrdine.Sconto8, ObjRigaOrdine.Sconto9, ObjRigaOrdine.ScontoNC, ObjRigaOrdine.Riferimenti,
                                    ObjRigaOrdine.DataRiferimenti, ObjRigaOrdine.CodiceIva,
                                    0, kitMaster,
                                    ObjRigaOrdine.Capozona, ObjRigaOrdine.ProvvigioneCapozona, ObjRigaOrdine.Agente,
                                    ObjRigaOrdine.ProvvigioneAgente,
                                    ObjRigaOrdine.Negozio, ObjRigaOrdine.ProvvigioneNegozio, "",
                                    True, ObjRigaOrdine.Promozione, ObjRigaOrdine.DistintaBase, ObjRigaOrdine.Coupon,
                                    ObjRigaOrdine.Omaggio, True, True,
                                    ComportamentoKitElos,
                                    MemorizzaDistintaElos, False,
                                    Nothing, RicalcolaAutoPesiColli, ObjRigaOrdine.DescrizioneProdotto,
                                    ObjRigaOrdine.Consorzio, ObjRigaOrdine.Associazione, ObjRigaOrdine.AreaManager, True,
                                    PrelieviAutomaticiLotti, ObjRigaOrdine.KKit, ObjRigaOrdine.MegaCons, ObjRigaOrdine.Commessa, ObjRigaOrdine.UMVendita, ObjRigaOrdine.QuantitaVendita, ObjRigaOrdine.PrezzoVendita, True)
                ' A non-positive key aborts before notes are copied.
                If ChiaveRigaDDT <= 0 Then Throw New Exception("er_InserisciRigaDDT")
            End If
            'Inserimento note di riga su riga DDT
            For Each Nota As FunzioniCommenti.Nota In ObjRigaOrdine.ListaNote
                ' A note is copied only when a row exists, its type is user or reference, and its
                ' RIPORTASUDDT flag is true. The flags are stored as codes and compared or tested
                ' directly.
                If ChiaveRigaDDT > 0 AndAlso ((Nota.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Utente OrElse Nota.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Referenza) AndAlso Nota.CampiCodice("RIPORTASUDDT")) Then
                    ' The note's type and both carry-over flags are passed through unchanged. One
                    ' failed note aborts the whole insertion.
                    If Not InserisciNotaRigaDDT(DBdata, DBdataTran, ChiaveRigaDDT, objTestataDDT.Chiave, Nota.Nota, Nota.CampiCodice("TIPONOTA"), Nota.CampiCodice("RIPORTASUDDT"), Nota.CampiCodice("RIPORTASUFATTURA")) Then Throw New Exception("er_InserisciNotaRigaDDT")
                End If
            Next

            ' This is a positive key on success, or 0 when the row type matched neither branch.
            Return ChiaveRigaDDT
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' -1 marks failure to callers, who must still roll back their own transaction.
            Return -1
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Inserisce una riga di DDT aprendo e chiudendo la connessione al db e con la gestione della progressione
    ''' </summary>
    ''' <param name="ChiaveDDT"></param>
    ''' <param name="NumeroDDT"></param>
    ''' <param name="DataDDT"></param>
    ''' <param name="ChiaveRigaOrdine"></param>
    ''' <param name="ChiaveOrdine"></param>
    ''' <param name="CausaleVendita"></param>
    ''' <param name="Magazzino"></param>
    ''' <param name="Intestatario"></param>
    ''' <param name="ClienteFatturazione"></param>
    ''' <param name="Valuta"></param>
    ''' <param name="DataConsegnaRichiesta"></param>
    ''' <param name="TipoProdotto"></param>
    ''' <param name="TipoRiga"></param>
    ''' <param name="Prodotto"></param>
    ''' <param name="UnitaMisura"></param>
    ''' <param name="Quantita"></param>
    ''' <param name="Prezzo"></param>
    ''' <param name="Sconto1"></param>
    ''' <param name="Sconto2"></param>
    ''' <param name="Sconto3"></param>
    ''' <param name="Sconto4"></param>
    ''' <param name="Sconto5"></param>
    ''' <param name="Sconto6"></param>
    ''' <param name="Sconto7"></param>
    ''' <param name="Sconto8"></param>
    ''' <param name="Sconto9"></param>
    ''' <param name="ScontoNC"></param>
    ''' <param name="Riferimenti"></param>
    ''' <param name="DataRiferimenti"></param>
    ''' <param name="CodiceIva"></param>
    ''' <param name="Peso"></param>
    ''' <param name="Colli"></param>
    ''' <param name="Capozona"></param>
    ''' <param name="ProvvigioneCapozona"></param>
    ''' <param name="Agente"></param>
    ''' <param name="ProvvigioneAgente"></param>
    ''' <param name="Negozio"></param>
    ''' <param name="ProvvigioneNegozio"></param>
    ''' <param name="Nota"></param>
    ''' <param name="RiportaNotaSuFattura"></param>
    ''' <param name="Promozione"></param>
    ''' <param name="DistintaBase"></param>
    ''' <param name="Coupon"></param>
    ''' <param name="Omaggio"></param>
    ''' <param name="AggiornaTestataDDT"></param>
    ''' <param name="AggiornaAvanzamentoTestataOrdineVendita"></param>
    ''' <param name="ComportamentoKitElos"></param>
    ''' <param name="MemorizzaDistintaElos"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InserisciRigaDDTVendita(ByVal ChiaveDDT As Int32, ByVal NumeroDDT As String, ByVal DataDDT As Int32, ByVal ChiaveRigaOrdine As Integer, ByVal ChiaveOrdine As Integer, ByVal CausaleVendita As String, ByVal Magazzino As String, ByVal Intestatario As String, ByVal ClienteFatturazione As String, ByVal Valuta As String, ByVal DataConsegnaRichiesta As Int32, ByVal TipoProdotto As String, ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, ByVal Prodotto As String, ByVal UnitaMisura As String, ByVal Quantita As Decimal, ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal, ByVal Riferimenti As String, ByVal DataRiferimenti As Int32, ByVal CodiceIva As String,
                                       ByVal Peso As Decimal, ByVal Colli As Decimal, ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal, ByVal Agente As String, ByVal ProvvigioneAgente As Decimal, ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal, ByVal Nota As String, ByVal RiportaNotaSuFattura As Boolean, ByVal Promozione As Int32, ByVal DistintaBase As String, ByVal Coupon As Integer, ByVal Omaggio As Boolean, ByVal AggiornaTestataDDT As Boolean, ByVal AggiornaAvanzamentoTestataOrdineVendita As Boolean, ByVal ComportamentoKitElos As Boolean, ByVal MemorizzaDistintaElos As Boolean, ByVal InserisciImballoProdotto As Boolean, ByVal ArrayPrelieviDaLotto As ArrayList, ByVal RicalcolaAutoPesiColli As Boolean, ByVal DescProdotto As String, ByVal Consorzio As String, ByVal Associazione As String, ByVal AreaManager As String, ByVal aggFlagStampato As Boolean _
                                       , ByVal PrelieviAutomaticiLotti As Boolean, ByVal kkit As Integer, ByVal MegaCons As String, ByVal Commessa As String, ByVal UMVendita As String, ByVal QuantitaVendita As Decimal, ByVal PrezzoVendita As Decimal, ByVal CalcolaNote As Boolean) As Int32
        ' Two connections to the same company database are used: DBDDT carries the transaction for
        ' writes, and DBDdataRead serves reads outside it.
        Dim DBDDT As OdbcConnection = New OdbcConnection()
        Dim ObjTransazioneDBDDT As OdbcTransaction = Nothing
        Dim DBDdataRead As OdbcConnection = New OdbcConnection()

        Try
            DBDDT.ConnectionString = Login.DBAziendaString
            ' If Open fails, ObjTransazioneDBDDT stays Nothing, so the Catch skips the rollback.
            DBDDT.Open()

            'Apri transazione
            ObjTransazioneDBDDT = DBDDT.BeginTransaction()

            DBDdataRead.ConnectionString = Login.DBAziendaString
            ' The read connection is opened only after the transaction exists, so a failure here
            ' is rolled back.
            DBDdataRead.Open()

            ' Delegates to the overload that takes connections, passing every argument in the same
            ' order.
            Dim ChiaveRigaDDT As Int32 = InserisciRigaDDTVendita(DBDdataRead, DBDDT, ObjTransazioneDBDDT, ChiaveDDT, NumeroDDT, DataDDT, ChiaveRigaOrdine, ChiaveOrdine, CausaleVendita, Magazzino, Intestatario, ClienteFatturazione, Valuta, DataConsegnaRichiesta, TipoProdotto, TipoRiga, Prodotto, UnitaMisura, Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, Riferimenti, DataRiferimenti, CodiceIva,
                                                                        Peso, Colli, Capozona, ProvvigioneCapozona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio, Nota, RiportaNotaSuFattura, Promozione, DistintaBase, Coupon, Omaggio, AggiornaTestataDDT, AggiornaAvanzamentoTestataOrdineVendita, ComportamentoKitElos, MemorizzaDistintaElos, InserisciImballoProdotto, ArrayPrelieviDaLotto, RicalcolaAutoPesiColli, DescProdotto, Consorzio, Associazione, AreaManager, aggFlagStampato, PrelieviAutomaticiLotti, kkit, MegaCons, Commessa, UMVendita, QuantitaVendita, PrezzoVendita, CalcolaNote)
            ' A non-positive result from the overload is turned into an exception, so the
            ' transaction is rolled back.
            If ChiaveRigaDDT <= 0 Then Throw New Exception("er_InserisciRigaDDTVendita")

            ' Commit happens only after the row and its dependent work succeeded, making the
            ' insertion all-or-nothing.
            ObjTransazioneDBDDT.Commit()

            DBDDT.Close()
            DBDdataRead.Close()

            Return ChiaveRigaDDT
        Catch ex As Exception
            ' Rolls back everything the overload wrote on DBDDT in this call.
            If ObjTransazioneDBDDT IsNot Nothing Then ObjTransazioneDBDDT.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            ' This wrapper returns 0 on failure, while the order-based function returns -1, so
            ' callers should treat any value of zero or less as failure.
            Return 0
        Finally
            ' Finally closes whichever connection is still open after an early failure; after
            ' success both are already closed.
            If DBDDT.State <> ConnectionState.Closed Then DBDDT.Close()
            If DBDdataRead.State <> ConnectionState.Closed Then DBDdataRead.Close()
        End Try
    End Function

#End Region
End Class
