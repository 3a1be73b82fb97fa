' Turns a supplier's in-transit delivery-note rows into real delivery-note rows under one header,
' inside one ODBC transaction. The overloads form a chain: the one taking only a header key opens
' its own connections and transaction, while the others run on the caller's connections, load the
' header by key, load its in-transit rows by note number and supplier, and pass the list to the
' overload that does the work. CreaNuovaDDTDaRigheInTransito first creates and reloads a header,
' then enters the same chain with a row list supplied by the caller. Every overload logs failures
' and returns False or -1 instead of throwing, so only whoever owns the transaction decides
' whether partial writes are kept.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports Siberix.ReportWriter

Partial Public Class FunzioniDDTFornitore

#Region "RIGHE DDT NASCOSTE?"
    ''' <summary>
    ''' Returns the new header key, or -1 when any step fails. Header creation and row conversion
    ''' share DBdataTran, but nothing is rolled back here, so a caller receiving -1 must roll back
    ''' itself. The fixed blank and zero arguments fill header fields that this path does not take
    ''' as parameters.
    ''' </summary>
    Public Function CreaNuovaDDTDaRigheInTransito(ByRef dbSys As OdbcConnection, ByRef DBdataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, RigheDDTInTransito As ArrayList, NumeroDDT As String, DataDDT As Integer, Fornitore As String, Causale As String, MagazzinoOrigine As String, MagazzinoDestinazione As String, Triangolazione As Triangolazione, CodiceFornitoreTriangolazione As String, DataMovimenti As Integer, DataConsegnaRichiestaTriangolazione As Integer, ValutaTriangolazione As String, RifermentiTriangolazione As String, DataRiferimentiTriangolazione As Integer, ModalitaPagamento As String, DataArrivo As Integer, DataArrivoEffettiva As Integer, NotaSpedizione As String, MaterialeInEntrata As MaterialeInEntrata, modCons As String, modSped As String, magaArrivoMerce As String, dataAccettazione As String, magaAccettazione As String, numSpedizione As String, idTrasporto As String, Colli As Decimal, Pallet As Decimal, ColliSfusi As Decimal) As Integer
        Try

            'CREA TESTATA
            Dim ChiaveDDT As Integer = CreaTestataDDTFornitore(DBdata, DBdataTran, NumeroDDT, DataDDT, Fornitore, Causale, MagazzinoOrigine, MagazzinoDestinazione, Triangolazione, CodiceFornitoreTriangolazione, DataMovimenti, ModalitaPagamento, "", "", DataArrivo, DataArrivoEffettiva, NotaSpedizione, MaterialeInEntrata, modCons, modSped, magaArrivoMerce, 0, dataAccettazione, magaAccettazione, numSpedizione, idTrasporto, Colli, Pallet, ColliSfusi)
            If ChiaveDDT <= 0 Then Throw New Exception("er_CreaTestataDDTFornitore_" & NumeroDDT)

            'RECUPERA TESTATA
            Dim DDT As TestataDDTFornitore = RecuperaTestataDDTFornitore(DBdata, DBdataTran, ChiaveDDT)
            ' Reloading by the new key gives the later steps the header as stored within the same
            ' transaction, not just the arguments; a key of zero or less means it could not be
            ' read back.
            If DDT.Chiave <= 0 Then Throw New Exception("er_CHIAVEDDT_" & NumeroDDT)

            'STORNA RIGHE DDT IN TRANSITO E INSERISCE RIGHE DDT
            Dim ListaKTicketLegatePerNotifica As New ArrayList
            ' The ticket list is local, so any keys collected into it during the conversion are
            ' dropped when this method returns.
            If Not DaRigheInTransitoARigheDDT(dbSys, DBdataRead, DBdata, DBdataTran, DDT, RigheDDTInTransito, Triangolazione, DataConsegnaRichiestaTriangolazione, ValutaTriangolazione, RifermentiTriangolazione, DataRiferimentiTriangolazione, ListaKTicketLegatePerNotifica) Then Throw New Exception("er_DaRigheInTransitoARigheDDT_" & NumeroDDT)

            Return ChiaveDDT
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Self-contained entry point: two connections to the company database, one transactional and
    ''' one for reads, plus one to the database at Login.DBString, which is handed on as dbSys for
    ''' parameter lookups. Every write in the chain commits or rolls back as a unit.
    ''' </summary>
    Public Function DaRigheInTransitoARigheDDT(ChiaveDDT As Integer, Triangolazione As Triangolazione, DataConsegnaRichiestaTriangolazione As Integer, ValutaTriangolazione As String, RifermentiTriangolazione As String, DataRiferimentiTriangolazione As Integer, ByRef ListaKTicketLegatePerNotifica As ArrayList) As Boolean
        Dim dbAziendaTran As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Dim dbAziendaRead As New OdbcConnection
        Dim DBread As New OdbcConnection
        Try

            dbAziendaTran.ConnectionString = Login.DBAziendaString
            dbAziendaTran.Open()
            DBTran = dbAziendaTran.BeginTransaction()

            dbAziendaRead.ConnectionString = Login.DBAziendaString
            dbAziendaRead.Open()

            DBread.ConnectionString = Login.DBString
            DBread.Open()

            If Not DaRigheInTransitoARigheDDT(DBread, dbAziendaRead, dbAziendaTran, DBTran, ChiaveDDT, Triangolazione, DataConsegnaRichiestaTriangolazione, ValutaTriangolazione, RifermentiTriangolazione, DataRiferimentiTriangolazione, ListaKTicketLegatePerNotifica) Then Throw New Exception("er_DaRigheInTransitoARigheDDT")

            DBTran.Commit()
            dbAziendaTran.Close()
            dbAziendaRead.Close()
            DBread.Close()
            Return True
        Catch ex As Exception
            ' DBTran is still Nothing when opening the connection or starting the transaction
            ' failed, so in that case only logging happens.
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' On success the connections were already closed and these checks skip them; on
            ' failure they close whatever is still open.
            If dbAziendaTran.State <> ConnectionState.Closed Then dbAziendaTran.Close()
            If dbAziendaRead.State <> ConnectionState.Closed Then dbAziendaRead.Close()
            If DBread.State <> ConnectionState.Closed Then DBread.Close()
        End Try
    End Function

    Public Function DaRigheInTransitoARigheDDT(ByRef dbSys As OdbcConnection, ByRef DBdataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveDDT As Integer, Triangolazione As Triangolazione, DataConsegnaRichiestaTriangolazione As Integer, ValutaTriangolazione As String, RifermentiTriangolazione As String, DataRiferimentiTriangolazione As Integer, ByRef ListaKTicketLegatePerNotifica As ArrayList) As Boolean
        Try

            'RECUPERA TESTATA DDT
            Dim DDT As TestataDDTFornitore = RecuperaTestataDDTFornitore(DBdata, DBdataTran, ChiaveDDT)
            ' A header key of zero or less means the header was not found for ChiaveDDT.
            If DDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTFornitore")

            If Not DaRigheInTransitoARigheDDT(dbSys, DBdataRead, DBdata, DBdataTran, DDT, Triangolazione, DataConsegnaRichiestaTriangolazione, ValutaTriangolazione, RifermentiTriangolazione, DataRiferimentiTriangolazione, ListaKTicketLegatePerNotifica) Then Throw New Exception("er_DaRigheInTransitoARigheDDT")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function DaRigheInTransitoARigheDDT(ByRef dbSys As OdbcConnection, ByRef DBdataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, DDT As TestataDDTFornitore, Triangolazione As Triangolazione, DataConsegnaRichiestaTriangolazione As Integer, ValutaTriangolazione As String, RifermentiTriangolazione As String, DataRiferimentiTriangolazione As Integer, ByRef ListaKTicketLegatePerNotifica As ArrayList) As Boolean
        Try

            'RECUPERA RIGHE DDT IN TRANSITO
            Dim RigheDDTInTransito As ArrayList = RecuperaRigheDDTFornitoreInTransito(DBdata, DBdataTran, DDT.NumeroDDT, DDT.Fornitore, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "", "", "", "", "")

            ' The rows to convert are looked up through the header's note number and supplier
            ' rather than through its key.
            If Not DaRigheInTransitoARigheDDT(dbSys, DBdataRead, DBdata, DBdataTran, DDT, RigheDDTInTransito, Triangolazione, DataConsegnaRichiestaTriangolazione, ValutaTriangolazione, RifermentiTriangolazione, DataRiferimentiTriangolazione, ListaKTicketLegatePerNotifica) Then Throw New Exception("er_DaRigheInTransitoARigheDDT_" & DDT.Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Worker overload: for each in-transit row it gathers linked withdrawals, picks the booking
    ''' warehouse, converts the price, inserts the real row with its notes, deletes the in-transit
    ''' row and, for triangulation, adds a work-order row. Afterwards it writes the collected serial
    ''' strings to the header and updates the progress of every order header touched. The first
    ''' failure stops everything and returns False.
    ''' </summary>
    Public Function DaRigheInTransitoARigheDDT(ByRef dbSys As OdbcConnection, ByRef DBdataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, DDT As TestataDDTFornitore, RigheDDTInTransito As ArrayList, Triangolazione As Triangolazione, DataConsegnaRichiestaTriangolazione As Integer, ValutaTriangolazione As String, RifermentiTriangolazione As String, DataRiferimentiTriangolazione As Integer, ByRef ListaKTicketLegatePerNotifica As ArrayList) As Boolean
        Try

            'UTILITY
            Dim FunzioniOrd As New FunzioniOrdiniContoLavoro(Login)
            Dim FunzQualita As New FunzioniControlloQualita(Login)
            Dim FunzOrdAcquisto As New FunzioniOrdiniAcquisto(Login)
            Dim FunzCespiti As New FunzioniCespiti(Login)
            Dim FunzioniTick As New FunzioniTicket(Login, Nothing)

            'AZIENDA UTILIZZA IL CONCETTO DI DITTA?
            Dim UsaDitta As Boolean = True
            ' UsaDitta defaults to True and changes only when the parameter is present and
            ' non-empty; Boolean.Parse throws on anything but true or false in any letter case,
            ' which makes the whole conversion return False.
            Dim ParamCespiti As Dictionary(Of String, String) = Utility.GetParameters(dbSys, "GestioneCespiti", "", True)
            If ParamCespiti.ContainsKey("USADITTA") AndAlso ParamCespiti.Item("USADITTA") <> "" Then
                UsaDitta = Boolean.Parse(ParamCespiti.Item("USADITTA"))
            End If
            Dim ParOrdAcq As Dictionary(Of String, String) = Utility.GetParameters(dbSys, "GestioneOrdiniAcquisto", "", True)

            Dim UsaDittaOrdini As Boolean = True
            ' The same ticket parameter set also supplies the language override read just below.
            Dim param As Dictionary(Of String, String) = Utility.GetParameters(dbSys, "GestioneTicket", "", True)
            If param.ContainsKey("USADITTA") AndAlso param.Item("USADITTA") <> "" Then
                UsaDittaOrdini = Boolean.Parse(param.Item("USADITTA"))
            End If

            'RECUPERA PARAMETRI AZIENDALI
            Dim CodLinguaAziendaInLavorazSess As String = Me.Login.Lingua
            ' A non-blank CODLINGUAATTIVITALINK replaces the user's language when choosing which
            ' dictionary file to load.
            If param.ContainsKey("CODLINGUAATTIVITALINK") AndAlso If(param.Item("CODLINGUAATTIVITALINK"), "").Trim <> "" Then
                CodLinguaAziendaInLavorazSess = param.Item("CODLINGUAATTIVITALINK")
            End If
            ' The dictionary is passed unchanged into every row insert.
            Dim Dictionary As Dictionary(Of String, String) = Me.Utility.GetDictionary(CodLinguaAziendaInLavorazSess, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")
            Dim ParamOrdine As Dictionary(Of String, String) = Me.Utility.GetParameters(dbSys, "GestioneOrdiniContoLavoro", "", True)

            Dim ListaKTestateOrdiniAcquisto As New ArrayList
            Dim ListaKTestateOrdiniContoLavoro As New ArrayList
            Dim stringa As String = ""
            Dim stringaOrdiniAcquisto As String = ""
            Dim StringaSerial As String = ""

            'RECUPERA PARAMETRI CAUSALE ACQUISTO
            Dim ObjFunzAngrafiche As New FunzioniAnagrafiche(Login)
            Dim CausaleLetta As FunzioniAnagrafiche.CausaleAcquisto = ObjFunzAngrafiche.RecuperaCausaleAcquisto(DBdataRead, DDT.Causale)
            ' An empty code means the causal was not found; its TipoCausale decides below whether
            ' return withdrawals are collected.
            If CausaleLetta.Codice = "" Then Throw New Exception("er_RecuperaCausaleAcquisto_" & DDT.Causale)

            Dim ObjModSped As New FunzioniAnagrafiche.ModSpedizione
            ' Without a shipping mode ObjModSped stays a fresh instance, and its MagazzinoDefault
            ' is then the last fallback for the booking warehouse.
            If DDT.modSped <> "" Then
                ObjModSped = ObjFunzAngrafiche.RecuperaModSpedizione(DBdataRead, DDT.modSped)
                If If(ObjModSped.Codice, "").Trim = "" Then Throw New Exception("er_objModSped_" & DDT.modSped)
            End If

            'INSERIMENTO RIGHE DDT
            Dim ListaCommesseToRefresh As New Hashtable
            Dim ListaOdPToRefresh As New Hashtable
            ' Rows are processed in list order; order headers, serial strings, the ticket list and
            ' the refresh tables accumulate across rows.
            For Each RigaDDTInTransito As RigaDDTInTransito In RigheDDTInTransito

                ' Both withdrawal lists are rebuilt for each row, so withdrawals never carry over
                ' to the next row.
                Dim ListaPrelievi As New ArrayList
                Dim ListaRientriPrelievi As New ArrayList
                ' Applies only to work-order rows not coming from a pre-note and having both an
                ' order key and an order-row key; withdrawals are gathered for every bill of
                ' materials of that order row, filtered by origin warehouse and in-transit row
                ' key.
                If RigaDDTInTransito.ChiaveRigaPrebolla = 0 AndAlso RigaDDTInTransito.TipoOrdine = TipoOrdine.OrdineContoLavoro AndAlso RigaDDTInTransito.ChiaveOrdine > 0 AndAlso RigaDDTInTransito.ChiaveRigaOrdine > 0 Then
                    'OC
                    Dim ListaDistinte As ArrayList = FunzioniOrd.RecuperaDistinteRigaOrdineContoLavoro(DBdata, DBdataTran, RigaDDTInTransito.ChiaveRigaOrdine, "")
                    For Each DistintaOrdine As FunzioniOrdiniContoLavoro.DistintaRigaOrdineContoLavoro In ListaDistinte
                        For Each Prelievo As FunzioniControlloQualita.Prelievo In FunzQualita.RecuperaPrelievi(DBdata, DBdataTran, PWKernel.FunzioniControlloQualita.TipoDestinazionePrelievo.ScaricoComponentiImpiegatiDaTerzistaInTransito, DistintaOrdine.Chiave, RigaDDTInTransito.MagazzinoOrigine, RigaDDTInTransito.Chiave)
                            ListaPrelievi.Add(Prelievo)
                        Next
                    Next
                ElseIf CausaleLetta.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoFornitore OrElse CausaleLetta.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoForFatt Then
                    ' For return-receipt causals the withdrawals are looked up by the in-transit
                    ' row key itself and go to the return list instead.
                    For Each Prelievo As FunzioniControlloQualita.Prelievo In FunzQualita.RecuperaPrelievi(DBdata, DBdataTran, PWKernel.FunzioniControlloQualita.TipoDestinazionePrelievo.PrelievoDaTerzistaInTransito, RigaDDTInTransito.Chiave, RigaDDTInTransito.MagazzinoOrigine, RigaDDTInTransito.Chiave)
                        ListaRientriPrelievi.Add(Prelievo)
                    Next
                End If

                'MAGAZZINO DI ARRIVO MERCE / MAGAZZINO DI ACCETTAZIONE MERCE
                Dim MagazzinoPrenotazione As String = RigaDDTInTransito.MagazzinoDestinazione
                ' The row's destination warehouse is the default. Goods "in arrival" use the
                ' header's arrival warehouse and goods "in acceptance" the acceptance warehouse;
                ' for example, an in-arrival header with a blank arrival warehouse falls through
                ' to the shipping mode's default, not back to the row destination.
                Select Case DDT.MaterialeInEntrata
                    Case MaterialeInEntrata.InArrivo
                        MagazzinoPrenotazione = DDT.magaArrivoMerce
                    Case MaterialeInEntrata.InAccettazione
                        MagazzinoPrenotazione = DDT.MagaAccettazione
                End Select
                If If(MagazzinoPrenotazione, "").Trim = "" Then
                    MagazzinoPrenotazione = ObjModSped.MagazzinoDefault
                End If

                Dim CostoOriginale As Decimal = RigaDDTInTransito.Prezzo
                Dim CostoVal As Decimal = CostoOriginale
                Dim CambioApplicato As Decimal = 1
                ' Conversion runs only for a non-blank currency different from the company's;
                ' otherwise CostoVal equals the original price and the rate stays 1.
                If RigaDDTInTransito.Valuta <> "" AndAlso RigaDDTInTransito.Valuta <> Login.ValutaAzienda Then
                    'RECUPERO CAMBIO E VALORIZZO LE COLONNE VALUTE
                    CostoVal = Me.Utility.CambioValuta(DBdataRead, Login.ValutaAzienda, RigaDDTInTransito.Valuta, RigaDDTInTransito.DataDDT, CostoOriginale, CambioApplicato)
                    ' A zero rate after the conversion call means no usable exchange rate for the
                    ' row's note date, and the conversion fails.
                    If CambioApplicato = 0 Then Throw New Exception("er_CambioUtilizzato")
                End If

                ' SaldaRigaOrdine is True only for the first row of each order header, separately
                ' per order type; rows on purchase orders 10, 10 and 12 give True, False, True.
                ' The key lists also drive the single progress update per header after the loop.
                Dim SaldaRigaOrdine As Boolean = False
                If RigaDDTInTransito.ChiaveOrdine > 0 AndAlso RigaDDTInTransito.TipoOrdine = TipoOrdine.OrdineAcquisto Then
                    If Not ListaKTestateOrdiniAcquisto.Contains(RigaDDTInTransito.ChiaveOrdine) Then
                        SaldaRigaOrdine = True
                        ListaKTestateOrdiniAcquisto.Add(RigaDDTInTransito.ChiaveOrdine)
                    End If
                ElseIf RigaDDTInTransito.ChiaveOrdine > 0 AndAlso RigaDDTInTransito.TipoOrdine = TipoOrdine.OrdineContoLavoro Then
                    If Not ListaKTestateOrdiniContoLavoro.Contains(RigaDDTInTransito.ChiaveOrdine) Then
                        SaldaRigaOrdine = True
                        ListaKTestateOrdiniContoLavoro.Add(RigaDDTInTransito.ChiaveOrdine)
                    End If
                End If

                ' StringaSerial and the two refresh hashtables are shared by all rows and handed
                ' to every insert; the row's own SaldaRigaOrdine flag is passed as well as the
                ' per-header flag computed above.
                Dim ChiaveRigaDDT As Integer = InserisciRigaDDTFor(DBdataRead, DBdata, DBdataTran, DDT, CausaleLetta, MagazzinoPrenotazione, RigaDDTInTransito.Prodotto, RigaDDTInTransito.UnitaMisura, RigaDDTInTransito.Quantita, RigaDDTInTransito.ChiaveOrdine, RigaDDTInTransito.TipoOrdine, RigaDDTInTransito.ChiaveRigaOrdine, RigaDDTInTransito.SaldaRigaOrdine, RigaDDTInTransito.CodiceLotto, RigaDDTInTransito.DataLotto, RigaDDTInTransito.LottoFittizio, RigaDDTInTransito.DataScadenzaLotto, RigaDDTInTransito.ChiaveLotto, RigaDDTInTransito.TipoLotto, "", ListaPrelievi, ListaRientriPrelievi, False, False, RigaDDTInTransito.DescProdotto, RigaDDTInTransito.TipoRiga, DDT.Triangolazione, DDT.CodiceFornitoreTriangolazione, RigaDDTInTransito.CodiceCommessa, RigaDDTInTransito.Valuta, CostoOriginale, CostoVal, CambioApplicato, 0, RigaDDTInTransito.VoceDiCosto, RigaDDTInTransito.CentroDiCosto, RigaDDTInTransito.Kkit, False, SaldaRigaOrdine, ListaKTicketLegatePerNotifica, Dictionary, UsaDitta, UsaDittaOrdini, ListaCommesseToRefresh, ListaOdPToRefresh, StringaSerial, RigaDDTInTransito.ComportamentoCausale, RigaDDTInTransito.CreaComponenteInCommessa, RigaDDTInTransito.ChiaveStazione, RigaDDTInTransito.ChiavePrebolla, RigaDDTInTransito.ChiaveRigaPrebolla, "")

                ' A key of zero or less means the row was not inserted.
                If ChiaveRigaDDT <= 0 Then Throw New Exception("er_InserisciRigaDDTFornitore")

                ' Purchase-order serials go into stringa and work-order serials into
                ' stringaOrdiniAcquisto, each ending with a comma. Prefixing a comma makes the
                ' first entry match too: with stringa "A,B," and serial "A", ",A,B," contains
                ' ",A,", so it is not added again.
                If RigaDDTInTransito.ChiaveOrdine > 0 AndAlso RigaDDTInTransito.TipoOrdine = TipoOrdine.OrdineAcquisto Then
                    'SALDO PER RIGA
                    If StringaSerial <> "" AndAlso ("," & stringa).IndexOf("," & StringaSerial & ",") = -1 Then
                        stringa = stringa & StringaSerial & ","
                    End If
                ElseIf RigaDDTInTransito.ChiaveOrdine > 0 AndAlso RigaDDTInTransito.TipoOrdine = TipoOrdine.OrdineContoLavoro Then
                    'SALDO PER RIGA
                    If StringaSerial <> "" AndAlso ("," & stringaOrdiniAcquisto).IndexOf("," & StringaSerial & ",") = -1 Then
                        stringaOrdiniAcquisto = stringaOrdiniAcquisto & StringaSerial & ","
                    End If
                End If


                'INSERISCI NOTE RIGA
                For Each Nota As FunzioniCommenti.Nota In RigaDDTInTransito.ListaNote
                    'GESTIONE NOTE
                    If Not InserisciNotaRigaDDT(DBdata, DBdataTran, ChiaveRigaDDT, Nota.pa) Then Throw New Exception("er_InserisciNotaRigaDDT")
                Next
                'ELIMINA RIGA DDT Trans
                If Not EliminaRigaDDTFornitoreInTransito(DBdataRead, DBdata, DBdataTran, RigaDDTInTransito, CausaleLetta) Then Throw New Exception("er_EliminaRigaDDTFornitoreInTransito_" & RigaDDTInTransito.Chiave)

                ' Triangulation work-order rows are created only when the header's material is
                ' neither in arrival nor in acceptance.
                If DDT.MaterialeInEntrata = MaterialeInEntrata.Normale Then

                    ' Only stock-item rows and non-valued rows are added to the triangulation work
                    ' order; both warehouse arguments are the in-transit row's destination.
                    If DDT.Triangolazione = PWKernel.FunzioniDDTFornitore.Triangolazione.ConOrdine AndAlso (RigaDDTInTransito.TipoRiga = TipoRigaCicloAttivo.RigaArticoloInMagazzino OrElse RigaDDTInTransito.TipoRiga = TipoRigaCicloAttivo.RigaNonAValore) Then
                        'INSERISCI RIGA CONTO LAVORO PER TRIANGOLAZIONE
                        If DDT.ChiaveOrdineTriangolazione > 0 Then
                            'AGGIUNGI RIGA A OC ESISTENTE
                            If Not AggiungiRigaOrdineContoLavoroPerTriangolazione(DBdataRead, DBdata, DBdataTran, DDT.ChiaveOrdineTriangolazione, RigaDDTInTransito, RigaDDTInTransito.MagazzinoDestinazione, RigaDDTInTransito.MagazzinoDestinazione) Then Throw New Exception("er_AggiungiRigaOrdineContoLavoroPerTriangolazione")
                        Else
                            'INSERISCI RIGA OC DI ENTRATA
                            If Not InserisciRigaOrdineContoLavoroInTransitoPerTriangolazione(DBdata, DBdataTran, DDT.CodiceFornitoreTriangolazione, DataConsegnaRichiestaTriangolazione, ValutaTriangolazione, RifermentiTriangolazione, DataRiferimentiTriangolazione, RigaDDTInTransito, RigaDDTInTransito.MagazzinoDestinazione, RigaDDTInTransito.MagazzinoDestinazione, ChiaveRigaDDT) Then Throw New Exception("er_InserisciRigheOrdineContoLavoroInTransitoPerTriangolazione")
                        End If
                    End If

                End If

            Next

            ' Strips the trailing comma left by the accumulation, turning "A,B," into "A,B"; empty
            ' strings stay empty.
            If stringaOrdiniAcquisto.EndsWith(",") Then
                stringaOrdiniAcquisto = stringaOrdiniAcquisto.Remove(stringaOrdiniAcquisto.Length - 1, 1)
            End If
            If stringa.EndsWith(",") Then
                stringa = stringa.Remove(stringa.Length - 1, 1)
            End If
            ' The header is updated even when no serials were collected, in which case both
            ' strings are empty.
            If Not AggiornaTestataDDTFornitore(DBdata, DBdataTran, DDT.Chiave, stringa, stringaOrdiniAcquisto) Then Throw New Exception("er_AggiornaTestataDDTFornitore")


            'AVANZAMENTO TESTE ORDINI ACQUISTO
            If ListaKTestateOrdiniAcquisto.Count > 0 Then
                ' Each purchase-order header appears once in the list, so its progress is
                ' recalculated once, after all its rows exist.
                For Each Chiave As Integer In ListaKTestateOrdiniAcquisto
                    If Not FunzOrdAcquisto.AggiornaAvanzamentoBollettazioneTestataOrdineAcquisto(DBdata, DBdataTran, Chiave) Then Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataOrdineAcquisto_" & Chiave)
                Next
            End If

            'AVANZAMENTO TESTE ORDINI CONTO LAVORO
            If ListaKTestateOrdiniContoLavoro.Count > 0 Then
                ' Same single update per work-order header, run after the purchase-order updates.
                For Each ChiaveTestata As Integer In ListaKTestateOrdiniContoLavoro
                    If Not FunzioniOrd.AggiornaAvanzamentoBollettazioneTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveTestata) Then Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataOrdineContoLavoro_" & ChiaveTestata)
                Next
            End If
            ' True means every row was converted and every header updated; committing is left to
            ' the owner of DBdataTran.
            Return True

        Catch ex As Exception
            ' The error is only logged here; the writes already done stay in the open transaction
            ' until its owner rolls back.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

End Class
