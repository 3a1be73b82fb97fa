' Builds one sales-order line value from the record currently exposed by an enumerator over
' order-line data, reading each column by name into the matching field of a RigaOrdine. Four
' progress columns arrive as one-letter codes and are mapped to Avanzamento values, and a text
' flag is parsed into Saldato. An optional list of notes is attached as a shallow copy. Any
' exception during the copy is logged against the current login user, and the caller receives
' Nothing instead of a partly filled line.
Partial Public Class FunzioniOrdiniVendita

    ''' <summary>
    ''' RigheDati must already be positioned on a record by a successful MoveNext, because only
    ''' Current is read and the enumerator is never advanced here; the method reads one record per
    ''' call and leaves iteration to the caller, who should test the result for Nothing.
    ''' </summary>
    Public Function RiempiStrutturaRigaOrdine(ByVal RigheDati As IEnumerator, ByVal ArrayNote As ArrayList) As FunzioniOrdiniVendita.RigaOrdine
        Try
            Dim RigaOrdine As RigaOrdine = Nothing
            ' Current is typed as Object, so each indexed read by column name is resolved at run
            ' time; a wrong key or an unconvertible value raises an exception that ends in the
            ' Catch below.
            RigaOrdine.Chiave = RigheDati.Current("CHIAVE")
            RigaOrdine.Ordinamento = RigheDati.Current("ORDINAMENTO")
            RigaOrdine.ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")
            RigaOrdine.NumeroOrdine = RigheDati.Current("NUMEROORDINE")
            RigaOrdine.DataOrdine = RigheDati.Current("DATAORDINE")
            RigaOrdine.TipoProdotto = RigheDati.Current("TIPOPRODOTTO")
            ' Field and column names do not always match (CodiceCliente comes from ELEMENTO,
            ' Riferimenti from RIFERIMENTICLIENTE, UMVendita from UMVEN), so renaming a column in
            ' the source query means updating the key string here, not the field name.
            RigaOrdine.CodiceCliente = RigheDati.Current("ELEMENTO")
            RigaOrdine.ClienteFatturazione = RigheDati.Current("CLIENTEFATTURAZIONE")
            RigaOrdine.Valuta = RigheDati.Current("VALUTA")
            RigaOrdine.CausaleVendita = RigheDati.Current("CAUSALE")
            RigaOrdine.TipoRiga = RigheDati.Current("TIPORIGA")
            RigaOrdine.Magazzino = RigheDati.Current("MAGAZZINO")
            RigaOrdine.DataConsegnaRichiesta = RigheDati.Current("DATACONSEGNARICHIESTA")
            RigaOrdine.DataConsegnaConfermata = RigheDati.Current("DATACONSEGNACONFERMATA")
            RigaOrdine.PrimaDataConsegnaConfermata = RigheDati.Current("PRIMADATACONSEGNACONFERMATA")
            RigaOrdine.DataCreazioneRiga = RigheDati.Current("DATACREAZIONERIGA")
            RigaOrdine.Prodotto = RigheDati.Current("CODICEARTICOLO")
            RigaOrdine.DescrizioneProdotto = RigheDati.Current("DESCRIZIONEARTICOLO")
            RigaOrdine.UnitaMisura = RigheDati.Current("UM")
            RigaOrdine.Quantita = RigheDati.Current("QUANTITA")
            RigaOrdine.Prezzo = RigheDati.Current("PREZZO")
            RigaOrdine.Sconto1 = RigheDati.Current("SCONTO1")
            RigaOrdine.Sconto2 = RigheDati.Current("SCONTO2")
            RigaOrdine.Sconto3 = RigheDati.Current("SCONTO3")
            RigaOrdine.Sconto4 = RigheDati.Current("SCONTO4")
            RigaOrdine.Sconto5 = RigheDati.Current("SCONTO5")
            RigaOrdine.Sconto6 = RigheDati.Current("SCONTO6")
            RigaOrdine.Sconto7 = RigheDati.Current("SCONTO7")
            RigaOrdine.Sconto8 = RigheDati.Current("SCONTO8")
            RigaOrdine.Sconto9 = RigheDati.Current("SCONTO9")
            RigaOrdine.ScontoNC = RigheDati.Current("SCONTONC")
            RigaOrdine.Riferimenti = RigheDati.Current("RIFERIMENTICLIENTE")
            RigaOrdine.DataRiferimenti = RigheDati.Current("DATARIFERIMENTICLIENTE")
            RigaOrdine.ChiaveOfferta = RigheDati.Current("CHIAVEOFFERTA")
            RigaOrdine.ChiaveRigaOfferta = RigheDati.Current("CHIAVERIGAOFFERTA")
            RigaOrdine.CodiceIva = RigheDati.Current("CODICEIVA")
            RigaOrdine.UtenteProprietario = RigheDati.Current("UTENTEPROPRIETARIO")
            RigaOrdine.QuantitaAllestimento = RigheDati.Current("QUANTITAALLESTIMENTO")
            ' Concatenating with an empty string turns Nothing or DBNull into text before trimming
            ' and upper-casing, so " p " becomes "P" and maps to Parziale, while blank or unknown
            ' codes fall back to NonIniziata rather than failing.
            Select Case (RigheDati.Current("AVANZAMENTOALLESTIMENTO") & "").ToString.Trim.ToUpper
                Case "N"
                    RigaOrdine.AvanzamentoAllestimento = Avanzamento.NonIniziata
                Case "P"
                    RigaOrdine.AvanzamentoAllestimento = Avanzamento.Parziale
                Case "C"
                    RigaOrdine.AvanzamentoAllestimento = Avanzamento.Completata
                Case Else
                    RigaOrdine.AvanzamentoAllestimento = Avanzamento.NonIniziata
            End Select
            RigaOrdine.DataAllestimento = RigheDati.Current("DATAALLESTIMENTO")
            RigaOrdine.QuantitaBollettazione = RigheDati.Current("QUANTITABOLLETTAZIONE")
            ' Uses the same N/P/C decoding as the fitting-out status, with NonIniziata as the
            ' default for blank or unrecognised codes.
            Select Case (RigheDati.Current("AVANZAMENTOBOLLETTAZIONE") & "").ToString.Trim.ToUpper
                Case "N"
                    RigaOrdine.AvanzamentoBollettazione = Avanzamento.NonIniziata
                Case "P"
                    RigaOrdine.AvanzamentoBollettazione = Avanzamento.Parziale
                Case "C"
                    RigaOrdine.AvanzamentoBollettazione = Avanzamento.Completata
                Case Else
                    RigaOrdine.AvanzamentoBollettazione = Avanzamento.NonIniziata
            End Select
            RigaOrdine.DataBollettazione = RigheDati.Current("DATABOLLETTAZIONE")
            RigaOrdine.QuantitaFatturazione = RigheDati.Current("QUANTITAFATTURAZIONE")
            ' Uses the same N/P/C decoding for invoicing progress, with the same NonIniziata
            ' fallback.
            Select Case (RigheDati.Current("AVANZAMENTOFATTURAZIONE") & "").ToString.Trim.ToUpper
                Case "N"
                    RigaOrdine.AvanzamentoFatturazione = Avanzamento.NonIniziata
                Case "P"
                    RigaOrdine.AvanzamentoFatturazione = Avanzamento.Parziale
                Case "C"
                    RigaOrdine.AvanzamentoFatturazione = Avanzamento.Completata
                Case Else
                    RigaOrdine.AvanzamentoFatturazione = Avanzamento.NonIniziata
            End Select
            RigaOrdine.DataFatturazione = RigheDati.Current("DATAFATTURAZIONE")
            RigaOrdine.Capozona = RigheDati.Current("CAPOZONA")
            RigaOrdine.ProvvigioneCapozona = RigheDati.Current("PROVVIGIONECAPOZONA")
            RigaOrdine.Agente = RigheDati.Current("AGENTE")
            RigaOrdine.ProvvigioneAgente = RigheDati.Current("PROVVIGIONEAGENTE")
            RigaOrdine.Negozio = RigheDati.Current("NEGOZIO")
            RigaOrdine.ProvvigioneNegozio = RigheDati.Current("PROVVIGIONENEGOZIO")
            RigaOrdine.Promozione = RigheDati.Current("PROMOZIONE")
            RigaOrdine.QuantitaApprovigionamento = RigheDati.Current("QUANTITAAPPROVIGIONATA")
            ' Only the supply progress also accepts "T", which maps to Transito; in the other
            ' three progress columns a "T" would fall to NonIniziata.
            Select Case (RigheDati.Current("AVANZAMENTOAPPROVIGIONAMENTO") & "").ToString.Trim.ToUpper
                Case "N"
                    RigaOrdine.AvanzamentoApprovigionamento = Avanzamento.NonIniziata
                Case "P"
                    RigaOrdine.AvanzamentoApprovigionamento = Avanzamento.Parziale
                Case "C"
                    RigaOrdine.AvanzamentoApprovigionamento = Avanzamento.Completata
                Case "T"
                    RigaOrdine.AvanzamentoApprovigionamento = Avanzamento.Transito
                Case Else
                    RigaOrdine.AvanzamentoApprovigionamento = Avanzamento.NonIniziata
            End Select
            RigaOrdine.DataApprovigionamento = RigheDati.Current("DATAAPPROVIGIONAMENTO")
            RigaOrdine.DistintaBase = RigheDati.Current("DISTINTABASE")
            ' Saldato starts as False, so a null or blank SALDATO column leaves the line
            ' unsettled.
            RigaOrdine.Saldato = False
            If ((RigheDati.Current("SALDATO") & "").trim <> "") Then
                ' Boolean.Parse accepts only "True" or "False", in any case and with surrounding
                ' spaces; a value such as "1" or "S" throws FormatException, and the whole line is
                ' then discarded through the Catch.
                RigaOrdine.Saldato = Boolean.Parse(RigheDati.Current("SALDATO"))
            End If
            RigaOrdine.Coupon = RigheDati.Current("COUPON")
            RigaOrdine.Commessa = RigheDati.Current("COMMESSA")
            RigaOrdine.Sollecito = RigheDati.Current("SOLLECITO")
            RigaOrdine.Omaggio = RigheDati.Current("OMAGGIO")


            ' ArrayList.Clone makes a shallow copy, so later adds or removes on the caller's list
            ' do not affect this line, but the note objects themselves stay shared; with no list,
            ' ListaNote keeps its default.
            If (Not ArrayNote Is Nothing) Then RigaOrdine.ListaNote = ArrayNote.Clone()

            RigaOrdine.ChiaveOrdPrgOri = RigheDati.Current("CHIAVEORDPRGORI")
            RigaOrdine.ChiaveRigaPrgOri = RigheDati.Current("CHIAVERIGAPRGORI")
            RigaOrdine.AvanQtaConfPrg = RigheDati.Current("AVANQTACONFPRG")
            RigaOrdine.UtenteImmissione = RigheDati.Current("UTENTEIMMISSIONE")
            RigaOrdine.DataImmissione = RigheDati.Current("DATAIMMISSIONE")
            RigaOrdine.DataAcquisizione = RigheDati.Current("DATAACQUISIZIONE")
            RigaOrdine.DataSpedizione = RigheDati.Current("DATASPEDIZIONE")
            RigaOrdine.DataXAppr = RigheDati.Current("DATAXAPPR")
            RigaOrdine.Consorzio = RigheDati.Current("CONSORZIO")
            RigaOrdine.Associazione = RigheDati.Current("ASSOCIAZIONE")
            RigaOrdine.AreaManager = RigheDati.Current("AREAMANAGER")
            RigaOrdine.VaTot = RigheDati.Current("VATOT")
            RigaOrdine.cambio = RigheDati.Current("CAMBIO")
            RigaOrdine.VaTotVA = RigheDati.Current("VATOTVA")
            RigaOrdine.RicalcoloPrzNetto = RigheDati.Current("RICALCOLOPRZNETTO")
            RigaOrdine.QtaDisp = RigheDati.Current("QTADISP")
            ' These two columns are checked for DBNull explicitly, so a null proposal note or date
            ' leaves the field at its default instead of being assigned.
            If Not RigheDati.Current("NOTAPROPOSTA") Is DBNull.Value Then RigaOrdine.NotaProposta = RigheDati.Current("NOTAPROPOSTA")
            If Not RigheDati.Current("DATAPROPOSTA") Is DBNull.Value Then RigaOrdine.DataProposta = RigheDati.Current("DATAPROPOSTA")
            RigaOrdine.Priorita = RigheDati.Current("PRIORITA")
            RigaOrdine.dataDispR = RigheDati.Current("DATADISPR")
            RigaOrdine.dataDispO = RigheDati.Current("DATADISPO")
            RigaOrdine.DataConsegnaStampa = RigheDati.Current("DATACONSEGNASTAMPA")
            RigaOrdine.NumConsegne = RigheDati.Current("NUMCONSEGNE")
            RigaOrdine.calcScMag = RigheDati.Current("CALCSCMAG")
            RigaOrdine.KKit = RigheDati.Current("KKIT")
            RigaOrdine.MegaCons = RigheDati.Current("MEGACONS")
            RigaOrdine.UMVendita = RigheDati.Current("UMVEN")
            RigaOrdine.QuantitaVendita = RigheDati.Current("QTAVEN")
            RigaOrdine.PrezzoVendita = RigheDati.Current("PRZVEN")
            RigaOrdine.EsenteConai = RigheDati.Current("ESENTECONAI")
            RigaOrdine.Variazioni = RigheDati.Current("VARIAZIONI")
            RigaOrdine.ProporzionaValoreSuFatt = RigheDati.Current("PROPORZIONAVALORESUFATT")
            RigaOrdine.MegaAssociazione = RigheDati.Current("MEGAASSOCIAZIONE")
            RigaOrdine.PrezzoNettoListino = RigheDati.Current("PRZNETTOLISTINO")
            RigaOrdine.QtaPrimaRichiesta = RigheDati.Current("QTAPRIMARICH")
            ' Reached only if every column above was read and converted without error.
            Return RigaOrdine
        Catch ex As Exception
            ' The error is recorded together with the current login user before Nothing is
            ' returned, so the caller sees only Nothing and the log holds the cause.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
