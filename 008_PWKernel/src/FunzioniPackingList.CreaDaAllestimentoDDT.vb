' Builds a packing list from a sales preparation (allestimento) inside a caller's ODBC
' transaction, and offers a wrapper that runs the DDT-based creation in a transaction of its own.
' The preparation path reads the header, rows, packages and notes through a separate auxiliary
' connection. Every insert and counter update goes through the caller's connection and
' transaction. It numbers the document, writes the header and advances the counter, then walks the
' preparation rows, giving packed product rows running case numbers and net and gross weights.
' Those come from the packages assigned to the row or, failing that, from the product's packaging
' group. Notes flagged for the packing list are then copied from the preparation and from each
' linked sales order, the header is refreshed last, and both entry points log any failure and
' return -1 in place of a key.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniPackingList

#Region "Gestione Packing List"

    ''' <summary>
    ''' Returns the key of the new packing list header, or -1 after logging when any step fails. It
    ''' never commits or rolls back, so writes made through DBdata and DBdataTran stay pending until
    ''' the caller decides.
    ''' </summary>
    Public Function CreaPackingListDaAllestimento(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                  ByVal ChiaveAllestimento As Integer) As Integer

        ' Lookups use this second connection, opened on the company database and closed in Finally
        ' on every path, rather than the caller's connection and transaction.
        Dim DBAux As New Odbc.OdbcConnection
        Dim Errore As String
        Dim Listino As String = ""
        Dim RigheSconto As ArrayList
        Dim NoteAllestimento As ArrayList
        Dim NoteComponentiGruppoImballi As ArrayList
        Dim ListaChiaviOrdine As String = ""
        Dim DataUltimaModificaProdotto As Integer = 0
        Dim Chiave As Integer

        Try

            DBAux.ConnectionString = Login.DBAziendaString
            DBAux.Open()

            'Recupero dati per effettuare calcoli vari
            Dim FunzioniAllVen As New FunzioniAllestimentiVendita(Login)
            Dim FunzioniOV As New FunzioniOrdiniVendita(Login)

            ' A header key of zero or less means the preparation was not found; the exception
            ' sends control to the Catch, which returns -1.
            Dim TestataAllestimento As FunzioniAllestimentiVendita.TestataAllestimentoVendita = FunzioniAllVen.RecuperaTestataAllestimentoVendita(DBAux, ChiaveAllestimento)
            If TestataAllestimento.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataAllestimentoVendita")
            ' The packing list takes the preparation date as its own, and the same integer later
            ' yields the counter year.
            Dim DataPackingList As Integer = TestataAllestimento.DataAllestimento
            Dim NumeroPackingList As String
            Dim NumeroPackingListDaUtilizzare As ArrayList = Nothing
            Dim ObbligoMagazzino As Boolean = True
            Dim ObbligoCaricoScarico As Boolean = False
            Dim Obbligofatture As Boolean = False
            'Calcolo numero

            'Calcolo il numero del documento approfittando anche per recuperare il contatore da settare alla fine 
            Dim F As New FunzioniPegasoWeb(Login)

            ' The number is computed for the "PKLIST" document type and the packing list date.
            ' NumeroPackingListDaUtilizzare, still Nothing here, is the same variable later handed
            ' to SettaContatoreNumeroPackingList.
            NumeroPackingList = F.calcolaNumDoc(DBdata, DBdataTran, "PKLIST", FunzioniAnagrafiche.TipoCausale.Nessuno, "", "", DataPackingList, _
                                                  "", 0, "", "", NumeroPackingListDaUtilizzare, True, Obbligofatture)
            ' Appending "" makes a Nothing result compare as empty, so a missing number aborts
            ' before any header is written.
            If (NumeroPackingList & "").Trim = "" Then Throw New Exception("ER_calcolaNumDoc_PKLIST")

            'Inserisco testata
            Chiave = InserisciTestataPackingList(DBdata, DBdataTran, NumeroPackingList, DataPackingList, ChiaveAllestimento, _
                                                 TestataAllestimento.NumeroAllestimento, TestataAllestimento.DataAllestimento, _
                                                 TipoDDT.Nessuno, 0, "", 0, TestataAllestimento.Intestatario, TestataAllestimento.ClienteFatturazione, _
                                                 TestataAllestimento.IndirizzoAlternativo)
            ' The header just inserted copies the preparation's number, date, holder, billing
            ' customer and alternative address; no DDT is linked, hence TipoDDT.Nessuno and the
            ' zero and empty DDT arguments.
            If Chiave <= 0 Then Throw New Exception("er_InserisciTestataPackingList")

            'eventuale inserimento note di testata
            If Not InserisciNoteTestataDaElemento(DBdata, DBdataTran, Chiave, TestataAllestimento.Intestatario, , CStr(ChiaveAllestimento)) Then _
            Throw New Exception("er_InserisciNoteTestataDaElemento_" & TestataAllestimento.Intestatario)

            'Setto il nuovo contatore
            Dim AnnoDoc As Integer = DataPackingList.ToString.Substring(0, 4)
            ' The year is the first four characters of the date integer, so DataPackingList must
            ' begin with a four-digit year. The counter is advanced only after the header and its
            ' notes were written, so an earlier failure leaves it untouched.
            If Not SettaContatoreNumeroPackingList(DBdata, DBdataTran, NumeroPackingList, AnnoDoc, NumeroPackingListDaUtilizzare) Then Throw New Exception("ER_SettaContatoreNumeroPackingList")

            'Inserimento righe
            Dim CodiceModalita As String = ""
            ' Both counters run across all rows: NumeroColli is the last case number used so far
            ' and NumeroCassa the first case of the latest packed row. Rows that take no cases are
            ' written with whatever values these hold at that moment.
            Dim NumeroCassa As Integer = 0
            Dim NumeroColli As Integer = 0

            Dim FunzioniProdotto As New FunzioniProdotti(Login)
            ' Rows are handled in the order returned, and case numbers depend on that order.
            Dim RigheAllestimento As ArrayList = FunzioniAllVen.RecuperaRigheAllestimentoVendita(DBAux, ChiaveAllestimento, True, FunzioniCommenti.ModalitaRestituzioneNota.Html, 0, "")
            For Each Riga As FunzioniAllestimentiVendita.RigaAllestimento In RigheAllestimento

                'preparo il codice delle chiavi ordine attive per l'allestimento
                If Riga.ChiaveOrdine > 0 Then
                    ' Each order key is added once to a comma-terminated list, e.g. keys 12, 15,
                    ' 12 give "12,15,"; the list later drives the copy of order notes.
                    If Not ListaChiaviOrdine.Split(",").Contains(Riga.ChiaveOrdine) Then ListaChiaviOrdine &= Riga.ChiaveOrdine & ","
                End If

                'Recupero i dati del prodotto
                If Riga.TipoRiga = TipoRigaCicloAttivo.Prodotto Then
                    Dim Prodotto As FunzioniProdotti.Prodotto = FunzioniProdotto.PrelevaProdotto(DBAux, Riga.Prodotto)
                    ' A failed product lookup aborts the whole packing list rather than skipping
                    ' the row.
                    If (Prodotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & Riga.Prodotto)

                    'Gestione riga libera

                    Dim PackingListLibero As Boolean = Login.ParametriAziendali.ContainsKey("PACKINGLISTLIBERO") AndAlso _
                    Boolean.Parse(Login.ParametriAziendali("PACKINGLISTLIBERO"))

                    ' When the company parameter PACKINGLISTLIBERO is absent or false, rows get
                    ' packages and weights. When present it must parse as a Boolean, or
                    ' Boolean.Parse throws and the packing list fails.
                    If PackingListLibero = False Then 'Gestione normale
                        Dim QtaUtilizzo As Decimal = Riga.Quantita
                        Dim QtaAttribuitaImballi As Integer = 0
                        Dim PesoProdotto As Decimal = Utility.ConversionePesoProdotti(DBAux, Prodotto.UnitaMisuraPeso, Prodotto.Peso)
                        ' PesoDaAttribuire starts as the row quantity, not a weight, and shrinks
                        ' as each package takes its share; weights are that share times the
                        ' converted unit weight.
                        Dim PesoDaAttribuire As Decimal = QtaUtilizzo
                        Dim Imballi As ArrayList = FunzioniAllVen.RecuperaImballiRigaAllestimento(DBAux, Riga.Chiave)

                        ' Packages assigned on the preparation take precedence; the product's own
                        ' packaging groups are consulted only when the row has none.
                        If Imballi.Count > 0 Then 'Ci sono imballi assegnati
                            For Each Imballo As FunzioniAllestimentiVendita.ImballoRigaAllestimento In Imballi

                                ' Only entries without a component code become packing list rows.
                                ' Component entries are read in the inner loop to add weight and
                                ' outer dimensions to the package whose ChiaveImballo they share.
                                If (Imballo.CodiceComponente & "").Trim = "" Then
                                    QtaAttribuitaImballi = CInt(Imballo.QuantitaImballi)

                                    ' Each package takes the next block of case numbers: with 3
                                    ' cases already used and QuantitaImballi 2, NumeroCassa
                                    ' becomes 4 and NumeroColli 5, so the row covers cases 4 to 5.
                                    NumeroCassa = NumeroColli + 1
                                    NumeroColli = NumeroColli + QtaAttribuitaImballi

                                    Dim QtaProdottoAttribuita As Decimal = 0
                                    ' Each package gets the smaller of its assigned quantity and
                                    ' what is left. For a row of 10 with two packages assigned 6
                                    ' each, the first takes 6 and the second 4; once nothing is
                                    ' left, later packages get 0.
                                    If PesoDaAttribuire > Imballo.QuantitaAssegnata Then
                                        QtaProdottoAttribuita = Imballo.QuantitaAssegnata
                                        PesoDaAttribuire -= Imballo.QuantitaAssegnata
                                    Else
                                        QtaProdottoAttribuita = PesoDaAttribuire
                                        PesoDaAttribuire -= PesoDaAttribuire
                                    End If

                                    ' Gross weight starts from the net weight of the product in
                                    ' this package and grows with each matching component below.
                                    Dim PesoNettoAttribuito As Decimal = QtaProdottoAttribuita * PesoProdotto
                                    Dim PesoLordo As Decimal = PesoNettoAttribuito

                                    Dim CodProdImballoEsterno As String = ""
                                    Dim ImballoEsternoLun As Decimal = 0
                                    Dim ImballoEsternoLar As Decimal = 0
                                    Dim ImballoEsternoAlt As Decimal = 0
                                    Dim ImballoEsternoDim As String = ""
                                    Dim ImballoEsternoVol As Decimal = 0
                                    ' Every entry of the row is scanned again to pick the
                                    ' components belonging to the current package.
                                    For Each Componente As FunzioniAllestimentiVendita.ImballoRigaAllestimento In Imballi
                                        If (Componente.CodiceComponente & "").Trim <> "" Then
                                            If Componente.ChiaveImballo = Imballo.ChiaveImballo Then
                                                ' The first Esterno component met becomes the outer
                                                ' package; later Esterno components still add weight
                                                ' but do not replace it.
                                                If Componente.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno AndAlso _
                                                (CodProdImballoEsterno & "").Trim = "" Then CodProdImballoEsterno = Componente.CodiceComponente

                                                Dim ProdotComponente As FunzioniProdotti.Prodotto = FunzioniProdotto.PrelevaProdotto(DBAux, Componente.CodiceComponente)
                                                If (ProdotComponente.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & Componente.CodiceComponente)
                                                Dim PesoProdottoComp As Decimal = Utility.ConversionePesoProdotti(DBAux, ProdotComponente.UnitaMisuraPeso, ProdotComponente.Peso)

                                                ' A component adds QuantitaImballi times its
                                                ' converted weight, e.g. 2 units weighing 20 each
                                                ' add 40.
                                                PesoLordo += Componente.QuantitaImballi * PesoProdottoComp

                                                ' Dimensions and volume come from the component
                                                ' product whose code equals the outer package code.
                                                If ProdotComponente.Codice = CodProdImballoEsterno Then

                                                    ImballoEsternoLun = ProdotComponente.DimensioniLun
                                                    ImballoEsternoLar = ProdotComponente.DimensioniLar
                                                    ImballoEsternoAlt = ProdotComponente.DimensioniAlt
                                                    ImballoEsternoDim = ProdotComponente.Dimensioni

                                                    'Se dimensioni testuale non c'è ma prevede dimensioni separate Lu x Lb x H le compongo 
                                                    If (ImballoEsternoDim & "").Trim = "" AndAlso ImballoEsternoLun <> Nothing AndAlso _
                                                        ImballoEsternoLar <> Nothing AndAlso ImballoEsternoAlt <> Nothing Then _
                                                        ImballoEsternoDim = ImballoEsternoLun & "x" & ImballoEsternoLar & "x" & ImballoEsternoAlt

                                                    ImballoEsternoVol = ProdotComponente.Volume
                                                    ' A missing text dimension was composed above as
                                                    ' length x width x height when all three measures
                                                    ' are nonzero. A zero volume is computed by dividing
                                                    ' each measure by 100, e.g. 120, 80 and 100 give 1.2
                                                    ' x 0.8 x 1 = 0.96.
                                                    If ImballoEsternoVol = Nothing AndAlso ImballoEsternoLun <> Nothing AndAlso _
                                                        ImballoEsternoLar <> Nothing AndAlso ImballoEsternoAlt <> Nothing Then _
                                                        ImballoEsternoVol = (ImballoEsternoLun / 100 * ImballoEsternoLar / 100 * ImballoEsternoAlt / 100)

                                                End If
                                            End If
                                        End If
                                    Next

                                    ' The row stores the full row quantity together with this
                                    ' package's key, group, outer package and capacity, its case
                                    ' range, the product share it holds, and net and gross weight
                                    ' in "KG".
                                    Dim RigaInserita As Integer = InserisciRigaPackingList(DBdata, DBdataTran, Chiave, ChiaveAllestimento, Riga.Chiave, _
                                                                                           TipoDDT.Nessuno, 0, 0, Riga.Prodotto, Riga.TipoRiga, Riga.Quantita, _
                                                                                           0, 0, "", Imballo.ChiaveImballo, Imballo.CodiceGruppoImballi, CodProdImballoEsterno, Imballo.CapacitaImballo, _
                                                                                           NumeroCassa, NumeroColli, QtaProdottoAttribuita, "KG", PesoNettoAttribuito, PesoLordo, ImballoEsternoLun, _
                                                                                           ImballoEsternoLar, ImballoEsternoAlt, ImballoEsternoDim, ImballoEsternoVol, , , , , , , Riga.DescrizioneProdotto)
                                    If RigaInserita <= 0 Then Throw New Exception("er_InserisciRigaPackingList")
                                End If
                            Next
                        Else

                            'Non ho imballi assegnati alla riga, inserisco unicamente riga del prodotto senza unità di carico
                            'quindi verifico se il prodotto non richieda imballaggi differenziati
                            Dim ImballiProdotto As ArrayList = FunzioniProdotto.RecuperaImballiProdotto(DBAux, Riga.Prodotto, Riga.CodiceElemento)
                            ' With no packages assigned, the product's packaging list for the row
                            ' element is scanned for a usable group.
                            For Each ImballoProdotto As FunzioniProdotti.ImballoProdotto In ImballiProdotto 'Utilizzo definito in funzione ed esposizione nei cataloghi
                                ' Only the sale, sale-production and all-purpose usage modes
                                ' qualify, and entries without a packaging group are passed over.
                                If ImballoProdotto.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerVendita OrElse
                                ImballoProdotto.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerVenditaProduz OrElse
                                ImballoProdotto.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerAll Then
                                    If (ImballoProdotto.GruppoImballo & "").Trim <> "" Then
                                        Dim FunzAnag As New FunzioniAnagrafiche(Login)
                                        Dim GruppoImballi As FunzioniAnagrafiche.GruppoImballi = FunzAnag.RecuperaGruppoImballi(DBAux, ImballoProdotto.GruppoImballo)
                                        If (GruppoImballi.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaGruppoImballi")

                                        ' Cases are the row quantity over the group capacity
                                        ' rounded up, e.g. 25 at capacity 10 gives 3 cases; the
                                        ' rounded value is stored in an Integer.
                                        QtaAttribuitaImballi = Math.Ceiling(QtaUtilizzo / GruppoImballi.Capacita)
                                        NumeroCassa = NumeroColli + 1
                                        NumeroColli = NumeroColli + QtaAttribuitaImballi

                                        ' The whole row quantity goes into this single group, so
                                        ' net weight is quantity times unit weight.
                                        Dim PesoProdottoGruppo As Decimal = QtaUtilizzo
                                        Dim PesoNettoGruppo As Decimal = PesoProdottoGruppo * PesoProdotto

                                        'calcolo il peso lordo come la somma del prodotto + il gruppo imballi
                                        Dim PesoLordo As Decimal = PesoNettoGruppo

                                        Dim CodProdImballoEsterno As String = ""
                                        Dim ImballoEsternoLun As Decimal = 0
                                        Dim ImballoEsternoLar As Decimal = 0
                                        Dim ImballoEsternoAlt As Decimal = 0
                                        Dim ImballoEsternoDim As String = ""
                                        Dim ImballoEsternoVol As Decimal = 0

                                        ' Group components come from the packaging group's
                                        ' registry, not from the preparation, and each one's
                                        ' quantity is derived from the row.
                                        Dim Componenti As ArrayList = FunzAnag.RecuperaListaComponentiGruppoImballi(DBAux, GruppoImballi.Codice)

                                        For Each Componente As FunzioniAnagrafiche.ComponenteGruppoImballi In Componenti

                                            If (CodProdImballoEsterno & "").Trim = "" AndAlso Componente.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno Then _
                                            CodProdImballoEsterno = Componente.Componente

                                            'Recupero dati unita logistica
                                            Dim ProdotComponente As FunzioniProdotti.Prodotto = FunzioniProdotto.PrelevaProdotto(DBAux, Componente.Componente)
                                            If (ProdotComponente.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & Componente.Componente)
                                            Dim PesoProdottoComp As Decimal = Utility.ConversionePesoProdotti(DBAux, ProdotComponente.UnitaMisuraPeso, ProdotComponente.Peso)
                                            'Calcolo il peso Lordo dell'imballo moltiplicando per la quantità necessaria per produrre
                                            Dim QtaImballiComp As Decimal = Riga.Quantita / Componente.CapacitaComponente

                                            'Gestione multiplo arrotondamento
                                            '-------------------
                                            If Componente.MultiploArrotondamento > 0 Then

                                                ' Component quantity is the row quantity over the
                                                ' component capacity. With MultiploArrotondamento
                                                ' above zero, a non-multiple is raised to the next
                                                ' multiple: 25 over capacity 10 is 2.5, which
                                                ' becomes 3 with multiple 1 and 4 with multiple 2.
                                                ' An exact multiple stays as is, and with no
                                                ' multiple the fractional 2.5 is kept.
                                                If QtaImballiComp Mod Componente.MultiploArrotondamento > 0 Then

                                                    QtaImballiComp = (Math.Truncate(QtaImballiComp / Componente.MultiploArrotondamento) _
                                                                      * Componente.MultiploArrotondamento) + Componente.MultiploArrotondamento

                                                Else

                                                    QtaImballiComp = Math.Truncate(QtaImballiComp / Componente.MultiploArrotondamento) _
                                                                     * Componente.MultiploArrotondamento

                                                End If

                                            End If
                                            '------------------------------------------------------------------------------------------------


                                            PesoLordo += (QtaImballiComp * PesoProdottoComp)

                                            ' Same outer package rules as for assigned packages:
                                            ' composed text dimension and a volume from the three
                                            ' measures divided by 100 when none is stored.
                                            If ProdotComponente.Codice = CodProdImballoEsterno Then

                                                ImballoEsternoLun = ProdotComponente.DimensioniLun
                                                ImballoEsternoLar = ProdotComponente.DimensioniLar
                                                ImballoEsternoAlt = ProdotComponente.DimensioniAlt
                                                ImballoEsternoDim = ProdotComponente.Dimensioni

                                                'Se dimensioni testuale non c'è ma prevede dimensioni separate Lu x Lb x H le compongo 
                                                If (ImballoEsternoDim & "").Trim = "" AndAlso ImballoEsternoLun <> Nothing AndAlso _
                                                ImballoEsternoLar <> Nothing AndAlso ImballoEsternoAlt <> Nothing Then _
                                                ImballoEsternoDim = ImballoEsternoLun & "x" & ImballoEsternoLar & "x" & ImballoEsternoAlt

                                                ImballoEsternoVol = ProdotComponente.Volume
                                                If ImballoEsternoVol = Nothing AndAlso ImballoEsternoLun <> Nothing AndAlso _
                                                   ImballoEsternoLar <> Nothing AndAlso ImballoEsternoAlt <> Nothing Then _
                                                ImballoEsternoVol = (ImballoEsternoLun / 100 * ImballoEsternoLar / 100 * ImballoEsternoAlt / 100)

                                            End If
                                        Next

                                        ' No preparation package exists here, so the package key
                                        ' is 0 and the group code and capacity stand for the
                                        ' packaging.
                                        Dim RigaInserita As Integer = InserisciRigaPackingList(DBdata, DBdataTran, Chiave, ChiaveAllestimento, Riga.Chiave, _
                                                                                               TipoDDT.Nessuno, 0, 0, Riga.Prodotto, Riga.TipoRiga, _
                                                                                               Riga.Quantita, 0, 0, "", 0, GruppoImballi.Codice, CodProdImballoEsterno, _
                                                                                               GruppoImballi.Capacita, NumeroCassa, NumeroColli, PesoProdottoGruppo, "KG", _
                                                                                               PesoNettoGruppo, PesoLordo, ImballoEsternoLun, _
                                                                                               ImballoEsternoLar, ImballoEsternoAlt, ImballoEsternoDim, ImballoEsternoVol, _
                                                                                               , , , , , , Riga.DescrizioneProdotto)
                                        ' After the first qualifying group is written the loop
                                        ' ends, so a row gets at most one group; if none
                                        ' qualifies, no packing list row is written for that
                                        ' product.
                                        If RigaInserita <= 0 Then Throw New Exception("er_InserisciRigaPackingList")

                                        'Ho inserito riga con imballo associato quindi esco dal loop
                                        Exit For

                                    End If
                                End If 'Riga imballo disattivata
                            Next

                        End If
                    Else 'Prodotto ad uso esterno

                        ' With PACKINGLISTLIBERO true, the product is written as a Spese-type row
                        ' with no package, gross weight equal to net weight, and the current case
                        ' numbers without taking new ones.
                        Dim PesoProdotto As Decimal = Utility.ConversionePesoProdotti(DBAux, Prodotto.UnitaMisuraPeso, Prodotto.Peso)
                        Dim PesoLordo As Decimal = Riga.Quantita * PesoProdotto

                        Dim RigaInserita As Integer = InserisciRigaPackingList(DBdata, DBdataTran, Chiave, ChiaveAllestimento, Riga.Chiave, _
                                                                               TipoDDT.Nessuno, 0, 0, Riga.Prodotto, TipoRigaCicloAttivo.Spese, _
                                                                               Riga.Quantita, 0, 0, "", 0, "", "", 0, NumeroCassa, _
                                                                               NumeroColli, Riga.Quantita, "KG", PesoLordo, PesoLordo, 0, 0, 0, _
                                                                               "", 0, , , , , , , Riga.DescrizioneProdotto)

                        If RigaInserita <= 0 Then Throw New Exception("er_InserisciRigaPackingList")

                    End If

                Else 'Inserimento normale della riga del prodotto
                    ' Rows that are not products are written with their quantity, the current case
                    ' numbers and zero weights.
                    Dim RigaInserita As Integer = InserisciRigaPackingList(DBdata, DBdataTran, Chiave, ChiaveAllestimento, Riga.Chiave, _
                                                                           TipoDDT.Nessuno, 0, 0, Riga.Prodotto, Riga.TipoRiga, Riga.Quantita, _
                                                                           0, 0, "", 0, "", "", 0, NumeroCassa, _
                                                                           NumeroColli, Riga.Quantita, "KG", 0, 0, 0, 0, 0, _
                                                                           "", 0, , , , , , , Riga.DescrizioneProdotto)

                    If RigaInserita <= 0 Then Throw New Exception("er_InserisciRigaPackingList")

                End If

            Next

            ' The trailing comma is dropped; the Split below also skips any empty piece.
            If ListaChiaviOrdine.EndsWith(",") Then ListaChiaviOrdine = ListaChiaviOrdine.TrimEnd(","c)

            'Recupera note da allestimento
            NoteAllestimento = FunzioniAllVen.RecuperaNoteTestataAllestimentoVendita(DBAux, TestataAllestimento.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Html, FunzioniCommenti.NoteDaRecuperare.Tutte)
            ' A Nothing result, not an empty list, marks a failed note lookup and aborts.
            If NoteAllestimento Is Nothing Then Throw New Exception("er_RecuperaNoteTestataAllestimentoVendita_" & TestataAllestimento.Chiave)

            For Each Nota As FunzioniCommenti.Nota In NoteAllestimento
                ' Only preparation notes whose RIPORTAPKLIST code field is true are copied onto
                ' the packing list header.
                If Nota.CampiCodice("RIPORTAPKLIST") Then
                    If Not InserisciNotaTestataPackingList(DBdata, DBdataTran, Chiave, Nota.pa, Nota.Chiave) Then _
                    Throw New Exception("er_InserisciNotaTestataPackingList_" & Chiave)
                End If
            Next

            'Inserimento note degli ordini collegati
            For Each str As String In ListaChiaviOrdine.Split(",")
                If str.Trim = "" Then Continue For
                Dim NoteVendita As ArrayList = FunzioniOV.RecuperaNoteTestataOrdineVendita(DBAux, CInt(str), FunzioniCommenti.ModalitaRestituzioneNota.Html, FunzioniCommenti.NoteDaRecuperare.Tutte)
                If NoteVendita Is Nothing Then Throw New Exception("er_RecuperaNoteTestataOrdineVendita_" & str)
                For Each Nota As FunzioniCommenti.Nota In NoteVendita
                    ' An order note is copied when flagged RIPORTAPKLIST, unless it is also
                    ' flagged RIPORTAALLVEN.
                    If Nota.CampiCodice("RIPORTAPKLIST") AndAlso Not CBool(Nota.CampiCodice("RIPORTAALLVEN")) Then
                        If Not InserisciNotaTestataPackingList(DBdata, DBdataTran, Chiave, Nota.pa, Nota.Chiave) Then _
                        Throw New Exception("er_InserisciNotaTestataPackingList_" & Chiave)

                    End If
                Next

            Next

            'aggiorno eventuali dati di testata
            If Not AggiornaTestataPackingList(DBdata, DBdataTran, Chiave) Then _
            Throw New Exception("er_AggiornaTestataPackingList")

            ' Finally closes the connection again only when its state is not already Closed.
            DBAux.Close()

            Return Chiave

        Catch ex As Exception
            ' Any failure, including the er_ codes thrown above, is logged with the current user
            ' and returned as -1; pending writes in the caller's transaction are left to the
            ' caller.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBAux.State <> ConnectionState.Closed Then DBAux.Close()
        End Try

    End Function

    ''' <summary>
    ''' Runs the three-argument CreaPackingListDaDDT overload in a transaction of its own: commit on
    ''' a positive key, otherwise roll back, returning the key or -1.
    ''' </summary>
    Public Function CreaPackingListDaDDT(ByVal ChiaveDDT As Integer) As Integer

        Dim DBdati As New Odbc.OdbcConnection
        Dim DBDatiTransaction As Odbc.OdbcTransaction = Nothing

        Try

            DBdati.ConnectionString = Login.DBAziendaString
            DBdati.Open()

            DBDatiTransaction = DBdati.BeginTransaction

            ' The overload gets this connection and transaction, so all its writes commit or roll
            ' back together.
            Dim ChiavePackingList As Integer = CreaPackingListDaDDT(DBdati, DBDatiTransaction, ChiaveDDT)

            ' A non-positive key is turned into an exception so that the Catch rolls the
            ' transaction back.
            If ChiavePackingList <= 0 Then Throw New Exception("er_CreaPackingListDaDDT_" & ChiaveDDT)

            DBDatiTransaction.Commit()
            DBdati.Close()

            Return ChiavePackingList

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' DBDatiTransaction stays Nothing when opening the connection or starting the
            ' transaction fails, so a rollback is attempted only once a transaction exists.
            If DBDatiTransaction IsNot Nothing Then DBDatiTransaction.Rollback()
            Return -1

        Finally

            If DBdati.State <> ConnectionState.Closed Then DBdati.Close()

        End Try

    End Function

#End Region

End Class
