' Defines the warehouse records used across the module, namely stock movements, inventories,
' handling-list rows, inventory attachments, addresses, storage areas and movement reasons,
' together with their enumerations, and the routines that edit, check, cancel, restore and delete
' rows of the pw_marginiconf margin table. Each margin operation comes as a pair. A wrapper opens
' its own connection from Login.DBAziendaString, begins a transaction, calls the overload that
' takes a connection and transaction, then commits on success or rolls back on failure. The inner
' overloads log their exceptions through Utility.LogRecord and return False or errore instead of
' throwing, so callers building a larger transaction can chain them and commit themselves.
' Cancelling writes "A" into STATO, restoring clears it, and the overlap check only counts rows
' whose STATO is empty, which ties the three routines together.
Imports System.Data.Odbc
Imports System.IO
Imports TelnoVan.TelnoVan


Partial Public Class FunzioniMagazzino

    ''' <summary>
    ''' One stock movement with its links to delivery note, invoice, order, job, lot and
    ''' handling-list row; identity is decided by Chiave alone through the operators below.
    ''' </summary>
    Public Structure MovimentoMagazzino
        Public Stato As String
        Public Chiave As Integer
        Public Magazzino As String
        Public Prodotto As String
        Public Causale As String
        Public Segno As String
        Public UnitaMisura As String
        Public Quantita As Decimal
        Public Prezzo As Decimal
        Public Data As Integer
        Public TipoElemento As String  'Se TipoElemento = Ordine
        Public CodiceElemento As String  'Als ecodice elemento c'è codice ordine
        Public ChiaveDDT As Integer
        Public ChiaveRigaDDT As Integer
        Public NumeroDDT As String
        Public DataDDT As Integer
        Public TipoDDT As TipoDDT
        Public ChiaveFattura As Integer
        Public ChiaveRigaFattura As Integer
        Public TipoFattura As TipoFattura
        Public NumeroFattura As String
        Public DataFattura As Integer
        Public ChiaveOrdine As Integer
        Public ChiaveRigaOrdine As Integer
        Public NumeroOrdine As String
        Public DataOrdine As Integer
        Public TipoOrdine As TipoOrdine
        Public RiferimentoNumeroMovimentoContabile As String
        Public RiferimentoChiaveDettaglioCommessa As String
        Public CodiceCommessa As String
        Public ChiaveDettaglioRigaCommessa As Integer
        Public ChiaveMovimentoOrigine As Integer
        Public VoceDiCosto As String
        Public ChiaveCollegamentoMovimenti As Integer
        Public ChiaveLotto As Integer
        Public ChiaveTestataLotto As Integer
        Public ChiavePrelievo As Integer
        Public ChiaveControlloQ As Integer
        Public Analizzato As Boolean
        Public Nota As String
        Public VaAg1 As Decimal
        Public VaAg2 As Decimal
        Public VaAg3 As Decimal
        Public VaTot As Decimal
        Public PwInsUsr As String
        Public PwInsDate As Integer
        Public ChiaveRigaLista As Integer

        ''' <summary>
        ''' Two movements compare equal when their Chiave values match, even if every other field
        ''' differs. For example, two movements not yet saved, both with Chiave 0, are equal, and a
        ''' movement edited in memory still equals its stored copy.
        ''' </summary>
        Public Shared Operator =(ByVal a As MovimentoMagazzino, ByVal b As MovimentoMagazzino) As Boolean
            Return a.Chiave = b.Chiave
        End Operator

        Public Shared Operator <>(ByVal a As MovimentoMagazzino, ByVal b As MovimentoMagazzino) As Boolean
            Return a.Chiave <> b.Chiave
        End Operator

    End Structure

    ''' <summary>
    ''' Inventory header, whose Magazzini field holds the warehouses it covers as one
    ''' comma-separated string.
    ''' </summary>
    Public Structure Inventario

        Public Chiave As Integer
        Public DataInventario As Integer
        Public Descrizione As String
        Public StatoInventario As StatoInventario
        Public Magazzini As String
        Public ReadOnly Property ListaMagazzini As List(Of String)
            Get
                Dim risultato As List(Of String)
                ' A new list is built on every read, so changing the returned list does not touch
                ' Magazzini. Empty entries are dropped but nothing is trimmed: "A,,B," gives
                ' {"A","B"}, while "A, B" gives {"A"," B"}. Magazzini must be set before reading,
                ' because Split on Nothing raises NullReferenceException.
                risultato = Magazzini.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).ToList
                Return risultato
            End Get
        End Property
    End Structure
    ''' <summary>
    ''' One row of a handling list, tracking the requested quantity against the quantity already
    ''' completed, with origin and destination warehouse and location.
    ''' </summary>
    Public Structure RigaListaMovimentazione
        Public Chiave As Integer
        Public ChiaveLista As Integer
        Public Data As String
        Public MagazzinoOrigine As String
        Public MagazzinoDestinazione As String
        Public CodiceProdotto As String
        Public UM As String
        Public Quantita As Decimal
        Public QuantitaCompletata As Decimal
        Public TipoLista As TipoListaMovimentazione
        Public ChiaveOrigine As Integer
        Public ListaChiaviRigheOrigine As String
        Public ChiaveTestataLotto As Integer
        Public ChiaveLotto As Integer
        Public StatoLista As StatoListaMovimentazione
        Public DataCreazione As Integer
        Public UbicazioneOrigine As String
        Public UbicazioneDestinazione As String
        Public TipoListaChiaviOrigine As TipoListaChiaviOrigine
        Public ReadOnly Property QuantitaResidua As Decimal
            Get
                ' The residual quantity is not clamped. Quantita 10 with QuantitaCompletata 4
                ' gives 6, and with QuantitaCompletata 12 it gives -2, so callers testing for
                ' "nothing left" should use <= 0.
                Return Quantita - QuantitaCompletata
            End Get
        End Property
    End Structure
    Public Structure AllegatoInventario
        Public Chiave As Integer
        Public ChiaveRigaInventario As Integer
        Public CodiceDocumento As Integer
        Public Descrizione As String
        Public TipoDocumento As String
    End Structure
    ''' <summary>
    ''' Same fields as AllegatoInventario plus PercorsoDocumento, a path kept alongside the
    ''' attachment data for the temporary inventory table.
    ''' </summary>
    Public Structure AllegatoTabellaTempInventario
        Public Chiave As Integer
        Public ChiaveRigaInventario As Integer
        Public CodiceDocumento As Integer
        Public Descrizione As String
        Public TipoDocumento As String

        Public PercorsoDocumento As String
    End Structure


    ''' <summary>
    ''' Address record. The fields before Codice carry in-use markers and
    ''' PWData/PWUtente/PWProgramma tracking, following the PW naming that the margin update also
    ''' writes; the fields from Codice onward hold the address itself.
    ''' </summary>
    Public Structure AnagraficaIndirizzo
        Public Inuse As Boolean
        Public UserInuse As String
        Public PrgInuse As String
        Public PWData As Date
        Public PWUtente As String
        Public PWProgramma As String
        Public Stato As String

        Public Codice As Integer
        Public Descrizione As String
        Public Localita As String
        Public CAP As String
        Public Via As String
        Public Civico As String
        Public Nazione As Integer
        Public Telefono As String
        Public Fax As String
        Public Cellulare As String
        Public CodiceMagazzino As String
        Public Provincia As String
        Public SitoWeb As String
        Public EMail As String
        Public Predefinito As String
        Public Nota As String
        Public CodAS400 As String
        Public CodiceGLN As String

    End Structure
    ''' <summary>
    ''' Behaviour codes for movement reasons. NonImpostato (-1) is kept distinct from Nessuno (0),
    ''' so an unset value can be told apart from an explicit "no behaviour".
    ''' </summary>
    Public Enum ComportamentoCausale As Integer
        NonImpostato = -1
        Nessuno = 0
        GiacenzaIniziale = 1
        RicezioneMerceFornitore = 2
        TrasportoInIngresso = 3
        TrasportoInUscita = 4
        RettificaDiCarico = 5
        RettificaDiScarico = 6
        AcquistoConOrdine = 7
        AcquistoSenzaOrdine = 8
        CaricoComponentiATerzista = 9
        CaricoComponentiATerzistaNoOrdine = 10
        PrelievoPerTerzista = 11
        PrelievoPerTerzistaNoOrdine = 12
        RicezioneMerceTerzista = 13
        RicezioneMerceTerzistaNoOrdine = 14
        PrelievoDaCommessa = 15
        CaricoComponentiSuCommessa = 16
        ScaricoComponentiImpegnatiDaTerzista = 17
        VersamentoDaProduzione = 18
        RicezioneMerceTerzistaPerCommessa = 19
        AcquistoConOrdinePerCommessa = 20
        PrelievoDaCommessaManuale = 21
        CaricoComponentiSuCommessaManuale = 22
        VenditaConOrdine = 23
        VenditaDDTDiretta = 24
        VenditaFatturaDiretta = 25
        NotaAccredito = 26
        CaricoKit = 27
        ScaricoComponentiKit = 28
        PrelievoPerProduzione = 29
        CaricoPerTrasferimentoProd = 30
        ScaricoPerTrasferimentoProd = 31
        CaricoPerProduzione = 32
        ScaricoPerProduzione = 33
        ScaricoRettificaTrasferimentoProd = 34
        InventarioRettificaDiCarico = 35
        InventarioRettificaDiScarico = 36
        AssegnaMagaCYVINOR = 37
        ScaricoImballiVendita = 38
        RicezioneMerceGratuita = 39
        RicezioneMerceCliente = 40
        VersamentoScartiProduzione = 41
        QualitaScarico = 42
        QualitaCarico = 43
        QualitaCaricoAcquisto = 44
        QualitaCaricoDaFornitore = 45
        QualitaCaricoDaCliente = 46
        QualitaCaricoMerceGratuita = 47
        QualitaCaricoDaTerzista = 48
        QualitaCaricoProduzione = 49
        QualitaCaricoUtilizzoInDeroga = 50
        QualitaCaricoReso = 51
        QualitaCaricoDaRiparare = 52
        QualitaCaricoDaRottamare = 53
        RicezioneResoCliente = 54
        RicezioneResoFornitore = 55
        ScaricoPerResoFornitore = 56
        ScaricoImballiVersProduzioneInt = 57
        ScartiScaricoPerAnalisi = 58
        ScartiScaricoPerScomposizione = 59
        ScartiCaricoDaAnalisi = 60
        ScartiCaricoDaScomposizione = 61
        Omaggio = 62
        OmaggioConOrdine = 63
        Reso = 64
        RecuperoDaVersamentoProduzione = 65
        RecuperoComponentiDaTerzista = 66
        BloccoLottoCarico = 67
        BloccoLottoScarico = 68
        TrasferimentoMagaCarico = 69
        TrasferimentoMagaScarico = 70
        ResoDaPrestitoUso = 71
        RicevutoInCauzione = 72
        CaricoMerceContoVendita = 73
        VersamentoDaCommessa = 74
        ScaricoImballiVersTerzista = 75
        PrelievoDaCommessaAnomalie = 76
        RicevutoInPrestitoUso = 77
        CaricoImballiDaPrestitoUso = 78
        ScaricoImballiARenderePrestitoUso = 79
        ScaricoImballiDaPrestitoUso = 80
        RettificaCaricoCespite = 81
        RettificaScaricoCespite = 82
        TrasferimentoCaricoCespite = 83
        TrasferimentoScaricoCespite = 84
        QualitaCaricoComponenteDaRiparare = 85
        AssegnazioneDPI = 86
        ScaricoImballiVersProduzioneEst = 87
        TrasferimentoMagaScaricoConfermaPrebolla = 88
        ''' <summary>
        ''' The members on these last lines are aliases defined by assignment to existing members,
        ''' so they share those numeric values. For example, prelievo_per_produzione and
        ''' PrelievoDaMagazzinoPerProduzione both equal PrelievoPerProduzione (29) and compare equal
        ''' to it. Because several names share one value, converting a value back to text with
        ''' ToString may return any of the synonyms, so do not rely on the name it gives.
        ''' </summary>
        companyPrenotaMagazzinoDiProduzione = CaricoPerTrasferimentoProd : prelievo_per_produzione = PrelievoPerProduzione : PrelievoDaMagazzinoPerProduzione = PrelievoPerProduzione : OutTrasferimentoProduzione = ScaricoPerTrasferimentoProd : RipristinoDalProduzione = RecuperoDaVersamentoProduzione : SCARICO_C_LAVORO_DA_FASE_PRODUZIONE = PrelievoPerTerzista
        MovimentoPrelievoDepositoDiTerzi = PrelievoPerProduzione : CaricoInMagazzNeiRiordini = CaricoPerTrasferimentoProd : carico_per_prelievo_da_questo_magazzino_prodotto_privo_di_tracciabilita = CaricoPerProduzione
        ''' <summary>
        ''' Manual stock-correction aliases map onto the adjustment members: the load and unload
        ''' variants map to 5 and 6, and the asset variants map to 81 and 82.
        ''' </summary>
        CaricoManualeDaCorrezioneGiacenze = RettificaDiCarico : ScaricoManualeDaCorrezioneGiacenze = RettificaDiScarico : CaricoManualeDaCorrezioneGiacenze_Cespiti = RettificaCaricoCespite : ScaricoManualeDaCorrezioneGiacenze_Cespiti = RettificaScaricoCespite
        ''' <summary>
        ''' The transfer-between-locations aliases reuse the warehouse transfer members, so the
        ''' origin side equals TrasferimentoMagaScarico (70) and the destination side equals
        ''' TrasferimentoMagaCarico (69).
        ''' </summary>
        PrelievoInCommessa = PrelievoDaCommessaManuale : CaricoDaSpostamentoDaCommessa = CaricoComponentiSuCommessaManuale : TrasferimentoTraUbicazione_Origine = TrasferimentoMagaScarico : TrasferimentoTraUbicazione_Destinazione = TrasferimentoMagaCarico
    End Enum
    ''' <summary>
    ''' Picking progress values run from 0 to 4; sped is an alias with the same value as
    ''' AllVen_InCodaInvio (3), so the two compare equal.
    ''' </summary>
    Public Enum AvanzPrelievo
        Nessuno = 0
        ListaGenerata = 1
        ListaConfermata = 2
        AllVen_InCodaInvio = 3
        ListaChiusa = 4
        sped = AllVen_InCodaInvio
    End Enum
    ''' <summary>
    ''' Members are numbered consecutively from 0 to 11 with no aliases, so stored integers map one
    ''' to one onto names.
    ''' </summary>
    Public Enum ConfermaEccesso
        QtaResidua = 0
        QtaLetta = 1
        MinQtaResiduaLetta = 2
        MinQtaResiduaLettaStock = 3
        MinQtaLettaStock = 4
        MinQtaResiduaStock = 5
        QtaStock = 6
        QtaLettaControlloLotto = 7
        FareAnchePrima = 8
        FareAncheDopo = 9
        FareSoloDopo = 10
        FareAnchePrimaEDopo = 11
    End Enum

    Public Structure Area
        Public Codice As String
        Public Descrizione As String
        Public AltezzaCella As Integer
        Public Lunghezza As Integer
        Public Altezza As Integer
        Public XDA As Integer
        Public YDA As Integer
        Public YA As Integer
        Public XA As Integer
        Public CodiceListaDedicataCarico As String
        Public CodiceListaDedicataScarico As String
    End Structure

    ''' <summary>Tipi di transazionie.</summary>
    Public Structure CausaliMovimentoMagazzino


        ''' <summary>
        ''' Codic della causale che deve essere univoca.
        ''' Sono 4 caratteri, di cui i primi 2 sono relativi al programma in cui può essere utilizzato il codice causale
        ''' Segue il codice MH se è gestita da magazzino automatico
        ''' Seguono 2 caratteri maiuscoli J, Z, X, Y detrminati dalle transazioni elencate di seguito
        '''    <para>J SL Scarico per prestito d'uso - Carico a rendere per prestito d'uso</para>
        '''    <para>Z LO Carico/Scarico quantità per ODL</para>
        '''    <para>X SC Carico/Scarico quantità su commesse</para>
        '''    <para>Y SL Scarico impegnato per ODL</para>
        ''' </summary>
        Public Codice As String

        ''' <summary>Decrizione della causale.</summary>
        ''' <remarks>Presente solo nel tabellone delle causali e genera una descrizione solo in fase di stampa.</remarks>
        Public Descrizione As String

        ''' <summary>Record di tipo carico o scarico di magazzino.</summary>
        Public TipoCausale As String

        ''' <summary>In magazzino la quantità verrà incrementata negativamente.</summary>
        Public Segno As String

        ''' <summary>Aggiorna la data di ultimo movimento.</summary>
        Public AggiornaDataUltimoMovimento As Boolean

        ''' <summary>Carico/Scarico per documento.</summary>
        Public NecessitaBolla As Boolean

        ''' <summary>Carico/Scarico ricevuto da ordine. </summary>
        Public NecessitaOrdine As Boolean

        ''' <summary>Carico/Scarico su commessa</summary>
        Public NecessitaElemento As TipologiaElemento

        ''' <summary>Causale utilizzabile.</summary>
        Public Utilizzabile As Boolean

        ''' <summary>Forza il controllo delle quantità al segno del movimento.</summary>
        Public ControlloCoerenzaQuantita As Boolean

        ''' <summary>Indica la presenza dell'ordine in fase di generazione movimenti.</summary>
        ''' <remarks>Presente solo tra le proprietà della distinta e treggiato.</remarks>
        Public MovimentoContabile As Boolean

        ''' <summary>Indica la presenza della valorizzazione del movimento in magazzino.</summary>
        ''' <remarks>Invece nelle estrazioni specifiche alcune causali possono avere tale parametro false (ad esempio le causali che non indicano un carico o scarico di merce</remarks>
        Public Valorizzazione As Boolean

        ''' <summary>Tipo di aggiornamento da effettuare secondo la formula "QTA + -/+ MOV."</summary>
        Public AggQuantita As String

        ''' <summary>Aggiorna la quantità in trasporto.</summary>
        Public AggQuantitaTrasportoInUscita As String

        ''' <summary>Aggiorna la quantità in transito.</summary>
        Public AggQuantitaTrasportoInIngresso As String

        ''' <summary>Aggiorna la quantità in allestimento.</summary>
        Public AggQuantitaInAllestimento As String

        ''' <summary>Aggiorna la quantità in lavorazione.</summary>
        Public AggQuantitaInLavorazione As String

        ''' <summary>Aggiorna la quantità in ordine acquisto.</summary>
        Public AggQuantitaInOrdineAcquisto As String

        ''' <summary>Aggiorna la quantità in ordine Conto Lavoro.</summary>
        Public AggQuantitaInOrdineContoLavoro As String

        ''' <summary>Aggiorna la quantità impegniata per Conto Lavoro.</summary>
        Public AggQuantitaImpegnataPerContoLavoro As String

        ''' <summary>Aggiorna la quantità impegniata per produzione.</summary>
        Public AggQuantitaImpegnataPerProduzione As String

        ''' <summary>Aggiorna la quantità impegnata per ordine cliente.</summary>
        Public AggQuantitaImpegnataPerOrdineCliente As String

        ''' <summary>Aggiorna la quantità disponibile.</summary>
        Public AggMovimentiDisponibili As String

        ''' <summary>Causale collegata.</summary>
        ''' <remarks>Indica la causale da utilizzare per riportare in magazzino la merce presente in anomalia, resto o scarto.</remarks>
        Public CausaleCollegata As String

        ''' <summary>Aggiorna in collaudo la quantità di un lotto.</summary>
        Public AggLottoCollaudo As String

        ''' <summary>Aggiorna in stock la quantità di un lotto.</summary>
        Public AggLottoDisponibile As String

        ''' <summary>Aggiorna in stock la quantità di un lotto.</summary>
        Public AggLottoUtilizzata As String

        ''' <summary>Aggiorna in "Prelevato" la quantità prevista in una riga distinta produzione.</summary>
        Public AggDistintaProduzioneQtaPrelevata As String

        ''' <summary>Aggiorna in "Utilizzato" la quantità prevista in una riga distinta Conto Lavoro.</summary>
        Public AggDistintaContoLavoroQtaUtilizzata As String

        ''' <summary>Aggiorna in "Utilizzato" la quantità prevista in una riga distinta Imballo di Prodotto.</summary>
        Public AggImballiVenditaQtaUtilizzata As String

        ''' <summary>Aggiorna in "Utilizzato" la quantità prevista in una riga distinta Imballo di Produzione.</summary>
        Public AggImballiProduzioneQtaUtilizzata As String

        ''' <summary>Specifics codici natura transazione sulle fatture elettroniche presenti in causale.</summary>
        Public NaturaTransazione As String

        ''' <summary>Specifici codici condizione consegna presenti in causale.</summary>
        Public CondizioneConsegna As String

        Public CambioCodice As Boolean

    End Structure

#Region "Margini"

    ''' <summary>
    ''' Standalone entry point for editing one margin configuration. It returns True only after the
    ''' update has been committed. Any failure, including the inner overload returning False, is
    ''' logged, rolled back and reported as False.
    ''' </summary>
    Public Function ModificaConfigurazioneMargine(ByVal Chiave As Integer,
                                                ByVal CoServizi As Decimal,
                                                ByVal TipoCoServizi As TipoValore,
                                                ByVal CoAdditivi As Decimal,
                                                ByVal TipoCoAdditivi As TipoValore,
                                                ByVal CoAgg1 As Decimal,
                                                ByVal TipoCoAgg1 As TipoValore,
                                                ByVal CoAgg2 As Decimal,
                                                ByVal TipoCoAgg2 As TipoValore,
                                                ByVal CoAgg3 As Decimal,
                                                ByVal TipoCoAgg3 As TipoValore,
                                                ByVal CoPercAgg1 As Decimal,
                                                ByVal TipoCoPercAgg1 As TipoValore,
                                                ByVal CoPercAgg2 As Decimal,
                                                ByVal TipoCoPercAgg2 As TipoValore,
                                                ByVal CoPercAgg3 As Decimal,
                                                ByVal TipoCoPercAgg3 As TipoValore,
                                                ByVal GruppoMagazzino As String,
                                                ByVal Magazzino As String,
                                                ByVal Associazione As String,
                                                ByVal Cliente As String,
                                                ByVal ValiditaDa As Integer,
                                                ByVal ValiditaA As Integer) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            ' The company database connection string from Login decides which database is updated.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction
            ' The inner overload hides its own errors behind a False result, so this throw is what
            ' routes control into the Catch and triggers the rollback; the message carries Chiave
            ' so the log identifies the row.
            If Not ModificaConfigurazioneMargine(DBData, DBDataTran, Chiave, CoServizi, TipoCoServizi, CoAdditivi, TipoCoAdditivi, CoAgg1, TipoCoAgg1, CoAgg2, TipoCoAgg2, CoAgg3, TipoCoAgg3, CoPercAgg1, TipoCoPercAgg1, CoPercAgg2, TipoCoPercAgg2, CoPercAgg3, TipoCoPercAgg3, GruppoMagazzino, Magazzino, Associazione, Cliente, ValiditaDa, ValiditaA) Then
                Throw New Exception("er_ModificaMaggiorazione_" & Chiave)
            End If

            ' Commit must come before Close, because closing a connection while its transaction is
            ' still pending discards the update.
            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing when Open or BeginTransaction itself failed, so the
            ' rollback runs only if a transaction was actually started.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False

        Finally

            ' The Finally block runs on every path; on success the connection is already closed,
            ' and the state test skips a second Close.
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If

        End Try
    End Function
    ''' <summary>
    ''' Builds and runs one UPDATE that overwrites every editable column and the audit columns of
    ''' the pw_marginiconf row with key Chiave, using the caller's connection and transaction. It
    ''' neither commits nor rolls back. It returns False after logging when the licence is invalid,
    ''' the statement fails, or no row matches.
    ''' </summary>
    Public Function ModificaConfigurazioneMargine(ByRef DBData As OdbcConnection,
                                                  ByRef DBDataTran As OdbcTransaction,
                                                  ByVal Chiave As Integer,
                                                  ByVal CoServizi As Decimal,
                                                  ByVal TipoCoServizi As TipoValore,
                                                  ByVal CoAdditivi As Decimal,
                                                  ByVal TipoCoAdditivi As TipoValore,
                                                  ByVal CoAgg1 As Decimal,
                                                  ByVal TipoCoAgg1 As TipoValore,
                                                  ByVal CoAgg2 As Decimal,
                                                  ByVal TipoCoAgg2 As TipoValore,
                                                  ByVal CoAgg3 As Decimal,
                                                  ByVal TipoCoAgg3 As TipoValore,
                                                  ByVal CoPercAgg1 As Decimal,
                                                  ByVal TipoCoPercAgg1 As TipoValore,
                                                  ByVal CoPercAgg2 As Decimal,
                                                  ByVal TipoCoPercAgg2 As TipoValore,
                                                  ByVal CoPercAgg3 As Decimal,
                                                  ByVal TipoCoPercAgg3 As TipoValore,
                                                  ByVal GruppoMagazzino As String,
                                                  ByVal Magazzino As String,
                                                  ByVal Associazione As String,
                                                  ByVal Cliente As String,
                                                  ByVal ValiditaDa As Integer,
                                                  ByVal ValiditaA As Integer) As Boolean

        Try

            ' The licence is checked before any SQL is built, and a failure ends as a logged False
            ' like every other error here.
            If Not Login.validLicense Then
                Throw New Exception("er_validLicense")
            End If

            Dim strSql As String = "UPDATE pw_marginiconf SET"
            ' PWDATA is set by the database clock, while user and program come from Login, so
            ' every edit records who made it and from which application.
            strSql = strSql & " PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "', PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "',"

            ' Amounts are rounded to 6 decimals and any decimal comma is replaced by a point, so
            ' the literal parses in SQL whatever the current culture. For example, 12.3456789
            ' formatted under an Italian culture becomes "12,345679" and is written as 12.345679.
            strSql = strSql & " COSERVIZI = " & Math.Round(CoServizi, 6).ToString.Replace(",", ".") & ","
            ' Each TipoValore type column receives the enum's underlying number through CDec, and
            ' rounding leaves that whole number unchanged: a value of 1 is written as 1.
            strSql = strSql & " TIPOCOSERVIZI = " & Math.Round(CDec(TipoCoServizi), 6).ToString.Replace(",", ".") & ","
            strSql = strSql & " COADDITIVI = " & Math.Round(CoAdditivi, 6).ToString.Replace(",", ".") & ","
            strSql = strSql & " TIPOCOADDITIVI = " & Math.Round(CDec(TipoCoAdditivi), 6).ToString.Replace(",", ".") & ","

            strSql = strSql & " COAGG1 = " & Math.Round(CoAgg1, 6).ToString.Replace(",", ".") & ","
            strSql = strSql & " TIPOCOAGG1 = " & Math.Round(CDec(TipoCoAgg1), 6).ToString.Replace(",", ".") & ","
            strSql = strSql & " COAGG2 = " & Math.Round(CoAgg2, 6).ToString.Replace(",", ".") & ","
            strSql = strSql & " TIPOCOAGG2 = " & Math.Round(CDec(TipoCoAgg2), 6).ToString.Replace(",", ".") & ","
            strSql = strSql & " COAGG3 = " & Math.Round(CoAgg3, 6).ToString.Replace(",", ".") & ","
            strSql = strSql & " TIPOCOAGG3 = " & Math.Round(CDec(TipoCoAgg3), 6).ToString.Replace(",", ".") & ","

            strSql = strSql & " COPERCAGG1 = " & Math.Round(CoPercAgg1, 6).ToString.Replace(",", ".") & ","
            strSql = strSql & " TIPOCOPERCAGG1 = " & Math.Round(CDec(TipoCoPercAgg1), 6).ToString.Replace(",", ".") & ","
            strSql = strSql & " COPERCAGG2 = " & Math.Round(CoPercAgg2, 6).ToString.Replace(",", ".") & ","
            strSql = strSql & " TIPOCOPERCAGG2 = " & Math.Round(CDec(TipoCoPercAgg2), 6).ToString.Replace(",", ".") & ","
            strSql = strSql & " COPERCAGG3 = " & Math.Round(CoPercAgg3, 6).ToString.Replace(",", ".") & ","
            strSql = strSql & " TIPOCOPERCAGG3 = " & Math.Round(CDec(TipoCoPercAgg3), 6).ToString.Replace(",", ".") & ","

            ' Text columns turn Nothing into "" by concatenation, are trimmed, and pass through
            ' Utility.ValidateString with StringaAlfanumerica before being quoted into the
            ' statement.
            strSql = strSql & " GRUPPOMAGAZZINO = '" & Utility.ValidateString((GruppoMagazzino & "").Trim, TelnoVan.TelnoVan.MatchType.StringaAlfanumerica) & "',"
            strSql = strSql & " MAGAZZINO = '" & Utility.ValidateString((Magazzino & "").Trim, TelnoVan.TelnoVan.MatchType.StringaAlfanumerica) & "',"
            strSql = strSql & " ASSOCIAZIONE = '" & Utility.ValidateString((Associazione & "").Trim, TelnoVan.TelnoVan.MatchType.StringaAlfanumerica) & "',"
            strSql = strSql & " CLIENTE = '" & Utility.ValidateString((Cliente & "").Trim, TelnoVan.TelnoVan.MatchType.StringaAlfanumerica) & "',"

            ' Validity bounds are written exactly as given, so a 0 upper bound stays 0 in the
            ' table, which the overlap check reads as an open-ended range.
            strSql = strSql & " VALIDITADA = " & ValiditaDa & ","
            strSql = strSql & " VALIDITAA = " & ValiditaA

            ' The row is selected by key only and STATO is not tested, so a cancelled row can be
            ' edited as well.
            strSql = strSql & " WHERE CHIAVE = " & Chiave

            Dim DbCmd As OdbcCommand
            DbCmd = New OdbcCommand(strSql, DBData, DBDataTran)
            ' Zero affected rows means no row has this key. The exception carries the whole
            ' statement text into the log, and the method then returns False.
            If DbCmd.ExecuteNonQuery <= 0 Then
                Throw New Exception("er_ModificaConfigurazioneMargine " & strSql)
            End If

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try
    End Function
    ''' <summary>
    ''' Standalone entry point for the overlap check. It returns esito_ok when no conflicting row
    ''' exists, avviso when at least one exists, and errore when the check itself fails. A
    ''' transaction is opened and committed even though the check only reads.
    ''' </summary>
    Public Function ControllaUnivocitaConfigurazioneMargine(ByVal Chiave As Integer,
                                                            ByVal GruppoMagazzino As String,
                                                            ByVal Magazzino As String,
                                                            ByVal Associazione As String,
                                                            ByVal Cliente As String,
                                                            ByVal ValiditaDa As Integer,
                                                            ByVal ValiditaA As Integer) As TelnoVan.TelnoVan.stResult
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction
            Dim Res As TelnoVan.TelnoVan.stResult = ControllaUnivocitaConfigurazioneMargine(DBData, DBDataTran, Chiave, GruppoMagazzino, Magazzino, Associazione, Cliente, ValiditaDa, ValiditaA)
            ' Only errore is treated as a failure; esito_ok and avviso are both committed and
            ' passed back unchanged.
            If Res = TelnoVan.TelnoVan.stResult.errore Then
                Throw New Exception("er_ControllaUnivocitaConfigurazioneMargine_" & Chiave)
            Else
                DBDataTran.Commit()
                DBData.Close()
                Return Res
            End If

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            ' Any exception here also yields errore, the same value the inner overload returns, so
            ' callers cannot tell which layer failed.
            Return TelnoVan.TelnoVan.stResult.errore

        Finally

            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If

        End Try
    End Function
    ''' <summary>
    ''' Counts active configurations (STATO null or empty) for the current company or for no company
    ''' that share group, warehouse, association and client with the given values and whose validity
    ''' range overlaps the given range. A count of zero means the values can be saved without a
    ''' clash.
    ''' </summary>
    Public Function ControllaUnivocitaConfigurazioneMargine(ByRef DBData As OdbcConnection,
                                                            ByRef DBDataTran As OdbcTransaction,
                                                            ByVal Chiave As Integer,
                                                            ByVal GruppoMagazzino As String,
                                                            ByVal Magazzino As String,
                                                            ByVal Associazione As String,
                                                            ByVal Cliente As String,
                                                            ByVal ValiditaDa As Integer,
                                                            ByVal ValiditaA As Integer) As TelnoVan.TelnoVan.stResult
        Try

            Dim strSel As String = "SELECT COUNT(*) FROM pw_marginiconf WHERE"
            ' Rows with no DITTA match every company, so a shared configuration blocks a
            ' company-specific one over the same period, and the reverse holds too.
            strSel = strSel & " (STATO IS NULL OR STATO = '') AND (DITTA IS NULL OR DITTA = '' OR DITTA = ?)"
            ' A positive Chiave excludes the row being edited so it does not clash with itself; 0
            ' or a negative value, as for a new record, compares against all rows.
            If Chiave > 0 Then strSel = strSel & " AND CHIAVE <> " & Chiave
            strSel = strSel & " AND GRUPPOMAGAZZINO = ?"
            strSel = strSel & " AND MAGAZZINO = ?"
            strSel = strSel & " AND ASSOCIAZIONE = ?"
            strSel = strSel & " AND CLIENTE = ?"

            ' This repeats the group filter with its own placeholder, so it needs its own bound
            ' parameter further down.
            strSel = strSel & " AND GRUPPOMAGAZZINO = ?"

            ' A 0 upper bound means open-ended and is replaced by 99991231 so the comparisons
            ' below work. The parameter is ByVal, so the caller's value is unchanged. Stored rows
            ' with VALIDITAA 0 are handled by the OR VALIDITAA = 0 tests instead.
            If ValiditaA = 0 Then ValiditaA = 99991231
            ' A row overlaps when the new start falls inside it, when the new end falls inside it,
            ' or when the new range encloses a closed row. With a stored row 100–200, a new range
            ' 150–300 matches the first case, 50–250 matches the third, and 250–300 matches none.
            ' With a stored open row starting at 100, a new range 50–80 fails all three, while 50
            ' with an open end matches the second. The outer parentheses keep these ORs from
            ' bypassing the other filters.
            strSel = strSel & " AND ( " &
                            ValiditaDa & " >= VALIDITADA AND (" & ValiditaDa & " <= VALIDITAA" & " OR VALIDITAA = 0)" & " OR " &
                            ValiditaA & " >= VALIDITADA AND (" & ValiditaA & " <= VALIDITAA" & " OR VALIDITAA = 0)" & " OR " &
                            "(" & ValiditaDa & " <= VALIDITADA AND " & ValiditaA & " >= VALIDITAA AND VALIDITAA <> 0))"

            Dim dbCmd As OdbcCommand
            ' A Nothing transaction is accepted, so the check can also run on a plain open
            ' connection outside any transaction.
            If DBDataTran Is Nothing Then
                dbCmd = New OdbcCommand(strSel, DBData)
            Else
                dbCmd = New OdbcCommand(strSel, DBData, DBDataTran)
            End If
            ' ODBC placeholders are positional and the parameter names are ignored, so the order
            ' of these calls must follow the order of ? marks in the text: company, group,
            ' warehouse, association, client, group again. Nothing inputs become "", so they match
            ' empty columns but not NULL ones.
            dbCmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            dbCmd.Parameters.AddWithValue("@GRUPPOMAGAZZINO", GruppoMagazzino & "")
            dbCmd.Parameters.AddWithValue("@MAGAZZINO", Magazzino & "")
            dbCmd.Parameters.AddWithValue("@ASSOCIAZIONE", Associazione & "")
            dbCmd.Parameters.AddWithValue("@CLIENTE", Cliente & "")
            dbCmd.Parameters.AddWithValue("@GRUPPOMAGAZZINO2", GruppoMagazzino & "")
            ' COUNT(*) arrives as an object and is converted to Integer; any nonzero value counts
            ' as a conflict.
            Dim PWErr As Integer = CInt(dbCmd.ExecuteScalar)

            If PWErr = 0 Then
                Return TelnoVan.TelnoVan.stResult.esito_ok
            Else
                ' avviso only says that at least one conflicting row exists; it does not identify
                ' which.
                Return TelnoVan.TelnoVan.stResult.avviso
            End If

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return TelnoVan.TelnoVan.stResult.errore

        End Try
    End Function
    ''' <summary>
    ''' Standalone cancel for one margin configuration, following the same open, transact, commit or
    ''' rollback, close pattern as the edit wrapper.
    ''' </summary>
    Public Function AnnullaConfigurazioneMargine(ByVal Chiave As Integer) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction
            If Not AnnullaConfigurazioneMargine(DBData, DBDataTran, Chiave) Then
                Throw New Exception("er_AnnullaConfigurazioneMargine_" & Chiave)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False

        Finally

            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If

        End Try
    End Function
    ''' <summary>
    ''' Soft cancel: Utility.SetFlag writes "A" into STATO of the row with this key, and exactly one
    ''' row must change. The row stays in the table but drops out of the overlap check, which only
    ''' counts rows with an empty or null STATO.
    ''' </summary>
    Public Function AnnullaConfigurazioneMargine(ByRef DBData As OdbcConnection,
                                          ByRef DBDataTran As OdbcTransaction,
                                            ByVal Chiave As Integer) As Boolean
        Try

            If Not Login.validLicense Then
                Throw New Exception("er_validLicense")
            End If

            ' The row filter is passed as a collection of condition strings, here the single key
            ' comparison.
            Dim AttributoWhere As New Specialized.StringCollection From {
                "CHIAVE = " & Chiave
            }

            Dim RowsAffected As Integer = Utility.SetFlag(DBData, DBDataTran, "pw_marginiconf", "A", "STATO", AttributoWhere)
            ' Any count other than 1 becomes an exception and then False, so a missing key makes
            ' the wrapper roll back instead of committing nothing.
            If RowsAffected <> 1 Then
                Throw New Exception("er_AnnullaConfigurazioneMargine_" & Chiave)
            End If
            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function
    ''' <summary>
    ''' Standalone restore, the counterpart of the cancel wrapper, with the same transaction
    ''' handling.
    ''' </summary>
    Public Function RipristinaConfigurazioneMargine(ByVal Chiave As Integer) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction
            If Not RipristinaConfigurazioneMargine(DBData, DBDataTran, Chiave) Then
                Throw New Exception("er_RipristinaConfigurazioneMargine_" & Chiave)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False

        Finally

            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If

        End Try
    End Function
    ''' <summary>
    ''' Clears STATO by writing "" through Utility.SetFlag, which satisfies the STATO = '' test, so
    ''' the row counts as active again for the overlap check. No overlap check runs here, so
    ''' restoring can bring back a row whose range now collides with another active one.
    ''' </summary>
    Public Function RipristinaConfigurazioneMargine(ByRef DBData As OdbcConnection,
                                          ByRef DBDataTran As OdbcTransaction,
                                          ByVal Chiave As Integer) As Boolean
        Try

            If Not Login.validLicense Then
                Throw New Exception("er_validLicense")
            End If

            Dim AttributoWhere As New Specialized.StringCollection From {
                "CHIAVE = " & Chiave
            }

            ' Exactly one row must be updated; zero, meaning an unknown key, is turned into a
            ' failure so the wrapper rolls back.
            Dim RowsAffected As Integer = Utility.SetFlag(DBData, DBDataTran, "pw_marginiconf", "", "STATO", AttributoWhere)
            If RowsAffected <> 1 Then
                Throw New Exception("er_RipristinaConfigurazioneMargine_" & Chiave)
            End If
            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function
    ''' <summary>
    ''' Standalone physical delete, distinct from the cancel, which only flags the row; same commit
    ''' and rollback handling as the other wrappers.
    ''' </summary>
    Public Function EliminaConfigurazioneMargine(ByVal Chiave As Integer) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction
            If Not EliminaConfigurazioneMargine(DBData, DBDataTran, Chiave) Then
                Throw New Exception("er_EliminaConfigurazioneMargine_" & Chiave)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False

        Finally

            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If

        End Try
    End Function
    ''' <summary>
    ''' Removes the row with this key through Utility.DeleteRecord inside the caller's transaction.
    ''' The licence must be valid and exactly one row must be removed, otherwise the method logs and
    ''' returns False.
    ''' </summary>
    Public Function EliminaConfigurazioneMargine(ByRef DBData As OdbcConnection,
                                          ByRef DBDataTran As OdbcTransaction,
                                          ByVal Chiave As Integer) As Boolean
        Try

            If Not Login.validLicense Then
                Throw New Exception("er_validLicense")
            End If

            Dim AttributoWhere As New Specialized.StringCollection From {
                "CHIAVE = " & Chiave
            }

            Dim RowsAffected As Integer = Utility.DeleteRecord(DBData, DBDataTran, "pw_marginiconf", AttributoWhere, True)
            ' A count other than 1 is treated as failure, so an unknown key is reported rather
            ' than silently ignored.
            If RowsAffected <> 1 Then
                Throw New Exception("er_EliminaConfigurazioneMargine_" & Chiave)
            End If
            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function
#End Region
End Class
