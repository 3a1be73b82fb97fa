' Builds, inside a WebWindow, the label window for one document line or header chosen by the
' request. It first loads that record by its TipoRiferimento and collects the quantity, product,
' element, label month, lot keys and packaging capacities. It then gathers the label types already
' stored for the record; when there are none and the request is not read-only, it seeds pending
' labels inside one transaction. It then adds the header section, one tab per label type and, for
' the current tab, a capacity row plus a scroll grid of generated or pending labels with totals
' and an insert row. Every button reloads the window through AjaxExecute links passed through
' GeneraUrl_EtichettePerRigaDocumento.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.Odbc
Imports CoolReports.DataDynamics
Imports System.Drawing.Printing
Imports PWBarcode
Imports PWKernel
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniDDTVendita
Imports PWKernel.FunzioniDDTFornitore
Imports PWKernel.FunzioniProdotti
Imports PWKernel.FunzioniFattureVendita
Imports PWKernel.FunzioniAllestimentiVendita
Imports PWKernel.FunzioniOrdiniProduzione
Imports PWKernel.FunzioniPackingList
Imports PWKernel.FunzioniMagazzino
Imports PWKernel.FunzioniControlloQualita
Imports PWKernel.FunzioniCommenti
Imports PWKernel.FunzioniEtichette
Imports PWKernel.FunzioniElementi


Partial Class OperazioniEtichette
    Inherits System.Web.UI.UserControl


#Region "Variabili private"



#End Region



#Region "Website interface"


#Region "Primo livello"

#End Region

#End Region


#Region "Page building"

#Region "Primo Livello"

#End Region

#End Region

#Region "Formatters"

#Region "Primo Livello"


#End Region



#End Region

#Region "Data acquisition"

#Region "Window"

    ''' <summary>
    ''' Window receives every control added here. Chiudibile is only ever switched to False, when
    ''' some label type has a generated total above zero that differs from the line quantity;
    ''' otherwise the caller's value stands. Any exception is logged, an open transaction is rolled
    ''' back and nothing is rethrown, so the window keeps only the controls added before the
    ''' failure.
    ''' </summary>
    Private Sub GeneraWindowEtichettePerRigaDocumento_Tabella(ByRef Window As WebWindow.WebWindow, ByRef Chiudibile As Boolean)

        ' One connection serves every lookup, insert and count in the method, and the Finally
        ' block closes it if it is still open.
        Dim ConnessioneDiLavoro As New OdbcConnection
        ' Stays Nothing unless pending labels are seeded, which lets the Catch block roll back
        ' only when a transaction was actually started.
        Dim TransazioneDiLavoro As OdbcTransaction = Nothing

        Try

            'Connetto al database
            ConnessioneDiLavoro.ConnectionString = Login.DBAziendaString
            ConnessioneDiLavoro.Open()

            'Chiave dela riga di riferimento
            Dim ChiaveRiga As Integer = 0
            ' A missing or empty value leaves the key at 0, and a non-numeric value makes CInt
            ' throw into the Catch block. Each Case below replaces the key with the Chiave read
            ' back from the loaded record.
            If Request("rigariferimento") <> "" Then
                ChiaveRiga = CInt(Request("rigariferimento"))
            End If

            'Chiave della testata
            Dim ChiaveTestata As Integer = 0
            ' Only the RigaDDTVendita case reads this key as input, when no row key is given. Most
            ' other cases overwrite it from the loaded record, while MovimentiDiMagazzino keeps
            ' the requested value.
            If Request("testatariferimento") <> "" Then
                ChiaveTestata = CInt(Request("testatariferimento"))
            End If

            'Chiave lotto
            Dim ChiaveLotto As Integer = 0
            'Chiave lotto (stringa)
            Dim ChiaveLottoString As String = ""
            'Deposito di provenienza
            Dim DepositoProvenienza As String = ""
            'Quantita' dela riga di riferimento
            Dim QuantitaRigaRiferimento As Decimal = 0
            'Elemento
            Dim Elemento As String = ""
            'Descrizione del prodotto
            Dim Prodotto As String = ""
            'Unita' di misura
            Dim UnitaMisura As String = ""

            'Capacita' da imballo esterno
            Dim CapacitaAImballoEsterno As Integer = 0

            'Capacita' da imballo interno
            Dim CapacitaAImballoInterno As Integer = 0

            'Mese dell'etichetta
            Dim MeseEtichetta As String = ""

            'Compongo la chiave lotto anno
            Dim ChiaveLottoAnno As Integer = CInt(Date.Now.ToString("yyyyMMdd"))

            'Tipo riferimento
            Dim TipoRiferimento As TipoRiferimento = 0
            ' The request value is matched against the TipoRiferimento members, and each branch
            ' loads its record and fills the locals declared above. If no case matches, every
            ' local keeps its default: ChiaveLottoAnno stays today's date read as a yyyyMMdd
            ' integer, and TipoRiferimento stays 0.
            Select Case Request("tiporigariferimento")

                Case TipoRiferimento.RigaRipartizioneDDTFornitore

                    'Recupero la riga DDT
                    Dim RigaDDTFornitore As FunzioniDDTFornitore.RigaDDT = FunzioniDDTFornitore.RecuperaRigaDDTFornitore(ConnessioneDiLavoro, ChiaveRiga, False, ModalitaRestituzioneNota.Nessuna)
                    ' A record whose Chiave is zero or less counts as not found, here and in every
                    ' branch below, and it ends the whole window through the Catch block.
                    If RigaDDTFornitore.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTFornitore")
                    If Utility.IsDate(CStr(RigaDDTFornitore.DataDDT)) Then
                        ' Utility.IsDate gates the parse. The yyyyMMdd value is rewritten as
                        ' MM/yyyy, the month text stored with each pending label, and an invalid
                        ' date leaves MeseEtichetta empty.
                        MeseEtichetta = Date.ParseExact(CStr(RigaDDTFornitore.DataDDT), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("MM/yyyy")
                    End If
                    'Recupero la quantita' della riga
                    QuantitaRigaRiferimento = RigaDDTFornitore.Quantita
                    Elemento = RigaDDTFornitore.Fornitore
                    Prodotto = RigaDDTFornitore.Prodotto
                    UnitaMisura = RigaDDTFornitore.UnitaMisura

                    ' The supplier line's single lot becomes both the numeric lot passed to
                    ' pending labels and the lot filter string, in the second case without a
                    ' trailing comma.
                    ChiaveLotto = RigaDDTFornitore.ChiaveTestataLotto
                    ChiaveLottoString = ChiaveLotto

                    ChiaveRiga = RigaDDTFornitore.Chiave
                    ChiaveTestata = RigaDDTFornitore.ChiaveDDT

                    ' Unlike the other cases, the DDT date replaces today's date without depending
                    ' on the IsDate check; this is the date later handed to RecuperaReferenza.
                    ChiaveLottoAnno = RigaDDTFornitore.DataDDT

                    'Recupero i componenti L1/L2 dell'imballo della UDM
                    Dim ArrayImballi As ArrayList = FunzioniProdotti.RecuperaImballiProdotto(ConnessioneDiLavoro, Prodotto, RigaDDTFornitore.Fornitore, False)
                    ' Capacities come from the product's packaging list for this supplier. The
                    ' first entry with a non-blank GruppoImballo is expanded into its group
                    ' components, and Exit For stops there, so later packaging entries are never
                    ' read.
                    If ArrayImballi IsNot Nothing AndAlso ArrayImballi.Count > 0 Then
                        For Each objImballoProdotto As Object In ArrayImballi
                            Dim ImballoProdotto As ImballoProdotto = CType(objImballoProdotto, ImballoProdotto)

                            If If(ImballoProdotto.GruppoImballo, "").Trim() <> "" Then

                                Dim ArrayGruppoImballi As ArrayList = FunzioniAnagrafiche.RecuperaListaComponentiGruppoImballi(ConnessioneDiLavoro, ImballoProdotto.GruppoImballo)
                                For Each objComponenteGruppoImballi As Object In ArrayGruppoImballi
                                    Dim ComponenteGruppoImballi As ComponenteGruppoImballi = CType(objComponenteGruppoImballi, ComponenteGruppoImballi)

                                    ' Within the group, the first L1 component sets the outer
                                    ' capacity and the first L2 component sets the inner one. The
                                    ' = 0 guard keeps a value once it is set, although a component
                                    ' whose capacity is 0 lets a later one of the same type
                                    ' replace it.
                                    If ComponenteGruppoImballi.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.L1 AndAlso CapacitaAImballoEsterno = 0 Then
                                        CapacitaAImballoEsterno = Convert.ToInt32(ComponenteGruppoImballi.CapacitaComponente)
                                    ElseIf ComponenteGruppoImballi.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.L2 AndAlso CapacitaAImballoInterno = 0 Then
                                        CapacitaAImballoInterno = Convert.ToInt32(ComponenteGruppoImballi.CapacitaComponente)
                                    End If

                                Next

                                Exit For

                            ElseIf If(ImballoProdotto.TipoGruppoImballo, "").Trim() <> "" Then

                            End If
                        Next
                    End If

                    ' Recording the branch in the local matters because the label lookups for the
                    ' current tab receive this value rather than the raw request string.
                    TipoRiferimento = TipoRiferimento.RigaRipartizioneDDTFornitore

                Case TipoRiferimento.RigaAllestimento

                    'Recupero la riga allestimento
                    Dim RigaAllestimento As RigaAllestimento = FunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(ConnessioneDiLavoro, ChiaveRiga, False, ModalitaRestituzioneNota.Nessuna)
                    If RigaAllestimento.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaAllestimentoVendita")
                    'Recupero la quantita' dela riga
                    QuantitaRigaRiferimento = RigaAllestimento.Quantita
                    Elemento = RigaAllestimento.CodiceElemento
                    Prodotto = RigaAllestimento.Prodotto
                    UnitaMisura = RigaAllestimento.UnitaMisura
                    ChiaveRiga = RigaAllestimento.Chiave
                    ChiaveTestata = RigaAllestimento.ChiaveAllestimento
                    ' The line's Magazzino becomes the origin deposit, which narrows the pick
                    ' lookups for this line both here and when pending labels are seeded.
                    DepositoProvenienza = RigaAllestimento.Magazzino
                    ChiaveLottoAnno = RigaAllestimento.DataAllestimento
                    If Utility.IsDate(CStr(RigaAllestimento.DataAllestimento)) Then
                        MeseEtichetta = Date.ParseExact(CStr(RigaAllestimento.DataAllestimento), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("MM/yyyy")
                    End If

                    'Recupero le capacita' dimballi
                    Dim ArrayImballiRigaAllestimento As ArrayList = FunzioniAllestimentiVendita.RecuperaImballiRigaAllestimento(ConnessioneDiLavoro, ChiaveRiga)
                    For Each objImballoRigaAllestimento As Object In ArrayImballiRigaAllestimento
                        Dim ImballoRigaAllestimento As ImballoRigaAllestimento = CType(objImballoRigaAllestimento, ImballoRigaAllestimento)

                        If If(ImballoRigaAllestimento.CodiceComponente, "").Trim() <> "" Then
                            If ImballoRigaAllestimento.TipoComponente = TipoComponenteGruppoImballi.L1 AndAlso CapacitaAImballoEsterno = 0 Then
                                CapacitaAImballoEsterno = Convert.ToInt32(ImballoRigaAllestimento.CapacitaImballo)
                            ElseIf ImballoRigaAllestimento.TipoComponente = TipoComponenteGruppoImballi.L2 AndAlso CapacitaAImballoInterno = 0 Then
                                CapacitaAImballoInterno = Convert.ToInt32(ImballoRigaAllestimento.CapacitaImballo)
                            End If
                        End If

                    Next

                    TipoRiferimento = TipoRiferimento.RigaAllestimento

                    'Recupero i prelievi
                    Dim ArrayPrelieviAllestimentiVendita As ArrayList = FunzioniControlloQualita.RecuperaPrelievi(ConnessioneDiLavoro, TipoDestinazionePrelievo.AllestimentoVendita, ChiaveRiga, DepositoProvenienza, 0)
                    If ArrayPrelieviAllestimentiVendita IsNot Nothing AndAlso ArrayPrelieviAllestimentiVendita.Count > 0 Then
                        For Each objPrelievo As Object In ArrayPrelieviAllestimentiVendita
                            Dim Prelievo As Prelievo = CType(objPrelievo, Prelievo)
                            'Aggiungo il lotto
                            If ("," & ChiaveLottoString).IndexOf("," & Prelievo.ChiaveTestataLotto & ",") = -1 Then
                                ChiaveLottoString &= "" & Prelievo.ChiaveTestataLotto & ","
                            End If
                        Next
                    End If

                Case TipoRiferimento.RigaDDTVendita

                    ' A positive row key loads the DDT row. With only a header key, the header is
                    ' used instead; with neither key, the case fills nothing beyond
                    ' TipoRiferimento.
                    If ChiaveRiga > 0 Then

                        'DDT con riga
                        Dim RigaDDTVendita As FunzioniDDTVendita.RigaDDT = FunzioniDDTVendita.RecuperaRigaDDTVendita(ConnessioneDiLavoro, ChiaveRiga, False, ModalitaRestituzioneNota.Nessuna)
                        If RigaDDTVendita.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTVendita")
                        QuantitaRigaRiferimento = RigaDDTVendita.Quantita
                        Elemento = RigaDDTVendita.CodiceIntestatario
                        Prodotto = RigaDDTVendita.Prodotto
                        UnitaMisura = RigaDDTVendita.UnitaMisura
                        'Ricavo la data del DDT per valorizzare correttamente il mese dell'etichetta
                        If Utility.IsDate(RigaDDTVendita.DataDDT) Then
                            MeseEtichetta = Date.ParseExact(RigaDDTVendita.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("MM/yyyy")
                            ChiaveLottoAnno = RigaDDTVendita.DataDDT
                        End If

                        ChiaveRiga = RigaDDTVendita.Chiave
                        ChiaveTestata = RigaDDTVendita.ChiaveDDT

                        ' The row's deposit narrows the pick lookup just below and the per-lot
                        ' split when labels are seeded.
                        DepositoProvenienza = RigaDDTVendita.Magazzino

                        'Recupero le capacita' dimballi
                        Dim ArrayImballiRigaDDTVendita As ArrayList = FunzioniDDTVendita.RecuperaImballiRigaDDT(ConnessioneDiLavoro, ChiaveRiga)
                        For Each objImballoRigaDDT As Object In ArrayImballiRigaDDTVendita
                            Dim ImballoRigaDDT As ImballoRigaDDT = CType(objImballoRigaDDT, ImballoRigaDDT)

                            If If(ImballoRigaDDT.CodiceComponente, "").Trim() <> "" Then
                                If ImballoRigaDDT.TipoComponente = TipoComponenteGruppoImballi.L1 AndAlso CapacitaAImballoEsterno = 0 Then
                                    CapacitaAImballoEsterno = Convert.ToInt32(ImballoRigaDDT.CapacitaImballo)
                                ElseIf ImballoRigaDDT.TipoComponente = TipoComponenteGruppoImballi.L2 AndAlso CapacitaAImballoInterno = 0 Then
                                    CapacitaAImballoInterno = Convert.ToInt32(ImballoRigaDDT.CapacitaImballo)
                                End If
                            End If

                        Next

                        'Recupero i prelievi
                        Dim ArrayPrelieviPackingList As ArrayList = FunzioniControlloQualita.RecuperaPrelievi(ConnessioneDiLavoro, TipoDestinazionePrelievo.RigaDDTVendita, ChiaveRiga, DepositoProvenienza, 0)
                        If ArrayPrelieviPackingList IsNot Nothing AndAlso ArrayPrelieviPackingList.Count > 0 Then
                            For Each objPrelievo As Object In ArrayPrelieviPackingList
                                Dim Prelievo As Prelievo = CType(objPrelievo, Prelievo)
                                'Aggiungo il lotto
                                If ("," & ChiaveLottoString).IndexOf("," & Prelievo.ChiaveTestataLotto & ",") = -1 Then
                                    ChiaveLottoString &= "" & Prelievo.ChiaveTestataLotto & ","
                                End If
                            Next
                        End If

                    ElseIf ChiaveTestata > 0 Then

                        'DDT senza riga
                        Dim TestataDDTVendita As TestataDDTVendita = FunzioniDDTVendita.RecuperaTestataDDTVendita(ConnessioneDiLavoro, ChiaveTestata)
                        ' The header key is appended to the message, so the log shows which header
                        ' could not be loaded.
                        If TestataDDTVendita.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita_" & ChiaveTestata)
                        Elemento = TestataDDTVendita.IntestatarioOriginale
                        'Ricavo la data del DDT per valorizzare correttamente il mese dell'etichetta
                        If Utility.IsDate(TestataDDTVendita.DataDDT) Then
                            MeseEtichetta = Date.ParseExact(TestataDDTVendita.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("MM/yyyy")
                            ChiaveLottoAnno = TestataDDTVendita.DataDDT
                        End If
                        ' Without a row, the expected label quantity is loose packages plus
                        ' pallets: 4 ColliSfusi and 2 Pallet give 6. Prodotto and UnitaMisura stay
                        ' empty, and no capacities or lots are gathered.
                        QuantitaRigaRiferimento = CDec(TestataDDTVendita.ColliSfusi) + TestataDDTVendita.Pallet

                    End If

                    TipoRiferimento = TipoRiferimento.RigaDDTVendita

                Case TipoRiferimento.RigaPackingList

                    ' The packing-list helper is an instance bound to Login. The row is loaded
                    ' first, and its ChiavePackingList then loads the header that supplies the
                    ' intestatario and the date.
                    Dim Pkl As New PWKernel.FunzioniPackingList(Login)
                    Dim RigaPkl As PWKernel.FunzioniPackingList.RigaPackingList = Pkl.RecuperaRigaPackingList(ConnessioneDiLavoro, ChiaveRiga)
                    If RigaPkl.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaPackingList")
                    Dim TestataPkl As PWKernel.FunzioniPackingList.TestataPackingList = Pkl.RecuperaPackingList(ConnessioneDiLavoro, RigaPkl.ChiavePackingList)
                    If TestataPkl.Chiave <= 0 Then Throw New Exception("er_RecuperaPackingList")
                    QuantitaRigaRiferimento = RigaPkl.QuantitaAssociata
                    Elemento = TestataPkl.Intestatario
                    Prodotto = RigaPkl.CodiceProdotto
                    UnitaMisura = ""
                    ' The number of packages in the row's range, both ends included, becomes the
                    ' outer capacity: NumImballoDa 3 and NumImballoA 7 give 5. Packing lists set
                    ' no inner capacity and no unit of measure.
                    CapacitaAImballoEsterno = (RigaPkl.NumImballoA - RigaPkl.NumImballoDa + 1)
                    TipoRiferimento = TipoRiferimento.RigaPackingList
                    ChiaveRiga = RigaPkl.Chiave
                    ChiaveTestata = RigaPkl.ChiavePackingList
                    If Utility.IsDate(TestataPkl.Data) Then
                        MeseEtichetta = Date.ParseExact(TestataPkl.Data, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("MM/yyyy")
                        ChiaveLottoAnno = TestataPkl.Data
                    End If

                Case TipoRiferimento.RigaFatturaVendita

                    'Recupero la riga fattura
                    Dim RigaFattura As RigaFattura = FunzioniFattureVendita.RecuperaRigaFatturaVendita(ConnessioneDiLavoro, ChiaveRiga, False, ModalitaRestituzioneNota.Nessuna)
                    If RigaFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaVendita")
                    QuantitaRigaRiferimento = RigaFattura.Quantita
                    Elemento = RigaFattura.CodiceIntestatario
                    Prodotto = RigaFattura.Prodotto
                    UnitaMisura = RigaFattura.UnitaMisura
                    'Ricavo la data della fattura per valorizzare correttamente il mese dell'etichetta
                    If Utility.IsDate(RigaFattura.DataFattura) Then
                        MeseEtichetta = Date.ParseExact(RigaFattura.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("MM/yyyy")
                        ChiaveLottoAnno = RigaFattura.DataFattura
                    End If

                    ChiaveRiga = RigaFattura.Chiave
                    ChiaveTestata = RigaFattura.ChiaveFattura
                    DepositoProvenienza = RigaFattura.Magazzino

                    'Recupero le capacita' dimballi
                    Dim ArrayImballiRigaFattura As ArrayList = FunzioniFattureVendita.RecuperaImballiRigaFattura(ConnessioneDiLavoro, ChiaveRiga)
                    For Each objImballoRigaFattura As Object In ArrayImballiRigaFattura
                        Dim ImballoRigaFattura As ImballoRigaFattura = CType(objImballoRigaFattura, ImballoRigaFattura)

                        If If(ImballoRigaFattura.CodiceComponente, "").Trim() <> "" Then
                            If ImballoRigaFattura.TipoComponente = TipoComponenteGruppoImballi.L1 AndAlso CapacitaAImballoEsterno = 0 Then
                                CapacitaAImballoEsterno = Convert.ToInt32(ImballoRigaFattura.CapacitaImballo)
                            ElseIf ImballoRigaFattura.TipoComponente = TipoComponenteGruppoImballi.L2 AndAlso CapacitaAImballoInterno = 0 Then
                                CapacitaAImballoInterno = Convert.ToInt32(ImballoRigaFattura.CapacitaImballo)
                            End If
                        End If

                    Next

                    TipoRiferimento = TipoRiferimento.RigaFatturaVendita

                    'Recupero i prelievi
                    Dim ArrayPrelieviRigaFattura As ArrayList = FunzioniControlloQualita.RecuperaPrelievi(ConnessioneDiLavoro, TipoDestinazionePrelievo.RigaFattura, ChiaveRiga, DepositoProvenienza, 0)
                    If ArrayPrelieviRigaFattura IsNot Nothing AndAlso ArrayPrelieviRigaFattura.Count > 0 Then
                        For Each objPrelievo As Object In ArrayPrelieviRigaFattura
                            Dim Prelievo As Prelievo = CType(objPrelievo, Prelievo)
                            'Aggiungo il lotto
                            If ("," & ChiaveLottoString).IndexOf("," & Prelievo.ChiaveTestataLotto & ",") = -1 Then
                                ChiaveLottoString &= "" & Prelievo.ChiaveTestataLotto & ","
                            End If
                        Next
                    End If

                Case TipoRiferimento.RigaVersamentoOrdineProduzione

                    ' The row key here identifies the production deposit. Its ChiaveOrdine loads
                    ' the order that gives the product, unit and date, and Elemento is left empty.
                    Dim VP As VersamentoProduzione = FunzioniOrdiniProduzione.RecuperaVersamentoProduzione(ConnessioneDiLavoro, ChiaveRiga)
                    If VP.Chiave <= 0 Then Throw New Exception("er_RecuperaVersamentoProduzione")
                    Dim TestataOP As OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(ConnessioneDiLavoro, VP.ChiaveOrdine, False, ModalitaRestituzioneNota.Nessuna)
                    If TestataOP.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")
                    QuantitaRigaRiferimento = VP.Quantita
                    Elemento = ""
                    Prodotto = TestataOP.CodiceProdotto
                    UnitaMisura = TestataOP.UnitaMisura
                    TipoRiferimento = TipoRiferimento.RigaVersamentoOrdineProduzione
                    ChiaveRiga = VP.Chiave
                    ChiaveTestata = TestataOP.Chiave
                    ' The lot is looked up as a production lot for this product whose external
                    ' code is the order number; failing to find it ends the window.
                    Dim TestataLotto As TestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(ConnessioneDiLavoro,
                                                                                                                            TestataOP.CodiceProdotto,
                                                                                                                            PWKernel.FunzioniControlloQualita.TipoLotto.Produzione,
                                                                                                                            TestataOP.NumeroOrdine,
                                                                                                                            "")
                    If TestataLotto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataLottoAAA")
                    ChiaveLotto = TestataLotto.Chiave
                    ChiaveLottoString = ChiaveLotto

                    If Utility.IsDate(TestataOP.DataOrdine) Then
                        MeseEtichetta = Date.ParseExact(TestataOP.DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("MM/yyyy")
                        ChiaveLottoAnno = TestataOP.DataOrdine
                    End If


                Case TipoRiferimento.MovimentiDiInventario

                    ' RecuperaRigaInventario takes the key as a string, hence CStr. The row's
                    ' existing lot and its lot date give the lot and the month.
                    Dim RigaInventario As RigaInventario = FunzioniMagazzino.RecuperaRigaInventario(ConnessioneDiLavoro, CStr(ChiaveRiga))
                    If RigaInventario.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaInventario")
                    QuantitaRigaRiferimento = RigaInventario.Quantita
                    Elemento = ""
                    Prodotto = RigaInventario.CodiceProdotto
                    UnitaMisura = ""
                    TipoRiferimento = TipoRiferimento.MovimentiDiInventario
                    ChiaveRiga = RigaInventario.Chiave
                    ChiaveTestata = RigaInventario.ChiaveInventario
                    ChiaveLotto = RigaInventario.ChiaveTestataLottoEsistente
                    ChiaveLottoString = ChiaveLotto
                    If Utility.IsDate(RigaInventario.DataLotto) Then
                        MeseEtichetta = Date.ParseExact(RigaInventario.DataLotto, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("MM/yyyy")
                        ChiaveLottoAnno = RigaInventario.DataLotto
                    End If

                Case TipoRiferimento.MovimentiDiMagazzino

                    'Recupero il movimento di magazzino
                    Dim Movimento As MovimentoMagazzino = FunzioniMagazzino.RecuperaMovimentoMagazzino(ConnessioneDiLavoro, ChiaveRiga)
                    If Movimento.Chiave <= 0 Then Throw New Exception("er_RecuperaMovimentoMagazzino")
                    QuantitaRigaRiferimento = Movimento.Quantita
                    Elemento = ""
                    Prodotto = Movimento.Prodotto
                    UnitaMisura = Movimento.UnitaMisura
                    TipoRiferimento = TipoRiferimento.MovimentiDiMagazzino
                    ChiaveRiga = Movimento.Chiave
                    ChiaveLotto = Movimento.ChiaveTestataLotto
                    ChiaveLottoString = ChiaveLotto
                    If Utility.IsDate(Movimento.Data) Then
                        MeseEtichetta = Date.ParseExact(Movimento.Data, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("MM/yyyy")
                        ChiaveLottoAnno = Movimento.Data
                    End If

            End Select


            'Elimino l'ultima virgola se presente
            If ChiaveLottoString.EndsWith(",") Then ChiaveLottoString = ChiaveLottoString.Remove(ChiaveLottoString.Length - 1, 1)


            'Mi carico gli elementi di tutte le tabelle
            Dim ArrayEtichette As New SortedList

            'Elenco delle etichette
            Dim SQLC As String = "SELECT * FROM an_etichette"
            ' Every label type in an_etichette is loaded into a SortedList keyed by CODICE with
            ' DESCRIZIONE as value. The tabs use it to show each type's description.
            Dim OdbcComm As New OdbcCommand(SQLC, ConnessioneDiLavoro)
            Dim OdbcDA As New OdbcDataAdapter(OdbcComm)
            Dim DT As New DataTable
            OdbcDA.Fill(DT)

            'Caricamento della struttura dati ArrayEtichette 
            For Each DR_C2 As DataRow In DT.Rows
                ' SortedList.Add throws on a duplicate CODICE, which would end in the Catch block.
                ArrayEtichette.Add(DR_C2("CODICE"), DR_C2("DESCRIZIONE"))
            Next

            'ricavo tutti i codici delle etichette collegate alla riga 
            Dim ElencoEtichette As String = ""

            ' Label types already attached to this reference are read from dt_label and then from
            ' dt_label_sos. The reference type is bound to the ? marker, while the integer keys
            ' are written into the text. A zero row key matches rows stored with '0', as for a DDT
            ' header without a row.
            SQLC = "SELECT DISTINCT TIPOETICHETTA FROM dt_label WHERE TIPORIFERIMENTO=?"
            If ChiaveRiga > 0 Then
                SQLC = SQLC & " AND CHIAVERIGARIFERIMENTO='" & ChiaveRiga & "'"
            Else
                SQLC = SQLC & " AND CHIAVERIGARIFERIMENTO='0'"
            End If
            SQLC = SQLC & " AND CHIAVETESTATARIFERIMENTO='" & ChiaveTestata & "'"


            OdbcDA = New OdbcDataAdapter(SQLC, ConnessioneDiLavoro)
            ' ODBC parameters are positional, so the name given to AddWithValue only labels the
            ' single ? marker.
            OdbcDA.SelectCommand.Parameters.AddWithValue("TIPORIFERIMENTO", Request("tiporigariferimento"))
            DT = New DataTable
            OdbcDA.Fill(DT)
            For Each DR_C2Tmp As DataRow In DT.Rows
                ElencoEtichette &= DR_C2Tmp("TIPOETICHETTA") & ","
            Next

            ' Pending labels contribute their types as well, and a type present in both tables is
            ' listed once.
            SQLC = "SELECT DISTINCT TIPOETICHETTA FROM dt_label_sos WHERE TIPORIFERIMENTO=?"
            If ChiaveRiga > 0 Then
                SQLC = SQLC & " AND CHIAVERIGARIFERIMENTO='" & ChiaveRiga & "'"
            Else
                SQLC = SQLC & " AND CHIAVERIGARIFERIMENTO='0'"
            End If
            SQLC = SQLC & " AND CHIAVETESTATARIFERIMENTO='" & ChiaveTestata & "'"
            OdbcDA = New OdbcDataAdapter(SQLC, ConnessioneDiLavoro)
            OdbcDA.SelectCommand.Parameters.AddWithValue("TIPORIFERIMENTO", Request("tiporigariferimento"))
            DT = New DataTable
            OdbcDA.Fill(DT)
            For Each DR_C2Tmp_Sospeso As DataRow In DT.Rows
                ' This uses the same comma-wrapped test as for lots. With "3,5," already built, a
                ' pending type 5 is found as ",5," and skipped, while type 7 extends the list to
                ' "3,5,7,".
                If ("," & ElencoEtichette).IndexOf("," & DR_C2Tmp_Sospeso("TIPOETICHETTA") & ",") = -1 Then
                    ElencoEtichette &= DR_C2Tmp_Sospeso("TIPOETICHETTA") & ","
                End If
            Next

            'Elimino la virgola finale
            If ElencoEtichette.EndsWith(",") Then ElencoEtichette = ElencoEtichette.Substring(0, ElencoEtichette.Length - 1)

            ' Seeding is skipped in read-only mode, so such a request only shows what is already
            ' stored.
            If Request("sololettura") <> "true" Then

                'In base all'elemento controllo se nell'anagrafica ha i parametri fiscali impostati
                If ElencoEtichette = "" Then

                    ' Label types come first from the product reference for this product, element
                    ' and ChiaveLottoAnno. Only when that reference has none are the element's
                    ' financial parameters consulted; both give a comma-separated list of codes.
                    Dim ReferenzaProdotto As ReferenzaProdotto = FunzioniProdotti.RecuperaReferenza(ConnessioneDiLavoro, Prodotto, Elemento, ChiaveLottoAnno)
                    If ReferenzaProdotto.Etichette <> "" Then

                        ElencoEtichette = ReferenzaProdotto.Etichette

                    Else

                        'Recupero le etichette dai parametri fiscali
                        Dim ParametriFinanziari As ParametriFinanziari = FunzioniElementi.PrelevaAnagraficaParametriFinanziariDaElemento(ConnessioneDiLavoro, Elemento)
                        If ParametriFinanziari.Etichette <> "" Then ElencoEtichette = ParametriFinanziari.Etichette

                    End If

                    ' Pending labels are inserted only when some source produced codes. Otherwise
                    ' ElencoEtichette stays empty, and no tab or grid is built.
                    If ElencoEtichette <> "" Then

                        ' eventuale inserimento delle etichette in sospeso
                        ' in assenza di generazione
                        TransazioneDiLavoro = ConnessioneDiLavoro.BeginTransaction
                        ' Each code goes through CInt, so a non-numeric entry throws; empty
                        ' entries produced by doubled commas are skipped.
                        For Each CodiceEtichettaSingolo As String In ElencoEtichette.Split(",")

                            If CodiceEtichettaSingolo <> "" Then

                                ' The same request value decides how the quantity is split. Lines
                                ' carrying their own lot get one label with the whole quantity,
                                ' while lines with picks get one label per picked lot.
                                Select Case Request("tiporigariferimento")

                                    Case TipoRiferimento.RigaRipartizioneDDTFornitore
                                        ' An insert result of zero or less counts as failure and
                                        ' aborts, rolling back the earlier inserts.
                                        If FunzioniEtichette.InserisciEtichetta_InSospeso(ConnessioneDiLavoro, TransazioneDiLavoro, CInt(CodiceEtichettaSingolo), Prodotto, ChiaveLotto, UnitaMisura, QuantitaRigaRiferimento, TipoRiferimento.RigaRipartizioneDDTFornitore, ChiaveRiga, ChiaveTestata, Elemento, MeseEtichetta) <= 0 Then Throw New Exception("er_InserisciEtichetta_InSospeso")

                                    Case TipoRiferimento.RigaAllestimento

                                        ' Picks are reread through the open transaction and summed
                                        ' per lot in a Hashtable. Picks of 5 and 3 on lot 12 and 2
                                        ' on lot 15 yield one pending label for lot 12 with 8 and
                                        ' one for lot 15 with 2. Hashtable order is not defined,
                                        ' so the insert order of the lots is not fixed.
                                        Dim ArrayPrelieviPerLotto As ArrayList = FunzioniControlloQualita.RecuperaPrelievi(ConnessioneDiLavoro, TransazioneDiLavoro, TipoDestinazionePrelievo.AllestimentoVendita, ChiaveRiga, DepositoProvenienza, 0)
                                        If ArrayPrelieviPerLotto IsNot Nothing AndAlso ArrayPrelieviPerLotto.Count > 0 Then

                                            Dim LottiEQuantita As New Hashtable
                                            For Each objPrelievo As Object In ArrayPrelieviPerLotto

                                                Dim Prelievo As Prelievo = CType(objPrelievo, Prelievo)
                                                If LottiEQuantita.ContainsKey(Prelievo.ChiaveTestataLotto) Then
                                                    LottiEQuantita(Prelievo.ChiaveTestataLotto) += Prelievo.Quantita
                                                Else
                                                    LottiEQuantita.Add(Prelievo.ChiaveTestataLotto, Prelievo.Quantita)
                                                End If

                                            Next

                                            For Each KvpLottoQuantita As Object In LottiEQuantita

                                                ' Iterating a Hashtable yields DictionaryEntry
                                                ' values; key and value are read late-bound, giving
                                                ' the lot key and the summed quantity.
                                                If FunzioniEtichette.InserisciEtichetta_InSospeso(ConnessioneDiLavoro, TransazioneDiLavoro, CInt(CodiceEtichettaSingolo), Prodotto, KvpLottoQuantita.key, UnitaMisura, KvpLottoQuantita.value, TipoRiferimento.RigaAllestimento, ChiaveRiga, ChiaveTestata, Elemento, MeseEtichetta) <= 0 Then Throw New Exception("er_InserisciEtichetta_InSospeso")

                                            Next

                                        Else

                                            ' Without picks, a single label receives the full line
                                            ' quantity and lot 0.
                                            If FunzioniEtichette.InserisciEtichetta_InSospeso(ConnessioneDiLavoro, TransazioneDiLavoro, CInt(CodiceEtichettaSingolo), Prodotto, 0, UnitaMisura, QuantitaRigaRiferimento, TipoRiferimento.RigaAllestimento, ChiaveRiga, ChiaveTestata, Elemento, MeseEtichetta) <= 0 Then Throw New Exception("er_InserisciEtichetta_InSospeso")

                                        End If


                                    ' This is the same per-lot split as RigaAllestimento, using
                                    ' the RigaDDTVendita pick destination and the deposit taken
                                    ' from the DDT row.
                                    Case TipoRiferimento.RigaDDTVendita

                                        Dim ArrayPrelieviPerLotto As ArrayList = FunzioniControlloQualita.RecuperaPrelievi(ConnessioneDiLavoro, TransazioneDiLavoro, TipoDestinazionePrelievo.RigaDDTVendita, ChiaveRiga, DepositoProvenienza, 0)
                                        If ArrayPrelieviPerLotto IsNot Nothing AndAlso ArrayPrelieviPerLotto.Count > 0 Then

                                            Dim LottiEQuantita As New Hashtable
                                            For Each objPrelievo As Object In ArrayPrelieviPerLotto

                                                Dim Prelievo As Prelievo = CType(objPrelievo, Prelievo)
                                                If LottiEQuantita.ContainsKey(Prelievo.ChiaveTestataLotto) Then
                                                    LottiEQuantita(Prelievo.ChiaveTestataLotto) += Prelievo.Quantita
                                                Else
                                                    LottiEQuantita.Add(Prelievo.ChiaveTestataLotto, Prelievo.Quantita)
                                                End If

                                            Next

                                            For Each KvpLottoQuantita As Object In LottiEQuantita

                                                If FunzioniEtichette.InserisciEtichetta_InSospeso(ConnessioneDiLavoro, TransazioneDiLavoro, CInt(CodiceEtichettaSingolo), Prodotto, KvpLottoQuantita.key, UnitaMisura, KvpLottoQuantita.value, TipoRiferimento.RigaDDTVendita, ChiaveRiga, ChiaveTestata, Elemento, MeseEtichetta) <= 0 Then Throw New Exception("er_InserisciEtichetta_InSospeso")

                                            Next

                                        Else

                                            If FunzioniEtichette.InserisciEtichetta_InSospeso(ConnessioneDiLavoro, TransazioneDiLavoro, CInt(CodiceEtichettaSingolo), Prodotto, 0, UnitaMisura, QuantitaRigaRiferimento, TipoRiferimento.RigaDDTVendita, ChiaveRiga, ChiaveTestata, Elemento, MeseEtichetta) <= 0 Then Throw New Exception("er_InserisciEtichetta_InSospeso")

                                        End If

                                    ' Packing lists pass ChiaveLotto, which their case never sets,
                                    ' so the label carries lot 0 and the packing-list quantity.
                                    Case TipoRiferimento.RigaPackingList
                                        If FunzioniEtichette.InserisciEtichetta_InSospeso(ConnessioneDiLavoro, TransazioneDiLavoro, CInt(CodiceEtichettaSingolo), Prodotto, ChiaveLotto, UnitaMisura, QuantitaRigaRiferimento, TipoRiferimento.RigaPackingList, ChiaveRiga, ChiaveTestata, Elemento, MeseEtichetta) <= 0 Then Throw New Exception("er_InserisciEtichetta_InSospeso")

                                    ' This is the same per-lot split again, with picks read for
                                    ' the RigaFattura destination.
                                    Case TipoRiferimento.RigaFatturaVendita

                                        Dim ArrayPrelieviPerLotto As ArrayList = FunzioniControlloQualita.RecuperaPrelievi(ConnessioneDiLavoro, TransazioneDiLavoro, TipoDestinazionePrelievo.RigaFattura, ChiaveRiga, DepositoProvenienza, 0)
                                        If ArrayPrelieviPerLotto IsNot Nothing AndAlso ArrayPrelieviPerLotto.Count > 0 Then

                                            Dim LottiEQuantita As New Hashtable
                                            For Each objPrelievo As Object In ArrayPrelieviPerLotto

                                                Dim Prelievo As Prelievo = CType(objPrelievo, Prelievo)
                                                If LottiEQuantita.ContainsKey(Prelievo.ChiaveTestataLotto) Then
                                                    LottiEQuantita(Prelievo.ChiaveTestataLotto) += Prelievo.Quantita
                                                Else
                                                    LottiEQuantita.Add(Prelievo.ChiaveTestataLotto, Prelievo.Quantita)
                                                End If

                                            Next

                                            For Each KvpLottoQuantita As Object In LottiEQuantita

                                                If FunzioniEtichette.InserisciEtichetta_InSospeso(ConnessioneDiLavoro, TransazioneDiLavoro, CInt(CodiceEtichettaSingolo), Prodotto, KvpLottoQuantita.key, UnitaMisura, KvpLottoQuantita.value, TipoRiferimento.RigaFatturaVendita, ChiaveRiga, ChiaveTestata, Elemento, MeseEtichetta) <= 0 Then Throw New Exception("er_InserisciEtichetta_InSospeso")

                                            Next

                                        Else

                                            If FunzioniEtichette.InserisciEtichetta_InSospeso(ConnessioneDiLavoro, TransazioneDiLavoro, CInt(CodiceEtichettaSingolo), Prodotto, 0, UnitaMisura, QuantitaRigaRiferimento, TipoRiferimento.RigaFatturaVendita, ChiaveRiga, ChiaveTestata, Elemento, MeseEtichetta) <= 0 Then Throw New Exception("er_InserisciEtichetta_InSospeso")

                                        End If

                                    Case TipoRiferimento.RigaVersamentoOrdineProduzione
                                        ' Production deposits pass an empty element instead of
                                        ' Elemento; the case had already cleared Elemento.
                                        If FunzioniEtichette.InserisciEtichetta_InSospeso(ConnessioneDiLavoro, TransazioneDiLavoro, CInt(CodiceEtichettaSingolo), Prodotto, ChiaveLotto, UnitaMisura, QuantitaRigaRiferimento, TipoRiferimento.RigaVersamentoOrdineProduzione, ChiaveRiga, ChiaveTestata, "", MeseEtichetta) <= 0 Then Throw New Exception("er_InserisciEtichetta_InSospeso")

                                    Case TipoRiferimento.MovimentiDiMagazzino

                                End Select

                            End If
                        Next

                        ' After Commit, the transaction's Connection is Nothing, which keeps the
                        ' Catch block from rolling back a committed transaction.
                        TransazioneDiLavoro.Commit()

                    End If

                End If

            End If

            ' The header section is added before any tab. It receives the connection, the window,
            ' the product, the line quantity, the final label list and the type descriptions.
            GeneraWindowEtichettePerRigaDocumento_Tabella_Intestazione(ConnessioneDiLavoro, Window, Prodotto, QuantitaRigaRiferimento, ElencoEtichette, ArrayEtichette)

            Dim QuantitaGenerata As Decimal = 0
            Dim LinkPressione As String = ""

            'Parametri della richiesta inseriti nelle chiamate javascript
            Dim JsApp As String = HttpUtility.JavaScriptStringEncode(Request("app") & "")
            Dim JsPage As String = HttpUtility.JavaScriptStringEncode(Request("page") & "")
            Dim JsAzione As String = HttpUtility.JavaScriptStringEncode(Request("azione") & "")
            Dim JsContainer2 As String = HttpUtility.JavaScriptStringEncode(Request("container2") & "")
            Dim JsContainer3 As String = HttpUtility.JavaScriptStringEncode(Request("container3") & "")

            ' Tabs are collected here, and the builder is added to the window only after the loop,
            ' so it sits between the header section and the grid.
            Dim TabBuilder As New ControlliGrafici.Tabs(Login)
            ' An absent tabattuale becomes empty through If(...), which the next check then
            ' replaces.
            Dim TabAttuale As String = If(Request("tabattuale"), "").Trim()

            'Se il codice tab passato non e' valido...
            If If(TabAttuale, "").Trim() = "" _
                    OrElse ElencoEtichette.Split(",").Contains(TabAttuale) _
                    = False Then

                'Prendo la prima tab
                TabAttuale = ElencoEtichette.Split(",")(0)

            End If

            'Determino se visualizzare o meno la colonna lotto
            'in base al fatto che l'etichetta corrente sia
            'oppure no sottoposta a lotto
            Dim ColonnaLotto As Boolean = False
            ' TabAttuale ends up empty when ElencoEtichette is empty, because splitting an empty
            ' string yields one empty element. In that case no lot setting is read and no grid is
            ' built.
            If If(TabAttuale, "").Trim() <> "" Then
                ' The code is parsed as an integer before it enters the SQL text, so a non-numeric
                ' tab throws into the Catch block. SOGGETTOALOTTO decides whether the lot column,
                ' the lot search and the lot parameter appear.
                SQLC = "SELECT SOGGETTOALOTTO FROM an_etichette where CODICE=" & Integer.Parse(If(TabAttuale, "").Trim())
                OdbcComm = New OdbcCommand(SQLC, ConnessioneDiLavoro)
                ColonnaLotto = Boolean.Parse(OdbcComm.ExecuteScalar())
            End If


            ' Each label type gets a tab that reloads this window on that type, and its generated
            ' total is checked against the line quantity.
            For Each CodiceEtichettaSingolo As String In ElencoEtichette.Split(",")

                If If(CodiceEtichettaSingolo, "").Trim() <> "" Then

                    LinkPressione = "app=" & JsApp
                    LinkPressione &= "&page=" & JsPage
                    LinkPressione &= "&azione=" & JsAzione
                    LinkPressione &= "&tabattuale=" & CodiceEtichettaSingolo
                    GeneraUrl_EtichettePerRigaDocumento(LinkPressione, False, True)

                    ' Only the current tab is flagged as selected, in the third argument.
                    ' Otherwise the two calls are identical, and both are labelled with the type's
                    ' description from ArrayEtichette.
                    If CodiceEtichettaSingolo = TabAttuale Then
                        'Se la tab corrisponde all'etichetta impostata
                        TabBuilder.Add("AjaxExecute('" & LinkPressione & "','" & JsContainer2 & "','POST','windownuovaetichettaperrigadocumento',false)", ArrayEtichette(Integer.Parse(If(CodiceEtichettaSingolo, "").Trim())), True, "", "", False)
                    Else
                        'Non ho niente di differente dalle volte precedenti
                        TabBuilder.Add("AjaxExecute('" & LinkPressione & "','" & JsContainer2 & "','POST','windownuovaetichettaperrigadocumento',false)", ArrayEtichette(Integer.Parse(If(CodiceEtichettaSingolo, "").Trim())), False, "", "", False)
                    End If

                    QuantitaGenerata = 0
                    ' The generated quantity is summed per type from dt_label only, so pending
                    ' rows in dt_label_sos never change Chiudibile.
                    SQLC = "SELECT SUM(QUANTITA) as QUANTITA FROM dt_label WHERE TIPOETICHETTA=" & Integer.Parse(If(CodiceEtichettaSingolo, "").Trim()) & " AND TIPORIFERIMENTO=?"
                    If ChiaveRiga > 0 Then
                        SQLC = SQLC & " AND CHIAVERIGARIFERIMENTO='" & ChiaveRiga & "'"
                    Else
                        SQLC = SQLC & " AND CHIAVERIGARIFERIMENTO='0'"
                    End If
                    SQLC = SQLC & " AND CHIAVETESTATARIFERIMENTO='" & ChiaveTestata & "'"

                    OdbcComm = New OdbcCommand(SQLC, ConnessioneDiLavoro)
                    OdbcComm.Parameters.AddWithValue("TIPORIFERIMENTO", Request("tiporigariferimento"))
                    Dim ObjectQnt As Object = OdbcComm.ExecuteScalar
                    ' SUM over no rows returns NULL, seen here as DBNull, so a type with nothing
                    ' generated keeps 0.
                    If ObjectQnt IsNot Nothing AndAlso ObjectQnt IsNot DBNull.Value Then QuantitaGenerata = CDec(ObjectQnt)
                    ' With a line quantity of 100, a generated total of 80 turns Chiudibile off. A
                    ' total of 0, or exactly 100, leaves it as the caller set it.
                    If QuantitaGenerata > 0 AndAlso QuantitaGenerata <> QuantitaRigaRiferimento Then Chiudibile = False

                End If

            Next

            Window.Controls.Add(TabBuilder)

            'Generazione tabella
            Dim Tab As Table
            Dim Row As TableRow
            Dim Cel As TableCell
            ' ListaEtichette will hold the generated labels of the current type and
            ' ArrayEtichette2 its pending ones. Both start empty, so their counts are valid even
            ' when no tab exists.
            Dim ListaEtichette As New ArrayList, ArrayEtichette2 As New ArrayList

            If If(TabAttuale, "").Trim() <> "" Then

                ' TabAttuale is a label type code, converted to TipoEtichetta for the two lookups
                ' that follow.
                Dim CodiceEtichettaAttuale As TipoEtichetta = Integer.Parse(If(TabAttuale, "").Trim())

                'etichette verificate
                ListaEtichette = FunzioniEtichette.RecuperaEtichette_DaRiferimento_ConTipoEtichetta(ConnessioneDiLavoro,
                                                                                                   TipoRiferimento,
                                                                                                   ChiaveTestata,
                                                                                                    ChiaveRiga,
                                                                                                    CodiceEtichettaAttuale,
                                                                                                    "")
                'etichette ancora sospese
                ArrayEtichette2 = FunzioniEtichette.RecuperaEtichette_InSospeso_DaRiferimento(ConnessioneDiLavoro,
                                                                                              TipoRiferimento,
                                                                                              ChiaveTestata,
                                                                                              ChiaveRiga,
                                                                                              CodiceEtichettaAttuale)
                'Consentiamo di introdurre nuove etichette soltanto se non sono gia' state generate le etichette
                'perche' non e' possibile modificare o inserire etichette se queste sono gia' state stampate
                If ListaEtichette.Count = 0 Then

                    ' The capacity row is built only while nothing is generated for this type. It
                    ' holds a capacity box, optional inner and outer suggestion buttons, a preview
                    ' button and a confirm button.
                    Tab = New Table
                    Tab.CssClass = "InTable"
                    Tab.CellPadding = 0
                    Tab.CellSpacing = 0
                    Row = New TableRow

                    'Cella 1
                    Cel = New TableCell
                    Cel.Width = Unit.Percentage(20)
                    Cel.CssClass = "BlueCell"
                    Cel.Text = Language("capacitaetichette")
                    Row.Cells.Add(Cel)

                    'Cella 2
                    Cel = New TableCell
                    Cel.Width = Unit.Percentage(20)
                    Dim TextEtichetta As New TextBox
                    TextEtichetta.CssClass = "InputWhite"
                    TextEtichetta.Width = Unit.Percentage(95)
                    ' The ID TextEtichette is what the client-side expressions below read as
                    ' ClientID_TextEtichette, because ASP.NET prefixes child IDs with this
                    ' control's ClientID.
                    TextEtichetta.ID = "TextEtichette"
                    TextEtichetta.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                    ' A capacity sent back by a suggestion or preview button is written into the
                    ' box again, so the value survives the reload.
                    If Request("capacitaetichette") & "" <> "" Then TextEtichetta.Text = Request("capacitaetichette") & ""
                    Cel.Controls.Add(TextEtichetta)
                    Row.Cells.Add(Cel)

                    Dim ButtonPick As System.Web.UI.HtmlControls.HtmlInputButton = Nothing

                    'Cella 3
                    Cel = New TableCell
                    Cel.Width = Unit.Percentage(15)
                    Cel.HorizontalAlign = HorizontalAlign.Right
                    ' The inner-capacity button appears only when an L2 capacity was found. It
                    ' requests a preview with that capacity already filled in.
                    If CapacitaAImballoInterno > 0 Then
                        ButtonPick = New System.Web.UI.HtmlControls.HtmlInputButton
                        ButtonPick.Attributes.Add("class", "ButtonBlue")
                        LinkPressione = "app=" & JsApp
                        LinkPressione &= "&page=" & JsPage
                        LinkPressione &= "&azione=" & JsAzione

                        LinkPressione &= "&azione2=anteprima"
                        LinkPressione &= "&tabattuale=" & TabAttuale
                        ' With an inner capacity of 24, the link carries capacitaetichette=24
                        ' together with azione2=anteprima and the current tab.
                        LinkPressione &= "&capacitaetichette=" & CapacitaAImballoInterno
                        GeneraUrl_EtichettePerRigaDocumento(LinkPressione, False, True)
                        ButtonPick.Attributes.Add("onclick", "AjaxExecute('" & LinkPressione & "','" & JsContainer2 & "','POST','windownuovaetichettaperrigadocumento',false)")
                        If Language.ContainsKey("sugcapienzadaimballointerno") Then
                            ButtonPick.Value = Language("sugcapienzadaimballointerno")
                        Else
                            ButtonPick.Value = Language("sugcapienzadaimballointerno")
                        End If
                        If Language.ContainsKey("suggeriscicapienzadaimballointerno") Then
                            ButtonPick.Attributes.Add("title", Language("suggeriscicapienzadaimballointerno"))
                        Else
                            ButtonPick.Attributes.Add("title", "suggeriscicapienzadaimballointerno")
                        End If
                        Cel.Controls.Add(ButtonPick)
                    End If
                    Row.Cells.Add(Cel)

                    'Cella 4
                    Cel = New TableCell
                    Cel.Width = Unit.Percentage(15)
                    Cel.HorizontalAlign = HorizontalAlign.Right
                    ' The outer-capacity button follows the same pattern for the capacity taken
                    ' from L1 packaging or from the packing-list range.
                    If CapacitaAImballoEsterno > 0 Then
                        ButtonPick = New System.Web.UI.HtmlControls.HtmlInputButton
                        ButtonPick.Attributes.Add("class", "ButtonBlue")
                        LinkPressione = "app=" & JsApp
                        LinkPressione &= "&page=" & JsPage
                        LinkPressione &= "&azione=" & JsAzione
                        LinkPressione &= "&azione2=anteprima"
                        LinkPressione &= "&tabattuale=" & TabAttuale
                        LinkPressione &= "&capacitaetichette=" & CapacitaAImballoEsterno
                        GeneraUrl_EtichettePerRigaDocumento(LinkPressione, False, True)
                        ButtonPick.Attributes.Add("onclick", "AjaxExecute('" & LinkPressione & "','" & JsContainer2 & "','POST','windownuovaetichettaperrigadocumento',false)")
                        If Language.ContainsKey("sugcapienzadaimballoesterno") Then
                            ButtonPick.Value = Language("sugcapienzadaimballoesterno")
                        Else
                            ButtonPick.Value = Language("sugcapienzadaimballoesterno")
                        End If
                        If Language.ContainsKey("suggeriscicapienzadaimballoesterno") Then
                            ButtonPick.Attributes.Add("title", Language("suggeriscicapienzadaimballoesterno"))
                        Else
                            ButtonPick.Attributes.Add("title", "suggeriscicapienzadaimballoesterno")
                        End If
                        Cel.Controls.Add(ButtonPick)
                    End If
                    Row.Cells.Add(Cel)

                    'Cella 5
                    Cel = New TableCell
                    Cel.Width = Unit.Percentage(10)
                    Cel.HorizontalAlign = HorizontalAlign.Right

                    ButtonPick = New System.Web.UI.HtmlControls.HtmlInputButton
                    ButtonPick.Attributes.Add("class", "ButtonBlue")
                    LinkPressione = "app=" & JsApp
                    LinkPressione &= "&page=" & JsPage
                    LinkPressione &= "&azione=" & JsAzione
                    LinkPressione &= "&azione2=anteprima"
                    LinkPressione &= "&tabattuale=" & TabAttuale
                    ' The single quotes close and reopen the JavaScript string inside AjaxExecute,
                    ' so the box value is read at click time rather than when the page is built.
                    LinkPressione &= "&capacitaetichette='+ $('" & Me.ClientID & "_TextEtichette').value +'"
                    GeneraUrl_EtichettePerRigaDocumento(LinkPressione, False, True)
                    ButtonPick.Attributes.Add("onclick", "AjaxExecute('" & LinkPressione & "','" & JsContainer2 & "','POST','windownuovaetichettaperrigadocumento',false)")
                    ButtonPick.Value = Language("anteprima")
                    Cel.Controls.Add(ButtonPick)
                    Row.Cells.Add(Cel)

                    'Cella 6
                    Cel = New TableCell
                    Cel.Width = Unit.Percentage(10)
                    Cel.HorizontalAlign = HorizontalAlign.Right

                    ButtonPick = New System.Web.UI.HtmlControls.HtmlInputButton
                    ButtonPick.Attributes.Add("class", "ButtonBlue")
                    LinkPressione = "app=" & JsApp
                    LinkPressione &= "&page=" & JsPage
                    LinkPressione &= "&azione=" & JsAzione
                    ' Confirm sends no capacity; it only names the tab, with
                    ' azione2=confermaanteprima.
                    LinkPressione &= "&azione2=confermaanteprima"
                    LinkPressione &= "&tabattuale=" & TabAttuale
                    GeneraUrl_EtichettePerRigaDocumento(LinkPressione, False, True)
                    ButtonPick.Attributes.Add("onclick", "AjaxExecute('" & LinkPressione & "','" & JsContainer2 & "','POST','windownuovaetichettaperrigadocumento',false)")
                    ButtonPick.Value = Language("conferma")
                    Cel.Controls.Add(ButtonPick)
                    Row.Cells.Add(Cel)

                    Tab.Rows.Add(Row)

                    Window.Controls.Add(Tab)


                End If

                ' The scroll grid is added to the window at once and receives its Header, Body and
                ' Footer tables afterwards.
                Dim EtichetteGrid As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "EtichetteScroll", 250, True, 800, True, True)
                Window.Controls.Add(EtichetteGrid)

                'Modifica dell'etichetta in linea
                Tab = New Table
                Tab.CssClass = "CoolGridSmall"
                Tab.CellPadding = 0
                Tab.CellSpacing = 0
                Row = New TableRow
                Row.CssClass = "HeaderRow"
                Dim CellaIntestazione As New TableHeaderCell
                ' With the lot column present, the label column narrows from 85 to 75 percent so
                ' that the 10 percent lot column fits.
                If ColonnaLotto Then
                    CellaIntestazione.Width = Unit.Percentage(75)
                Else
                    CellaIntestazione.Width = Unit.Percentage(85)
                End If
                CellaIntestazione.Text = Language("etichette")
                Row.Cells.Add(CellaIntestazione)

                If ColonnaLotto Then
                    'Cella lotto
                    CellaIntestazione = New TableHeaderCell
                    CellaIntestazione.Width = Unit.Percentage(10)
                    CellaIntestazione.Text = "Lotto"
                    Row.Cells.Add(CellaIntestazione)
                End If


                CellaIntestazione = New TableHeaderCell
                CellaIntestazione.Width = Unit.Percentage(5)
                CellaIntestazione.Text = "Stamp."
                Row.Cells.Add(CellaIntestazione)

                CellaIntestazione = New TableHeaderCell
                CellaIntestazione.Width = Unit.Percentage(5)
                CellaIntestazione.Text = "Pdf"
                Row.Cells.Add(CellaIntestazione)

                CellaIntestazione = New TableHeaderCell
                CellaIntestazione.Width = Unit.Percentage(5)

                ' The delete-all button is left out in read-only mode and in print mode.
                If Request("sololettura") <> "true" AndAlso Request("modalita") <> "stampa" Then
                    Dim ButtonDel2 As New System.Web.UI.HtmlControls.HtmlInputButton
                    ButtonDel2.Attributes.Add("class", "ButtonDelete")
                    LinkPressione = "app=" & JsApp
                    LinkPressione &= "&page=" & JsPage
                    LinkPressione &= "&azione=" & JsAzione
                    'Se sto eliminando delle etichette 
                    'che ho gia' generato
                    If ListaEtichette.Count > 0 Then
                        LinkPressione &= "&azione2=eliminatutterighe"
                    Else
                        'Se ho soltanto etichette non ancora generate
                        LinkPressione &= "&azione2=eliminatutterigheinsospeso"
                        LinkPressione &= "&capacitaetichette='+ $('" & Me.ClientID & "_TextEtichette').value +'"
                    End If
                    LinkPressione &= "&tabattuale=" & TabAttuale

                    GeneraUrl_EtichettePerRigaDocumento(LinkPressione, False, True)
                    ButtonDel2.Attributes.Add("onclick", "AjaxExecute('" & LinkPressione & "','" & JsContainer2 & "','POST','windownuovaetichettaperrigadocumento',false)")
                    CellaIntestazione.Controls.Add(ButtonDel2)
                End If

                Row.Cells.Add(CellaIntestazione)
                Tab.Rows.Add(Row)


                Row = New TableRow
                Cel = New TableCell
                If ColonnaLotto Then
                    ' The spanning note covers the label, print, pdf and delete header cells, plus
                    ' the lot cell when it is shown.
                    Cel.ColumnSpan = 5
                Else
                    Cel.ColumnSpan = 4
                End If
                Cel.CssClass = "BlueCell"
                Cel.HorizontalAlign = HorizontalAlign.Center
                Cel.Text = Language("ognirigaetichetta")
                Row.Cells.Add(Cel)
                Tab.Rows.Add(Row)
                EtichetteGrid.Header = Tab

                'qui ho le etichette verificate
                '(CON LOTTO)
                Tab = New Table
                Tab.CssClass = "CoolGridSmall"
                Tab.CellPadding = 0
                Tab.CellSpacing = 0

                QuantitaGenerata = 0
                Dim ArrayEtichetteFinale As ArrayList = Nothing
                ' Generated labels take precedence; the pending list is shown only while none have
                ' been generated for this type.
                If ListaEtichette.Count > 0 Then
                    ArrayEtichetteFinale = ListaEtichette
                Else
                    ArrayEtichetteFinale = ArrayEtichette2
                End If

                ' Click numbers the rows from 1 in list order.
                Dim Click As Integer = 1
                For Each Etichetta As PWKernel.FunzioniEtichette.Etichetta In ArrayEtichetteFinale

                    Row = New TableRow
                    Cel = New TableCell
                    Cel.Width = Unit.Percentage(10)
                    Cel.Text = Click
                    Row.Cells.Add(Cel)

                    Cel = New TableCell
                    If ColonnaLotto Then
                        Cel.Width = Unit.Percentage(65)
                    Else
                        Cel.Width = Unit.Percentage(75)
                    End If
                    Cel.HorizontalAlign = HorizontalAlign.Center

                    'è stato già generato
                    'if solo lettura => idem
                    'if modalita stampa => solo lettura
                    If Request("sololettura") = "true" OrElse (Request("modalita") = "stampa" AndAlso ListaEtichette.Count > 0) Then

                        Cel.HorizontalAlign = HorizontalAlign.Right
                        Cel.Text = Etichetta.Quantita.ToString("N2")

                    Else

                        Dim TextEtichetta2 As New TextBox
                        ' The box ID embeds the label key, so the onchange link can read exactly
                        ' this row's value.
                        TextEtichetta2.ID = "TextEtichetta_" & Etichetta.Chiave
                        TextEtichetta2.Text = Etichetta.Quantita.ToString("N2")
                        TextEtichetta2.CssClass = "InputWhite"
                        TextEtichetta2.Width = Unit.Percentage(95)
                        TextEtichetta2.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                        LinkPressione = "app=" & JsApp
                        LinkPressione &= "&page=" & JsPage
                        LinkPressione &= "&azione=" & JsAzione

                        ' Editing sends modificariga for generated labels and
                        ' modificarigainsospeso for pending ones, which also carries the capacity
                        ' box value.
                        If ListaEtichette.Count > 0 Then
                            LinkPressione &= "&azione2=modificariga"

                        Else
                            LinkPressione &= "&azione2=modificarigainsospeso"
                            LinkPressione &= "&capacitaetichette='+ $('" & Me.ClientID & "_TextEtichette').value +'"

                        End If
                        LinkPressione &= "&chiave=" & Etichetta.Chiave
                        LinkPressione &= "&quantita='+ $('" & Me.ClientID & "_TextEtichetta_" & Etichetta.Chiave & "').value +'"
                        GeneraUrl_EtichettePerRigaDocumento(LinkPressione, True, True)
                        TextEtichetta2.Attributes.Add("onchange", "AjaxExecute('" & LinkPressione & "','" & JsContainer2 & "','POST','windownuovaetichettaperrigadocumento',false)")
                        Cel.Controls.Add(TextEtichetta2)

                    End If

                    Row.Cells.Add(Cel)

                    If ColonnaLotto Then
                        Cel = New TableCell
                        Cel.HorizontalAlign = HorizontalAlign.Center
                        Cel.Width = Unit.Percentage(10)

                        ' Lot 0 means no lot and leaves the cell empty, while a nonzero key that
                        ' cannot be loaded aborts the window.
                        If Etichetta.ChiaveTestataLotto <> 0 Then
                            Dim LottoDiRichiesta As PWKernel.FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(ConnessioneDiLavoro, Etichetta.ChiaveTestataLotto)
                            If LottoDiRichiesta.Chiave <= 0 Then Throw New Exception("er_TestataLotto")
                            Cel.Text = LottoDiRichiesta.LottoInterno
                        End If

                        Row.Cells.Add(Cel)
                    End If


                    Cel = New TableCell
                    Cel.HorizontalAlign = HorizontalAlign.Center
                    Cel.Width = Unit.Percentage(5)
                    ' The printed tick requires both a generated list and the Stampato flag on the
                    ' label.
                    If ListaEtichette.Count > 0 AndAlso Etichetta.Stampato Then
                        Dim ButtonTick As New System.Web.UI.HtmlControls.HtmlInputButton
                        ButtonTick.Attributes.Add("title", "Stampato")
                        ButtonTick.Attributes.Add("class", "ButtonTick")
                        Cel.Controls.Add(ButtonTick)
                    Else
                        Cel.Text = "&nbsp;"
                    End If
                    Row.Cells.Add(Cel)


                    Cel = New TableCell
                    Cel.HorizontalAlign = HorizontalAlign.Center
                    Cel.Width = Unit.Percentage(5)
                    ' PDF buttons exist only for generated labels. Their link names
                    ' stampaetichetta with the label key and targets the third container rather
                    ' than the window's own.
                    If ListaEtichette.Count > 0 Then

                        'id del pdf da stampare
                        Dim ButtonStampaEtichetta As New System.Web.UI.HtmlControls.HtmlInputButton
                        ButtonStampaEtichetta.Attributes.Add("class", "ButtonFilePdf")
                        Dim LinkStampa_Etichetta = "AjaxExecute('"
                        LinkStampa_Etichetta &= "app=" & JsApp
                        LinkStampa_Etichetta &= "&page=" & JsPage
                        LinkStampa_Etichetta &= "&azione=stampaetichetta"
                        LinkStampa_Etichetta &= "&chiave=" & Etichetta.Chiave
                        GeneraUrl_EtichettePerRigaDocumento(LinkStampa_Etichetta, True, True)
                        ' The closing quote and the container are appended after
                        ' GeneraUrl_EtichettePerRigaDocumento, so that call sees only the query
                        ' part of the link.
                        LinkStampa_Etichetta &= "','" & JsContainer3 & "','POST');"
                        ButtonStampaEtichetta.Attributes.Add("onclick", LinkStampa_Etichetta)
                        Cel.Controls.Add(ButtonStampaEtichetta)
                    Else
                        Cel.Text = "&nbsp;"
                    End If
                    Row.Cells.Add(Cel)

                    Cel = New TableCell
                    Cel.HorizontalAlign = HorizontalAlign.Center
                    Cel.Width = Unit.Percentage(5)
                    ' This uses the same condition as the quantity cell: in read-only or print
                    ' mode, a checkbox replaces the delete button.
                    If Request("sololettura") = "true" OrElse (Request("modalita") = "stampa" AndAlso ListaEtichette.Count > 0) Then

                        'Casella di controllo
                        Dim Chk As New System.Web.UI.HtmlControls.HtmlInputCheckBox
                        Chk.ID = "check_" & Etichetta.Chiave
                        Chk.Attributes.Add("chiavietichette", Etichetta.Chiave)
                        ' Labels not yet printed start checked, so an untouched selection covers
                        ' exactly the unprinted ones; the chiavietichette attribute carries each
                        ' label's key.
                        If Etichetta.Stampato = False Then Chk.Checked = True
                        Cel.Controls.Add(Chk)

                    Else
                        Dim ButtonDel As New System.Web.UI.HtmlControls.HtmlInputButton
                        ButtonDel.Attributes.Add("class", "ButtonDelete")
                        LinkPressione = "app=" & JsApp
                        LinkPressione &= "&page=" & JsPage
                        LinkPressione &= "&azione=" & JsAzione
                        ' Single-row delete follows the same split, with eliminariga for generated
                        ' labels and eliminarigainsospeso for pending ones.
                        If ListaEtichette.Count > 0 Then
                            LinkPressione &= "&azione2=eliminariga"
                        Else
                            LinkPressione &= "&azione2=eliminarigainsospeso"
                            'Devo inserire la capacita' delle etichette per 
                            'avvertire la Pagina.aspx che la Get_QryString
                            'deve chiamare il metodo x visualizza/salva l'etichetta 
                            LinkPressione &= "&capacitaetichette='+ $('" & Me.ClientID & "_TextEtichette').value +'"
                        End If

                        LinkPressione &= "&chiave=" & Etichetta.Chiave
                        GeneraUrl_EtichettePerRigaDocumento(LinkPressione, True, True)
                        ButtonDel.Attributes.Add("onclick", "AjaxExecute('" & LinkPressione & "','" & JsContainer2 & "','POST','windownuovaetichettaperrigadocumento',false)")
                        Cel.Controls.Add(ButtonDel)
                    End If
                    Row.Cells.Add(Cel)

                    Tab.Rows.Add(Row)

                    'totale
                    QuantitaGenerata += Etichetta.Quantita

                    Click += 1

                Next

                EtichetteGrid.Body = Tab

                Tab = New Table
                Tab.CssClass = "InTable"
                Tab.CellPadding = 0
                Tab.CellSpacing = 0
                Row = New TableRow

                Cel = New TableCell
                Cel.ColumnSpan = 3
                ' The total of the shown rows is compared with the line quantity. 100 against 100
                ' shows green, while 80 against 100 shows red with (80.00/100.00), formatted N2 in
                ' the current culture.
                If QuantitaRigaRiferimento = QuantitaGenerata Then
                    Cel.CssClass = "GreenCell"
                    Cel.Text = Language("etichettesufficienti")
                Else
                    Cel.CssClass = "BoldRedCell"
                    Cel.Text = Language("at_etichettenonsufficienti") & " (" & QuantitaGenerata.ToString("N2") & "/" & QuantitaRigaRiferimento.ToString("N2") & ")"
                End If
                Cel.VerticalAlign = VerticalAlign.Top
                Row.Cells.Add(Cel)

                'Aggiungi etichette
                Cel = New TableCell
                Cel.ColumnSpan = 2
                Cel.HorizontalAlign = HorizontalAlign.Right
                ' The add-labels button appears only for generated labels whose total differs
                ' from the line quantity. It sends no new-row quantity or lot: AggiungiEtichette
                ' reads neither, and print mode draws no insert row below.
                If QuantitaRigaRiferimento <> QuantitaGenerata Then
                    If ListaEtichette.Count > 0 Then

                        Dim ButtonPick3 As New System.Web.UI.HtmlControls.HtmlInputButton
                        ButtonPick3.Attributes.Add("class", "ButtonBlue")
                        LinkPressione = "app=" & JsApp
                        LinkPressione &= "&page=" & JsPage
                        LinkPressione &= "&azione=" & JsAzione
                        LinkPressione &= "&azione2=aggiungietichette"

                        ' Here tabattuale is appended after GeneraUrl_EtichettePerRigaDocumento
                        ' has handled the link, whereas the capacity-row buttons add it before.
                        GeneraUrl_EtichettePerRigaDocumento(LinkPressione, False, True)
                        LinkPressione &= "&tabattuale=" & TabAttuale
                        ButtonPick3.Attributes.Add("onclick", "AjaxExecute('" & LinkPressione & "','" & JsContainer2 & "','POST','windownuovaetichettaperrigadocumento',false)")
                        If Language.ContainsKey("aggiunginuoveetichette") Then
                            ButtonPick3.Value = Language("aggiunginuoveetichette")
                        Else
                            ButtonPick3.Value = "aggiunginuoveetichette"
                        End If

                        Cel.Controls.Add(ButtonPick3)
                    End If
                End If
                Cel.VerticalAlign = VerticalAlign.Top
                Row.Cells.Add(Cel)
                Tab.Rows.Add(Row)


                ' The insert row is offered when the request is not read-only, and in print mode
                ' only while nothing is generated.
                If Request("sololettura") <> "true" AndAlso Not (Request("modalita") = "stampa" AndAlso ListaEtichette.Count > 0) Then

                    Row = New TableRow
                    Cel = New TableCell
                    Cel.Width = Unit.Pixel(320)

                    Cel.CssClass = "BlueCell"
                    Cel.Text = Language("inseriscinuovaetichetta")
                    Row.Cells.Add(Cel)

                    Cel = New TableCell
                    Cel.Width = Unit.Pixel(200)
                    Dim TextNuovaEtichetta As New TextBox
                    TextNuovaEtichetta.ID = "TextNuovaEtichetta"
                    TextNuovaEtichetta.CssClass = "InputWhite"
                    TextNuovaEtichetta.Width = Unit.Percentage(90)

                    TextNuovaEtichetta.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                    Cel.Controls.Add(TextNuovaEtichetta)
                    Row.Cells.Add(Cel)

                    'Area dedicata al ricercaimento del lotto
                    'Qui e' dove faremo il ricercaimento del lotto


                    'Intestazione lotto
                    Cel = New TableCell
                    Cel.Width = Unit.Pixel(80)
                    Cel.CssClass = "BlueCell"
                    ' Lotto
                    If ColonnaLotto Then Cel.Text = "Lotto"

                    Row.Cells.Add(Cel)

                    Cel = New TableCell
                    Cel.Width = Unit.Pixel(250)
                    Cel.CssClass = "BlueCell"
                    If ColonnaLotto Then
                        ' Lotto

                        Dim RicercaLotto As New PopUpRicerca.PopupRicerca(Login, "RicercaLotto", "dt_lotti_head", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                        ' The popup lists only lot headers whose CHIAVE is among the collected lot
                        ' keys, so "12,15" becomes CHIAVE IN('12','15').
                        RicercaLotto.Filter = "CHIAVE IN('" & ChiaveLottoString.Replace(",", "','") & "')"
                        RicercaLotto.CodeField = "CHIAVE"
                        RicercaLotto.DescriptionField = "DESCRIZIONE"
                        RicercaLotto.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.Codice
                        Cel.Controls.Add(RicercaLotto)
                    End If
                    Row.Cells.Add(Cel)

                    'Cela Add etichette
                    Cel = New TableCell
                    Dim ButtonPick = New System.Web.UI.HtmlControls.HtmlInputButton
                    ButtonPick.Attributes.Add("class", "ButtonAdd")
                    LinkPressione = "app=" & JsApp
                    LinkPressione &= "&page=" & JsPage
                    LinkPressione &= "&azione=" & JsAzione
                    'Se ci sono delle etichette generate
                    'inserisco la riga
                    If ListaEtichette.Count > 0 Then
                        LinkPressione &= "&azione2=nuovariga"
                    Else
                        'Se non ho alcuna etichetta generata
                        LinkPressione &= "&azione2=nuovarigainsospeso"
                        'Devo inserire la capacita' delle etichette per 
                        'avvertire la Pagina.aspx che la Get_QryString
                        'deve chiamare il metodo x visualizza/salva l'etichetta 
                        LinkPressione &= "&capacitaetichette='+ $('" & Me.ClientID & "_TextEtichette').value +'"
                    End If
                    LinkPressione &= "&quantita='+ $('" & Me.ClientID & "_TextNuovaEtichetta').value +'"
                    'Devo individuare il lotto da inserire
                    If ColonnaLotto Then LinkPressione &= "&lotto='+ $('" & Me.ClientID & "_RicercaLotto_Hidden').value +'"
                    GeneraUrl_EtichettePerRigaDocumento(LinkPressione, False, True)

                    LinkPressione &= "&tabattuale=" & TabAttuale

                    ButtonPick.Attributes.Add("onclick", "AjaxExecute('" & LinkPressione & "','" & JsContainer2 & "','POST','windownuovaetichettaperrigadocumento',false)")

                    Cel.Controls.Add(ButtonPick)
                    Row.Cells.Add(Cel)

                    Tab.Rows.Add(Row)

                End If

                EtichetteGrid.Footer = Tab

            End If


            ' The connection is closed here on success, and the Finally block covers the failure
            ' path.
            ConnessioneDiLavoro.Close()

        Catch Err As Exception

            ' Errors are logged with the current user and swallowed, so the caller receives no
            ' exception.
            Utility.LogRecord(Err, Login.Utente)
            ' Rollback runs only for a transaction that was started and not yet committed, judged
            ' by its Connection still being set.
            If TransazioneDiLavoro IsNot Nothing AndAlso TransazioneDiLavoro.Connection IsNot Nothing Then TransazioneDiLavoro.Rollback()


        Finally

            'Chiudo la connessione al database
            If ConnessioneDiLavoro.State <> ConnectionState.Closed Then
                ConnessioneDiLavoro.Close()
            End If

        End Try

    End Sub

#End Region


#End Region

End Class
