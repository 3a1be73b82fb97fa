' Inserts one customer sales-order row and everything that hangs off it, and rebuilds a row
' structure from a view record. Three overloads of InserisciRigaOrdineVendita form a chain. The
' outermost opens its own connection and transaction and commits or rolls back. The middle one
' takes the caller's connection and transaction, and opens a second connection used only for
' reads. The innermost does the work in a fixed order: price and value calculation, job update,
' row insert through InserisciRigaOrdineVendita_Dati, notes, packaging, supply requests, stock
' commitments, references, bill of materials, program order link, offer progress, header
' recalculation and logistics. Every step throws on failure, so any failed step turns into a -1
' return.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniCommenti
Imports PWKernel.FunzioniCommessa

Partial Public Class FunzioniOrdiniVendita

#Region "Righe ordini"

#Region "Funzioni private"

    ''' <summary>
    ''' Builds a RigaOrdine from the record the enumerator is positioned on, using
    ''' RiempiStrutturaRigaOrdine for the common fields and ArrayNote for the notes. It then
    ''' overwrites the two delivery dates with the row-level columns of the view. The caller must
    ''' already have advanced RigheDati onto a record, because Current is read directly. On any
    ''' error the exception is logged and Nothing is returned, so callers must test for Nothing
    ''' before using the result.
    ''' </summary>
    Public Function RiempiStrutturaRigaOrdineDaVista(ByVal RigheDati As IEnumerator, ByVal ArrayNote As ArrayList) As RigaOrdine
        Try
            Dim StrRigaOrdine As RigaOrdine = RiempiStrutturaRigaOrdine(RigheDati, ArrayNote)
            ' The view exposes row-level delivery dates under names ending in RIGA. They replace
            ' whatever RiempiStrutturaRigaOrdine put in these two fields, so the row's own dates
            ' win over any other source.
            StrRigaOrdine.DataConsegnaRichiesta = RigheDati.Current("DATACONSEGNARICHIESTARIGA")
            StrRigaOrdine.DataConsegnaConfermata = RigheDati.Current("DATACONSEGNACONFERMATARIGA")
            Return StrRigaOrdine
        Catch ex As Exception
            ' Errors are logged with the current user rather than rethrown. A missing column or a
            ' failure inside RiempiStrutturaRigaOrdine ends up here.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Funzione che inserisce i dati della riga ordine cliente.
    '''                                                RICALCOLA PROGR. GIACENZE - IMPEGNI
    '''                                                INSERISCE RIGA
    '''                                                RECUPERA CODICE DISTINTA BASE
    '''                                                GESTISCE LE TESTATE DELL'OFFERTA VENDITA
    '''                                                GESTISCE LA DISTINTA BASE
    ''' </summary>
    ''' <returns>Chiave della riga o -1 in caso di errore</returns>
    ''' <remarks>ForzaCambio se valorizzato è il cambio forzato che deve essere utilizzato al posto di quello calcolato al fine nel calcolo della valuta di riga</remarks>
    ''' <revisionHistory>
    ''' <revision date="15/11/2012">
    ''' <strong>Associazione elementi ordine elaborazione lista di scarico.</strong>
    ''' </revision> 
    ''' <revision date="09/11/09">
    ''' <strong>Modifiche gestione commessa.</strong>
    ''' </revision> 
    ''' <revision date="17/04/09">
    ''' <strong>InserisciRigaOrdineVendita</strong>
    ''' </revision> 
    ''' <revision date="14/05/09">
    ''' <strong>Gestione distinta promozione</strong>
    ''' </revision> 
    ''' <revision date="20/05/09">
    ''' <strong>Gestione avanzamento offertavendita</strong>
    ''' </revision> 
    ''' <revision date="28/08/09">
    ''' <strong>Gestione richiesta di produzione</strong>
    ''' </revision> 
    ''' <revision date="23/10/09">
    ''' <strong>Gestione roles e rolesclasse</strong>
    ''' </revision> 
    ''' <revision date="26/11/09">
    ''' <strong>Gestione vocioperazione riferimentopadre e gruppoproduzione</strong>
    ''' </revision> 
    ''' <revision date="15/01/10">
    ''' <strong>Gestione note carrello</strong>
    ''' </revision> 
    ''' <revision date="05/04/10">
    ''' <strong>Gestione descrizione prodotto</strong>
    ''' </revision> 
    ''' <revision date="28/07/10">
    ''' <strong>Gestione cambio forzato</strong>
    ''' </revision> 
    ''' <revision date="22/09/10">
    ''' <strong>Gestione prezzo_netto_listino</strong>
    ''' </revision> 
    ''' <revision date="18/04/11">
    ''' <strong>Gestione promozione/lista sconto</strong>
    ''' </revision> 
    ''' <revision date="27/05/11">
    ''' <strong>Gestione disabilitaeredita</strong>
    ''' </revision> 
    ''' <revision date="22/10/12">
    ''' <strong>Gestione listino omaggi</strong>
    ''' </revision> 
    ''' <revision date="15/11/12">
    ''' <strong>Associazione elementi ordine elaborazione lista di scarico.</strong>
    ''' </revision> 
    ''' <revision date="24/03/2014">
    ''' <strong>Autimballo dimensione espositore</strong>
    ''' </revision> 
    ''' <revision date="14/10/2014">
    ''' <strong>Impegna il magazzino di fatturazione</strong>
    '''</revision> 
    ''' </revisionHistory>
    Public Function InserisciRigaOrdineVendita(ByVal ChiaveOrdine As Integer,
                                               ByVal NumeroOrdine As String,
                                               ByVal DataOrdine As Integer,
                                               ByVal Intestatario As String,
                                               ByVal ClienteFatturazione As String,
                                               ByVal DataConsegnaRichiesta As Integer,
                                               ByVal DataConsegnaConfermata As Integer,
                                               ByVal ChiaveRigaOfferta As Integer,
                                               ByVal ChiaveOfferta As Integer,
                                               ByVal CausaleVendita As String,
                                               ByVal Magazzino As String,
                                               ByVal Valuta As String,
                                               ByVal TipoProdotto As String,
                                               ByVal TipoRiga As TipoRigaCicloAttivo,
                                               ByVal Prodotto As String,
                                               ByVal UM As String,
                                               ByVal Quantita As Decimal,
                                               ByVal Prezzo As Decimal,
                                               ByVal Sconto1 As Decimal,
                                               ByVal Sconto2 As Decimal,
                                               ByVal Sconto3 As Decimal,
                                               ByVal Sconto4 As Decimal,
                                               ByVal Sconto5 As Decimal,
                                               ByVal Sconto6 As Decimal,
                                               ByVal Sconto7 As Decimal,
                                               ByVal Sconto8 As Decimal,
                                               ByVal Sconto9 As Decimal,
                                               ByVal ScontoNC As Decimal,
                                               ByVal Riferimenti As String,
                                               ByVal DataRiferimenti As Integer,
                                               ByVal Nota As String,
                                               ByVal RiportaNotaSuOrdine As Boolean,
                                               ByVal CodiceIva As String,
                                               ByVal UtenteProprietario As String,
                                               ByVal Capozona As String,
                                               ByVal ProvvigioneCapozona As Decimal,
                                               ByVal Agente As String,
                                               ByVal ProvvigioneAgente As Decimal,
                                               ByVal Negozio As String,
                                               ByVal ProvvigioneNegozio As Decimal,
                                               ByVal Promozione As Integer,
                                               ByVal DistintaBase As String,
                                               ByVal Coupon As Integer,
                                               ByVal Commessa As String,
                                               ByVal Omaggio As Boolean,
                                               ByVal MemorizzaDistintaElos As Boolean,
                                               ByVal AggiornaTestataOrdine As Boolean,
                                               ByVal AbilitaApprovigionamento As Boolean,
                                               ByVal LineaAppPref As String,
                                               ByVal AggiornaAvanzamentoTestataOfferta As Boolean,
                                               ByVal RicalcolaAutoImballi As Boolean,
                                               ByVal ChiaveOrdineProgrammaOri As Integer,
                                               ByVal ChiaveRigaProgrammaOri As Integer,
                                               ByVal DescProdotto As String,
                                               ByVal Consorzio As String,
                                               ByVal Associazione As String,
                                               ByVal AreaManager As String,
                                               ByVal Kkit As Integer,
                                               ByVal MegaCons As String,
                                               ByVal UMVendita As String,
                                               ByVal QuantitaVendita As Decimal,
                                               ByVal PrezzoVendita As Decimal,
                                               ByVal CalcolaReferenza As Boolean,
                                               ByVal ProporzionaValoreSuFatt As Decimal,
                                               ByVal InserisciNoteProdotto As Boolean,
                                               ByVal PrezzoNettoListino As Decimal,
                                               Optional ByVal ForzaCambio As Decimal = 0) As Integer
        ' Holds the key returned by the inner overload, despite its name: a positive row key on
        ' success, or -1 on failure. Any value of zero or less is treated as failure below.
        Dim i_RowsCount As Integer
        ' The connection is created before the Try, so the Finally block can always read its State
        ' without a null check, even when Open fails.
        Dim cn_DBData As New OdbcConnection
        ' The transaction starts as Nothing, so the Catch block can tell whether BeginTransaction
        ' was ever reached before it calls Rollback.
        Dim tr_DBDataTrans As OdbcTransaction = Nothing

        Try
            'SEGUE LA GESTIONE CON TRANSACTION

            'APRO LA CONNESSIONE E INIZIALIZZO LA TRANSACTION
            cn_DBData.ConnectionString = Login.DBAziendaString
            ' This connection carries every write of the insert. The overload called below opens
            ' another connection of its own for reads.
            cn_DBData.Open()
            ' Every write made by the called chain is enlisted in this transaction. Either all of
            ' them are committed together below, or all of them are rolled back in the Catch
            ' block.
            tr_DBDataTrans = cn_DBData.BeginTransaction()

            'ESEGUO LE OPERAZIONI DI CONSISTENZA
            'CHIAMO LA FUNZIONE CON CONNESSIONE E TRANSAZIONE
            i_RowsCount = InserisciRigaOrdineVendita(cn_DBData,
                                                     tr_DBDataTrans,
                                                     ChiaveOrdine,
                                                     NumeroOrdine,
                                                     DataOrdine,
                                                     Intestatario,
                                                     ClienteFatturazione,
                                                     DataConsegnaRichiesta,
                                                     DataConsegnaConfermata,
                                                     ChiaveRigaOfferta,
                                                     ChiaveOfferta,
                                                     CausaleVendita,
                                                     Magazzino,
                                                     Valuta,
                                                     TipoProdotto,
                                                     TipoRiga,
                                                     Prodotto,
                                                     UM,
                                                     Quantita,
                                                     Prezzo,
                                                     Sconto1,
                                                     Sconto2,
                                                     Sconto3,
                                                     Sconto4,
                                                     Sconto5,
                                                     Sconto6,
                                                     Sconto7,
                                                     Sconto8,
                                                     Sconto9,
                                                     ScontoNC,
                                                     Riferimenti,
                                                     DataRiferimenti,
                                                     Nota,
                                                     RiportaNotaSuOrdine,
                                                     CodiceIva,
                                                     UtenteProprietario,
                                                     Capozona,
                                                     ProvvigioneCapozona,
                                                     Agente,
                                                     ProvvigioneAgente,
                                                     Negozio,
                                                     ProvvigioneNegozio,
                                                     Promozione,
                                                     DistintaBase,
                                                     Coupon,
                                                     Commessa,
                                                     Omaggio,
                                                     MemorizzaDistintaElos,
                                                     AggiornaTestataOrdine,
                                                     AbilitaApprovigionamento,
                                                     LineaAppPref,
                                                     AggiornaAvanzamentoTestataOfferta,
                                                     RicalcolaAutoImballi,
                                                     ChiaveOrdineProgrammaOri,
                                                     ChiaveRigaProgrammaOri,
                                                     DescProdotto,
                                                     Consorzio, Associazione, AreaManager, Kkit, MegaCons,
                                                     UMVendita, QuantitaVendita, PrezzoVendita, CalcolaReferenza,
                                                     ProporzionaValoreSuFatt, InserisciNoteProdotto, PrezzoNettoListino, ForzaCambio)
            ' The inner overload logs its own errors and returns -1 instead of throwing. This
            ' check turns that -1 into an exception, so that control reaches the rollback path in
            ' the Catch block.
            If i_RowsCount <= 0 Then
                Throw New Exception("er_InserisciRigaOrdineVendita")
            Else
                'ESEGUO LE OPERAZIONI DI CONSISTENZA
                'IN CASO DI SUCCESSO CONFERMO LE OPERAZIONI ESEGUITE SUL DB INIZIALIZZATO CON LA TRANSAZIONE
                tr_DBDataTrans.Commit()
                'CHIUDO LA CONNESSIONE AL DB
                cn_DBData.Close()
                'RITORNO LA CHIAVE DELLA RIGA INSERITA
                Return i_RowsCount
            End If
        Catch ex As Exception
            ' This block is reached both from an exception raised here (open, begin, commit) and
            ' from the thrown -1 result. The rollback that follows therefore undoes partial writes
            ' such as an inserted row whose notes failed.
            Utility.LogRecord(ex, Login.Utente)
            'QUALSIASI ERRORE INTERVENGA ANNULLO LE OPERAZIONI ESEGUITE SUL DB INIZIALIZZATO CON LA TRANSAZIONE
            If Not tr_DBDataTrans Is Nothing Then tr_DBDataTrans.Rollback()
            ' Callers of this overload get -1 for every kind of failure. Nothing is committed in
            ' that case.
            Return -1
        Finally
            'IN OGNI CASO SE LA CONNESSIONE E' APERTA LA CHIUDO
            If Not cn_DBData.State = ConnectionState.Closed Then cn_DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Funzione che inserisce i dati della riga ordine cliente.
    '''                                                RICALCOLA PROGR. GIACENZE - IMPEGNI
    '''                                                INSERISCE RIGA
    '''                                                RECUPERA CODICE DISTINTA BASE
    '''                                                GESTISCE LE TESTATE DELL'OFFERTA VENDITA
    '''                                                GESTISCE LA DISTINTA BASE
    ''' </summary>
    ''' <returns>Chiave della riga o -1 in caso di errore</returns>
    ''' <remarks>ForzaCambio se valorizzato è il cambio forzato che deve essere utilizzato al posto di quello calcolato al fine nel calcolo della valuta di riga</remarks>
    ''' <revisionHistory>
    ''' <revision date="15/11/2012">
    ''' <strong>Associazione elementi ordine elaborazione lista di scarico.</strong>
    ''' </revision> 
    ''' <revision date="09/11/09">
    ''' <strong>Modifiche gestione commessa.</strong>
    ''' </revision> 
    ''' <revision date="17/04/09">
    ''' <strong>InserisciRigaOrdineVendita</strong>
    ''' </revision> 
    ''' <revision date="14/05/09">
    ''' <strong>Gestione distinta promozione</strong>
    ''' </revision> 
    ''' <revision date="20/05/09">
    ''' <strong>Gestione avanzamento offertavendita</strong>
    ''' </revision> 
    ''' <revision date="28/08/09">
    ''' <strong>Gestione richiesta di produzione</strong>
    ''' </revision> 
    ''' <revision date="23/10/09">
    ''' <strong>Gestione roles e rolesclasse</strong>
    ''' </revision> 
    ''' <revision date="26/11/09">
    ''' <strong>Gestione vocioperazione riferimentopadre e gruppoproduzione</strong>
    ''' </revision> 
    ''' <revision date="15/01/10">
    ''' <strong>Gestione note carrello</strong>
    ''' </revision> 
    ''' <revision date="05/04/10">
    ''' <strong>Gestione descrizione prodotto</strong>
    ''' </revision> 
    ''' <revision date="28/07/10">
    ''' <strong>Gestione cambio forzato</strong>
    ''' </revision> 
    ''' <revision date="22/09/10">
    ''' <strong>Gestione prezzo_netto_listino</strong>
    ''' </revision> 
    ''' <revision date="18/04/11">
    ''' <strong>Gestione promozione/lista sconto</strong>
    ''' </revision> 
    ''' <revision date="27/05/11">
    ''' <strong>Gestione disabilitaeredita</strong>
    ''' </revision> 
    ''' <revision date="22/10/12">
    ''' <strong>Gestione listino omaggi</strong>
    ''' </revision> 
    ''' <revision date="15/11/12">
    ''' <strong>Associazione elementi ordine elaborazione lista di scarico.</strong>
    ''' </revision> 
    ''' <revision date="08/09/2014">
    ''' <strong>Associazione HO.Re.Ca Vino</strong>
    ''' </revision> 
    ''' <revision date="14/10/2014">
    ''' <strong>Impegna il magazzino di fatturazione</strong>
    '''</revision> 
    ''' </revisionHistory>
    Public Function InserisciRigaOrdineVendita(ByRef DBdata As OdbcConnection,
                                               ByRef DBdataTran As OdbcTransaction,
                                               ByVal ChiaveOrdine As Integer,
                                               ByVal NumeroOrdine As String,
                                               ByVal DataOrdine As Integer,
                                               ByVal Intestatario As String,
                                               ByVal ClienteFatturazione As String,
                                               ByVal DataConsegnaRichiesta As Integer,
                                               ByVal DataConsegnaConfermata As Integer,
                                               ByVal ChiaveRigaOfferta As Integer,
                                               ByVal ChiaveOfferta As Integer,
                                               ByVal CausaleVendita As String,
                                               ByVal Magazzino As String,
                                               ByVal Valuta As String,
                                               ByVal TipoProdotto As String,
                                               ByVal TipoRiga As TipoRigaCicloAttivo,
                                               ByVal CodiceProdotto As String,
                                               ByVal UnitaMisura As String,
                                               ByVal Quantita As Decimal,
                                               ByVal Prezzo As Decimal,
                                               ByVal Sconto1 As Decimal,
                                               ByVal Sconto2 As Decimal,
                                               ByVal Sconto3 As Decimal,
                                               ByVal Sconto4 As Decimal,
                                               ByVal Sconto5 As Decimal,
                                               ByVal Sconto6 As Decimal,
                                               ByVal Sconto7 As Decimal,
                                               ByVal Sconto8 As Decimal,
                                               ByVal Sconto9 As Decimal,
                                               ByVal ScontoNC As Decimal,
                                               ByVal Riferimenti As String,
                                               ByVal DataRiferimenti As Integer,
                                               ByVal Nota As String,
                                               ByVal RiportaNotaSuOrdine As Boolean,
                                               ByVal CodiceIva As String,
                                               ByVal UtenteProprietario As String,
                                               ByVal Capozona As String,
                                               ByVal ProvvigioneCapozona As Decimal,
                                               ByVal Agente As String,
                                               ByVal ProvvigioneAgente As Decimal,
                                               ByVal Negozio As String,
                                               ByVal ProvvigioneNegozio As Decimal,
                                               ByVal Promozione As Integer,
                                               ByVal DistintaBase As String,
                                               ByVal Coupon As Integer,
                                               ByVal Commessa As String,
                                               ByVal Omaggio As Boolean,
                                               ByVal MemorizzaDistintaElos As Boolean,
                                               ByVal AggiornaTestataOrdine As Boolean,
                                               ByVal AbilitaApprovigionamento As Boolean,
                                               ByVal LineaApprovvPref As String,
                                               ByVal AggiornaAvanzamentoTestataOfferta As Boolean,
                                               ByVal RicalcolaAutoImballi As Boolean,
                                               ByVal ChiaveOrdineProgrammaOri As Integer,
                                               ByVal ChiaveRigaProgrammaOri As Integer,
                                               ByVal DescProdotto As String,
                                               ByVal Consorzio As String,
                                               ByVal Associazione As String,
                                               ByVal AreaManager As String,
                                               ByVal Kkit As Integer,
                                               ByVal MegaCons As String,
                                               ByVal UMVendita As String,
                                               ByVal QuantitaVendita As Decimal,
                                               ByVal PrezzoVendita As Decimal,
                                               ByVal CalcolaReferenza As Boolean,
                                               ByVal ProporzionaValoreSuFatt As Decimal,
                                               ByVal InserisciNoteProdotto As Boolean,
                                               ByVal PrezzoNettoListino As Decimal,
                                               Optional ByVal ForzaCambio As Decimal = 0) As Integer
        ' Receives the row key from the innermost overload: positive on success, -1 on failure.
        Dim i_RowsCount As Integer
        ' A separate connection is opened here and passed as DBdataRead. Reads made through it do
        ' not carry the caller's transaction object, while all writes still use DBdata and
        ' DBdataTran.
        Dim cn_DBData As New OdbcConnection

        ' This overload neither begins, commits nor rolls back anything. The caller owns
        ' DBdataTran and must roll it back when -1 comes back.
        Try
            'APRO LA CONNESSIONE
            cn_DBData.ConnectionString = Login.DBAziendaString
            ' The read connection uses the same company connection string as the outer overload,
            ' so both connections reach the same database.
            cn_DBData.Open()

            'CHIAMO LA FUNZIONE CON CONNESSIONE E TRANSAZIONE
            i_RowsCount = InserisciRigaOrdineVendita(DBdata,
                                                     DBdataTran,
                                                     cn_DBData,
                                                     ChiaveOrdine,
                                                     NumeroOrdine,
                                                     DataOrdine,
                                                     Intestatario,
                                                     ClienteFatturazione,
                                                     DataConsegnaRichiesta,
                                                     DataConsegnaConfermata,
                                                     ChiaveRigaOfferta,
                                                     ChiaveOfferta,
                                                     CausaleVendita,
                                                     Magazzino,
                                                     Valuta,
                                                     TipoProdotto,
                                                     TipoRiga,
                                                     CodiceProdotto,
                                                     UnitaMisura,
                                                     Quantita,
                                                     Prezzo,
                                                     Sconto1,
                                                     Sconto2,
                                                     Sconto3,
                                                     Sconto4,
                                                     Sconto5,
                                                     Sconto6,
                                                     Sconto7,
                                                     Sconto8,
                                                     Sconto9,
                                                     ScontoNC,
                                                     Riferimenti,
                                                     DataRiferimenti,
                                                     Nota,
                                                     RiportaNotaSuOrdine,
                                                     CodiceIva,
                                                     UtenteProprietario,
                                                     Capozona,
                                                     ProvvigioneCapozona,
                                                     Agente,
                                                     ProvvigioneAgente,
                                                     Negozio,
                                                     ProvvigioneNegozio,
                                                     Promozione,
                                                     DistintaBase,
                                                     Coupon,
                                                     Commessa,
                                                     Omaggio,
                                                     MemorizzaDistintaElos,
                                                     AggiornaTestataOrdine,
                                                     AbilitaApprovigionamento,
                                                     LineaApprovvPref,
                                                     AggiornaAvanzamentoTestataOfferta,
                                                     RicalcolaAutoImballi,
                                                     ChiaveOrdineProgrammaOri,
                                                     ChiaveRigaProgrammaOri,
                                                     DescProdotto,
                                                     Consorzio,
                                                     Associazione,
                                                     AreaManager,
                                                     Kkit,
                                                     MegaCons,
                                                     UMVendita,
                                                     QuantitaVendita,
                                                     PrezzoVendita,
                                                     CalcolaReferenza,
                                                     ProporzionaValoreSuFatt,
                                                     InserisciNoteProdotto,
                                                     PrezzoNettoListino,
                                                     ForzaCambio)
            ' Converts the inner -1 into an exception. The read connection is then closed by the
            ' Finally block rather than by the line below.
            If i_RowsCount <= 0 Then Throw New Exception("er_InserisciRigaOrdineVendita")

            'CHIUDO LA CONNESSIONE
            cn_DBData.Close()

            ' Returned only after a positive key has been checked. The caller's transaction is
            ' still open at this point and still has to be committed.
            Return i_RowsCount
        Catch ex As Exception
            ' Failures are logged here as well as in the inner overload. A single failing insert
            ' can therefore produce two log records.
            Utility.LogRecord(ex, Login.Utente)
            ' No rollback is done here, because the transaction belongs to the caller. Writes
            ' already made on DBdataTran stay pending until the caller decides.
            Return -1
        Finally
            'IN OGNI CASO SE LA CONNESSIONE E' APERTA LA CHIUDO
            If Not cn_DBData.State = ConnectionState.Closed Then cn_DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Funzione che inserisce i dati della riga ordine cliente.
    '''                                                RICALCOLA PROGR. GIACENZE - IMPEGNI
    '''                                                INSERISCE RIGA
    '''                                                RECUPERA CODICE DISTINTA BASE
    '''                                                GESTISCE LE TESTATE DELL'OFFERTA VENDITA
    '''                                                GESTISCE LA DISTINTA BASE
    ''' </summary>
    ''' <returns>Chiave della riga o -1 in caso di errore</returns>
    ''' <remarks>ForzaCambio se valorizzato è il cambio forzato che deve essere utilizzato al posto di quello calcolato al fine nel calcolo della valuta di riga</remarks>
    ''' <revisionHistory>
    ''' <revision date="15/11/2012">
    ''' <strong>Associazione elementi ordine elaborazione lista di scarico.</strong>
    ''' </revision> 
    ''' <revision date="09/11/09">
    ''' <strong>Modifiche gestione commessa.</strong>
    ''' </revision> 
    ''' <revision date="17/04/09">
    ''' <strong>InserisciRigaOrdineVendita</strong>
    ''' </revision> 
    ''' <revision date="14/05/09">
    ''' <strong>Gestione distinta promozione</strong>
    ''' </revision> 
    ''' <revision date="20/05/09">
    ''' <strong>Gestione avanzamento offertavendita</strong>
    ''' </revision> 
    ''' <revision date="28/08/09">
    ''' <strong>Gestione richiesta di produzione</strong>
    ''' </revision> 
    ''' <revision date="23/10/09">
    ''' <strong>Gestione roles e rolesclasse</strong>
    ''' </revision> 
    ''' <revision date="26/11/09">
    ''' <strong>Gestione vocioperazione riferimentopadre e gruppoproduzione</strong>
    ''' </revision> 
    ''' <revision date="15/01/10">
    ''' <strong>Gestione note carrello</strong>
    ''' </revision> 
    ''' <revision date="05/04/10">
    ''' <strong>Gestione descrizione prodotto</strong>
    ''' </revision> 
    ''' <revision date="28/07/10">
    ''' <strong>Gestione cambio forzato</strong>
    ''' </revision> 
    ''' <revision date="22/09/10">
    ''' <strong>Gestione prezzo_netto_listino</strong>
    ''' </revision> 
    ''' <revision date="18/04/11">
    ''' <strong>Gestione promozione/lista sconto</strong>
    ''' </revision> 
    ''' <revision date="27/05/11">
    ''' <strong>Gestione disabilitaeredita</strong>
    ''' </revision> 
    ''' <revision date="22/10/12">
    ''' <strong>Gestione listino omaggi</strong>
    ''' </revision> 
    ''' <revision date="15/11/12">
    ''' <strong>Associazione elementi ordine elaborazione lista di scarico.</strong>
    ''' </revision> 
    ''' <revision date="24/03/2014">
    ''' <strong>Autimballo dimensione espositore</strong>
    ''' </revision> 
    ''' </revisionHistory>
    Public Function InserisciRigaOrdineVendita(ByRef DBdata As OdbcConnection,
                                               ByRef DBdataTran As OdbcTransaction,
                                               ByRef DBdataRead As OdbcConnection,
                                               ByVal ChiaveOrdine As Integer,
                                               ByVal NumeroOrdine As String, ByVal DataOrdine As Integer,
                                               ByVal Intestatario As String, ByVal ClienteFatturazione As String,
                                               ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer,
                                               ByVal ChiaveRigaOfferta As Integer, ByVal ChiaveOfferta As Integer,
                                               ByVal CausaleVendita As String, ByVal Magazzino As String, ByVal Valuta As String, ByVal TipoProdotto As String,
                                               ByVal TipoRiga As TipoRigaCicloAttivo, ByVal CodiceProdotto As String, ByVal UnitaMisura As String, ByVal Quantita As Decimal,
                                               ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal,
                                               ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal,
                                               ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal,
                                               ByVal Riferimenti As String, ByVal DataRiferimenti As Integer,
                                               ByVal Nota As String, ByVal RiportaNotaSuOrdine As Boolean, ByVal CodiceIva As String,
                                               ByVal UtenteProprietario As String, ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal,
                                               ByVal Agente As String, ByVal ProvvigioneAgente As Decimal, ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal,
                                               ByVal Promozione As Integer, ByVal DistintaBase As String, ByVal Coupon As Integer, ByVal Commessa As String,
                                               ByVal Omaggio As Boolean, ByVal MemorizzaDistintaElos As Boolean, ByVal AggiornaTestataOrdine As Boolean,
                                               ByVal AbilitaApprovigionamento As Boolean, ByVal LineaApprovvPref As String, ByVal AggiornaAvanzamentoTestataOfferta As Boolean,
                                               ByVal RicalcolaAutoImballi As Boolean, ByVal ChiaveOrdineProgrammaOri As Integer, ByVal ChiaveRigaProgrammaOri As Integer,
                                               ByVal DescProdotto As String, ByVal Consorzio As String, ByVal Associazione As String, ByVal AreaManager As String,
                                               ByVal Kkit As Integer,
                                               ByVal MegaCons As String, ByVal UMVendita As String, ByVal QuantitaVendita As Decimal, ByVal PrezzoVendita As Decimal,
                                               ByVal CalcolaReferenza As Boolean, ByVal ProporzionaValoreSuFatt As Decimal, ByVal InserisciNoteProdotto As Boolean,
                                               ByVal PrezzoNettoListino As Decimal, Optional ByVal ForzaCambio As Decimal = 0) As Integer
        ' Set to zero before the insert, then to the key returned by
        ' InserisciRigaOrdineVendita_Dati. Every later step is attached to that key: notes,
        ' packaging, requests, references, bill of materials, program link and logistics.
        Dim i_ChiaveRigaOrdine As Integer

        ' The product, customer and logistics helpers are built up front with the same Login, even
        ' when the row is not a product. The logistics helper is needed in every case, because its
        ' update runs unconditionally at the end.
        Dim fn_Prodotto As New FunzioniProdotti(Login)
        ' Used twice: for the billing customer, which is required for every row, and for the
        ' holder, which is required only for product rows.
        Dim fn_Elementi As New FunzioniElementi(Login)
        Dim fn_Logistica As New FunzioniLogistica(Login)
        ' fn_OffVen is created when ChiaveRigaOfferta is above zero, or later when the offer
        ' progress update needs it. The referenza lookup below is guarded by the first test.
        Dim fn_OffVen As FunzioniOfferteVendita = Nothing

        ' The unit price used for values comes from PrezzoVendita and the nine discounts through
        ' CalcolaPrezzoScontatoRigaOrdine, with Omaggio passed along. Prezzo and ScontoNC are not
        ' part of this calculation and go to the insert unchanged. The row values below multiply
        ' that price by QuantitaVendita, not by Quantita. Cambio starts at 1, and the
        ' company-currency price starts equal to the document price, so rows already in the
        ' company currency skip conversion.
        Try
            'CREO L'OGGETTO OFFERTAVENDITA SE E' STATA PASSATA LA CHIAVE DELLA RIGA
            '-------------------------------------------------------------------------------
            If ChiaveRigaOfferta > 0 Then fn_OffVen = New FunzioniOfferteVendita(Login)

            'INSERISCO I DATI
            '-------------------------------------------------------------------------------
            i_ChiaveRigaOrdine = 0


            '-------------------------------------------------------------------------------------
            '77454 CALCOLO DEL PREZZORIGASCONTATO
            '-------------------------------------------------------------------------------------
            'calcolo il prezzo partendo da sconti e prezzo
            Dim PrezzoRigaLordo As Decimal = CalcolaPrezzoScontatoRigaOrdine(PrezzoVendita, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, Omaggio)

            '-------------------------------------------------------------------------------------
            'CALCOLO IN CAMBIO 
            '-------------------------------------------------------------------------------------
            Dim Cambio As Decimal = 1
            'prezzo o in valuta azienda EURO
            Dim _prezzoRigaLordoEURO As Decimal = PrezzoRigaLordo

            'se il doumento e' fatto in valuta diversa dalla valuta azienda allora calcolo il cambio
            If Login.ValutaAzienda <> Valuta Then
                ' A positive ForzaCambio takes priority over any looked-up rate. Zero or a
                ' negative value falls through to the lookup by order date.
                If ForzaCambio > 0 Then
                    ' The forced rate is also the value later stored on the row through
                    ' InserisciRigaOrdineVendita_Dati, so the stored rate and the converted value
                    ' stay consistent.
                    Cambio = ForzaCambio

                    ' The forced rate is read as units of document currency per unit of company
                    ' currency, so the price is divided by it. Example: a discounted price of
                    ' 110.00 with ForzaCambio 1.10 gives 100.00 in company currency.
                    _prezzoRigaLordoEURO = PrezzoRigaLordo / Cambio
                Else
                    ' The rate is looked up within the write transaction for DataOrdine, and
                    ' Cambio is passed along with the price. After this branch both line values
                    ' are rounded to two decimals with MidpointRounding.AwayFromZero. Example:
                    ' price 0.125 × quantity 1 gives 0.13, where banker's rounding would give
                    ' 0.12. Another example: price 1.2345 × quantity 3 = 3.7035 gives 3.70.
                    _prezzoRigaLordoEURO = Utility.CambioValuta(DBdata, DBdataTran, Login.ValutaAzienda, Valuta, DataOrdine, PrezzoRigaLordo, Cambio)
                End If
            End If

            'calcolo del valore orginario 
            '------------------------------------------------------------------------------------------------------
            Dim ValoreRigaOrdineVal As Decimal = System.Math.Round(PrezzoRigaLordo * QuantitaVendita, 2, MidpointRounding.AwayFromZero)
            'CALCOLO DEL VALORE IN EURO
            Dim ValoreRigaOrdineEUR As Decimal = System.Math.Round(_prezzoRigaLordoEURO * QuantitaVendita, 2, MidpointRounding.AwayFromZero)
            '-------------------------------------------------------------------------------------
            '-------------------------------------------------------------------------------------


            '------------------------------------------------------------------------------------------------------
            'MODIFICA DEL CAMPO GUADAGNOPREVISTO DELLA COMMESSA
            '------------------------------------------------------------------------------------------------------
            If Trim(Commessa) <> "" Then
                ' A blank or whitespace-only Commessa skips the job update entirely. Otherwise the
                ' job header is read within the same transaction, so an update made earlier in
                ' that transaction is seen.
                Dim fn_Com As New FunzioniCommessa(Login)
                Dim st_Com As TestataCommessa = fn_Com.RecuperaTestataCommessa(DBdata, DBdataTran, Commessa, False)
                ' A job code that returns a header with an empty Codice is treated as not found,
                ' and it aborts the whole insert.
                If Trim(st_Com.Codice) = "" Then Throw New Exception("er_RecuperaTestataCommessa_" & Commessa)
                ' The company-currency row value is added on top of the stored expected profit.
                ' Example: GuadagnoPrevisto 500.00 and a row value of 120.50 store 620.50. The
                ' update happens before the row is inserted, so a later failure relies on the
                ' transaction to undo it.
                If Not fn_Com.ModificaGuadagnoPrevistoCommessa(DBdata, DBdataTran, st_Com.Codice, Convert.ToDouble(ValoreRigaOrdineEUR) + st_Com.GuadagnoPrevisto) Then Throw New Exception("er_ModificaGuadagnoPrevistoCommessa_" & st_Com.Codice)
            End If

            'RECUPERA ANAGRAFICA ELEMENTI
            Dim StrElemento As FunzioniElementi.AnagraficaElementi = fn_Elementi.PrelevaAnagraficaElementi(DBdataRead, ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            ' The billing customer must exist, or no row is written. Its record is read through
            ' the read connection, without addresses or the other optional parts.
            If Trim(StrElemento.Codice) = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & ClienteFatturazione)

            'RECUPERO DATI MEGAASSOCIAZIONE
            Dim CodiceMegaAssociazione = fn_Elementi.RecuperaMegaAssociazione(DBdataRead, StrElemento)
            ' The association is derived from the billing customer's record, and it is stored with
            ' the row. Nothing means the lookup failed, while any other value, including an empty
            ' one, is accepted.
            If CodiceMegaAssociazione Is Nothing Then Throw New Exception("er_RecuperaMegaAssociazione_" & StrElemento.Codice)

            'CHIAMO LA FUNZIONE PER INSERIRE IN TABELLA
            i_ChiaveRigaOrdine = InserisciRigaOrdineVendita_Dati(DBdata,
                                                                 DBdataTran,
                                                                 DBdataRead,
                                                                 ChiaveOrdine, NumeroOrdine, DataOrdine, CausaleVendita, Magazzino, Intestatario, ClienteFatturazione, Valuta,
                                                                 DataConsegnaRichiesta, DataConsegnaConfermata, TipoProdotto, TipoRiga, CodiceProdotto, UnitaMisura,
                                                                 Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC,
                                                                 Riferimenti, DataRiferimenti, ChiaveOfferta, ChiaveRigaOfferta, CodiceIva,
                                                                 UtenteProprietario, Capozona, ProvvigioneCapozona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio, Promozione, DistintaBase, Coupon,
                                                                 Commessa, Omaggio, DescProdotto, Consorzio, Associazione, AreaManager,
                                                                 ValoreRigaOrdineEUR, Cambio, ValoreRigaOrdineVal, Kkit, MegaCons, UMVendita, QuantitaVendita, PrezzoVendita, ProporzionaValoreSuFatt,
                                                                 CodiceMegaAssociazione, PrezzoNettoListino)
            ' This is the actual table insert, which receives the computed values, the rate and
            ' the association. A key of zero or less aborts the remaining steps.
            If i_ChiaveRigaOrdine <= 0 Then Throw New Exception("er_InserisciRigaOrdineVendita_Dati")

            'GESTISCO L'INSERIMENTO DELLA NOTA FORNITA DAL CHIAMANTE (SE INDICATA)
            If Nota.Trim <> "" Then
                ' A user note is added only when the trimmed text is not empty, and Nota must not
                ' be Nothing, or the Trim call fails and the method returns -1. The single
                ' RiportaNotaSuOrdine flag is passed for five of the six carry-over flags. The
                ' remaining one is fixed to False.
                If Not InserisciNotaRigaOrdine(DBdata, DBdataTran, i_ChiaveRigaOrdine, ChiaveOrdine, Nota, TipoNota.Utente, RiportaNotaSuOrdine, RiportaNotaSuOrdine, RiportaNotaSuOrdine, RiportaNotaSuOrdine, False, RiportaNotaSuOrdine) Then Throw New Exception("er_InserisciNotaRigaOrdine")
            End If

            '-------------------------------------------------------------------------------
            'SE LA RIGA E' UN PRODOTTO
            '-------------------------------------------------------------------------------
            If TipoRiga = TipoRigaCicloAttivo.Prodotto Then
                'RECUPERO ANAGRAFICA CLIENTE PER LINGUA
                Dim SrtIntestatario As FunzioniElementi.AnagraficaElementi = fn_Elementi.PrelevaAnagraficaElementi(DBdataRead, Intestatario, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                ' For product rows the holder must also exist. Its Lingua value selects which
                ' product notes are copied below.
                If Trim(SrtIntestatario.Codice) = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Intestatario)

                'RECUPERO DEI COMMENTI BASE OGGETTO "R" RIGA ORDINE
                If InserisciNoteProdotto Then
                    '--------------------------------------------------------------------------------------------
                    'INIZIO CARICAMENTO E INSERIMENTO DELLE NOTE
                    '--------------------------------------------------------------------------------------------
                    '  RECUPERO DI TUTTE LE NOTE ASSOCIATE AL PRODOTTO SELEZIONATO
                    Dim pArrayNoteProdotto As ArrayList
                    ' Product notes are read within the write transaction, in the TextBox form,
                    ' and only when InserisciNoteProdotto is set. A Nothing result simply means
                    ' there are no notes to copy.
                    pArrayNoteProdotto = fn_Prodotto.RecuperaNote(DBdata, DBdataTran, CodiceProdotto, ModalitaRestituzioneNota.TextBox)

                    '  CONTROLLO CHE SIANO SELEZIONATE LE NOTE  DA RIPORTARE BASE OGGETTO RIGAORDINEVENDITA
                    If pArrayNoteProdotto Is Nothing = False Then
                        ' Each note's TIPIDOCUMENTO text is searched by substring to decide both
                        ' whether it is copied and which later documents it is carried to.
                        For Each pNota As FunzioniCommenti.Nota In pArrayNoteProdotto
                            ' A note is copied when three things hold. Its document list must
                            ' contain ORDINEVENDITA. Its LINGUA must be empty or match the
                            ' holder's language case-insensitively. When the row comes from an
                            ' offer, its list must not also contain OFFERTAVENDITA. Example:
                            ' TIPIDOCUMENTO "ORDINEVENDITA DDTVENDITA" with empty LINGUA is copied
                            ' on a direct order. On an offer-based order, "ORDINEVENDITA
                            ' OFFERTAVENDITA" is skipped.
                            If (pNota.CampiCodice("TIPIDOCUMENTO") & "").trim <> "" AndAlso pNota.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("ORDINEVENDITA") <> -1 AndAlso
                                        (((pNota.CampiCodice("LINGUA") & "").trim = "" OrElse (pNota.CampiCodice("LINGUA") & "").trim.ToLower = SrtIntestatario.Lingua.ToLower) AndAlso (ChiaveRigaOfferta <= 0 OrElse pNota.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("OFFERTAVENDITA") = -1)) Then
                                ' The four carry-over flags start False for each note and are set
                                ' independently, so one note can be flagged for several later
                                ' documents at once.
                                Dim RiportaRigaAllestimentoVendita As Boolean = False
                                Dim RiportaRigaEmissioneDDTVendita As Boolean = False
                                Dim RiportaRigaEmissioneFatturaVendita As Boolean = False
                                Dim RiportaRigaOrdineProduzione As Boolean = False
                                ' Substring tests mean any TIPIDOCUMENTO text containing these
                                ' words sets the flag, whatever separator or order it uses.
                                If pNota.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("ALLESTIMENTOVENDITA") <> -1 Then RiportaRigaAllestimentoVendita = True
                                If pNota.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("DDTVENDITA") <> -1 Then RiportaRigaEmissioneDDTVendita = True
                                If pNota.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("FATTURAVENDITA") <> -1 Then RiportaRigaEmissioneFatturaVendita = True
                                ' ORDINEPRODUZIONE maps to the last flag of
                                ' InserisciNotaRigaOrdine. The flag before it is always False for
                                ' copied product notes, and the first one is always True.
                                If pNota.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("ORDINEPRODUZIONE") <> -1 Then RiportaRigaOrdineProduzione = True
                                'Inserimento dei commenti base nella riga ordine di vendita
                                If Not InserisciNotaRigaOrdine(DBdata, DBdataTran, i_ChiaveRigaOrdine, ChiaveOrdine, pNota.pa, TipoNota.RiportataDaProdotto, True, RiportaRigaAllestimentoVendita, RiportaRigaEmissioneDDTVendita, RiportaRigaEmissioneFatturaVendita, False, RiportaRigaOrdineProduzione) Then Throw New Exception("er_InserisciNotaRigaOrdine")
                            End If
                        Next
                    End If
                    '--------------------------------------------------------------------------------------------
                    'FINE CARICAMENTO E INSERIMENTO DELLE NOTE
                    '--------------------------------------------------------------------------------------------
                End If

                'DEVO RICALCOLARE I PROGR.GIACENZE - IMPEGNI
                '-------------------------------------------------------------------------------
                'DECIDO SE RICALCOLARE LA GESTIONE DEGLI IMBALLI E RICALCOLO
                If RicalcolaAutoImballi Then
                    ' Packaging groups are recalculated only on request and only after the row
                    ' exists, because the recalculation is keyed by the new row.
                    If Not RicalcolaGruppoImballiRigaOrdine(DBdata, DBdataTran, i_ChiaveRigaOrdine) Then Throw New Exception("er_RicalcolaGruppoImballiRigaOrdine")
                End If


                'SE L'OPERAZIONE PREVEDE APPROVIGIONAMENTO ESEGUO IL MAIN DELLE RICHIESTE DI PRODUZIONE/ACQUISTO
                '-------------------------------------------------------------------------------
                Dim ArrAppProdotto As ArrayList = fn_Prodotto.RecuperaApprovigionamentiProdotto(DBdata, DBdataTran, CodiceProdotto)
                ' Supply requests are written whenever the product returns at least one supply
                ' record. None of the Boolean parameters is tested here, so only the product's
                ' configuration decides whether this step runs.
                If Not ArrAppProdotto Is Nothing AndAlso ArrAppProdotto.Count > 0 Then
                    'CREO LO OGGETTO PER SCRIVERE LE RICHIESTE 
                    Dim fn_Richieste As New FunzioniRichieste(Login)
                    ' The first supply record is the default choice. An empty or Nothing preferred
                    ' line keeps it.
                    Dim StrApprovigionamento As FunzioniProdotti.ApprovigionamentoProdotto = ArrAppProdotto.Item(0)
                    ' When a preferred line is given, the first record whose LineaProduzione
                    ' equals it exactly replaces the default. If no record matches, the first
                    ' record stays selected.
                    If Not LineaApprovvPref Is Nothing AndAlso LineaApprovvPref.Trim <> "" Then
                        For Each StrAppProdotto As FunzioniProdotti.ApprovigionamentoProdotto In ArrAppProdotto
                            If StrAppProdotto.LineaProduzione = LineaApprovvPref Then
                                StrApprovigionamento = StrAppProdotto
                                Exit For
                            End If
                        Next
                    End If

                    ' The request date prefers the confirmed delivery date and falls back to the
                    ' requested one. If neither passes Utility.IsDate, the insert fails. This
                    ' check runs only for products that have supply records, so other rows accept
                    ' missing dates.
                    Dim Data As Integer = 0
                    If Utility.IsDate(DataConsegnaConfermata) Then
                        Data = DataConsegnaConfermata
                    ElseIf Utility.IsDate(DataConsegnaRichiesta) Then
                        Data = DataConsegnaRichiesta
                    Else
                        Throw New Exception("er_datanoninserita")
                    End If

                    ' Purchase, external production and internal production each call the same
                    ' request function with the same arguments, including Quantita converted to
                    ' Double and the chosen line. A supply type other than these three writes no
                    ' request and raises no error.
                    If StrApprovigionamento.TipoApprovigionamento = FunzioniProdotti.TipologiaApprovigionamentoProdotto.Acquisto Then
                        'ESECUZIONE PER RICHIESTE DI ACQUISTO
                        Dim RetRic As Integer = fn_Richieste.InserisciRichiestaPerOrdineVendita(DBdata,
                                                                                                DBdataTran,
                                                                                                CodiceProdotto,
                                                                                                UnitaMisura,
                                                                                                Convert.ToDouble(Quantita),
                                                                                                ChiaveOrdine,
                                                                                                i_ChiaveRigaOrdine,
                                                                                                Intestatario,
                                                                                                "",
                                                                                                StrApprovigionamento.LineaProduzione,
                                                                                                Data)
                        ' A request key of zero or less aborts the insert. The message carries the
                        ' order key and the product code.
                        If RetRic <= 0 Then Throw New Exception("er_InserisciRichiesta_" & ChiaveOrdine & "_" & CodiceProdotto)
                    ElseIf StrApprovigionamento.TipoApprovigionamento = FunzioniProdotti.TipologiaApprovigionamentoProdotto.ProduzioneEsterna Then
                        'ESECUZIONE PER RICHIESTE DI PRODUZIONE ESTERNA
                        Dim RetRic As Integer = fn_Richieste.InserisciRichiestaPerOrdineVendita(DBdata,
                                                                                                DBdataTran,
                                                                                                CodiceProdotto,
                                                                                                UnitaMisura,
                                                                                                Convert.ToDouble(Quantita),
                                                                                                ChiaveOrdine,
                                                                                                i_ChiaveRigaOrdine,
                                                                                                Intestatario,
                                                                                                "",
                                                                                                StrApprovigionamento.LineaProduzione,
                                                                                                Data)
                        If RetRic <= 0 Then Throw New Exception("er_InserisciRichiesta_" & ChiaveOrdine & "_" & CodiceProdotto)
                    ElseIf StrApprovigionamento.TipoApprovigionamento = FunzioniProdotti.TipologiaApprovigionamentoProdotto.ProduzioneInterna Then
                        'ESECUZIONE PER RICHIESTE DI PRODUZIONE INTERNA
                        Dim RetRic As Integer = fn_Richieste.InserisciRichiestaPerOrdineVendita(DBdata,
                                                                                                DBdataTran,
                                                                                                CodiceProdotto,
                                                                                                UnitaMisura,
                                                                                                Convert.ToDouble(Quantita),
                                                                                                ChiaveOrdine,
                                                                                                i_ChiaveRigaOrdine,
                                                                                                Intestatario,
                                                                                                "",
                                                                                                StrApprovigionamento.LineaProduzione,
                                                                                                Data)
                        If RetRic <= 0 Then Throw New Exception("er_InserisciRichiesta_" & ChiaveOrdine & "_" & CodiceProdotto)
                    End If
                End If


                'RICALCOLO GIACENZE E IMPEGNI SULLA TABELLA PRODOTTIMAGAZZINO
                '-------------------------------------------------------------------------------
                Dim fn_Mag As New FunzioniMagazzino(Login)
                ' Stock and commitment totals for this product and warehouse are recalculated
                ' after the row is written, on the same transaction, so the new row is part of the
                ' data the recalculation reads.
                If Not fn_Mag.RicalcolaProgrGiacenze_ImpegniMaga_OrdVen(DBdata, DBdataTran, CodiceProdotto, Magazzino) Then Throw New Exception("er_RicalcolaProgrGiacenze_ImpegniMaga_OrdVen_" & CodiceProdotto & "_" & Magazzino)
                'EFFETTUO EVENTUALI OPERAZIONI SULLE REFERENZE
                If CalcolaReferenza Then
                    ' True means CalcolaReferenzeRiga should compute references itself. It
                    ' switches to False only when a reference has been copied from the originating
                    ' offer row.
                    Dim CalcolaReferenzeRighe As Boolean = True
                    'VERIFICO SE PROVENGO DA UNA OFFERTA PER ATTRIBUIRE LA REFERENZA FORNITA
                    If ChiaveRigaOfferta > 0 Then
                        'RECUPERO LA REFERENZA
                        Dim StrRefRiga As FunzioniOfferteVendita.ReferenzaRiga = fn_OffVen.RecuperaReferenzaRiga(DBdataRead, ChiaveRigaOfferta)
                        ' The offer row's reference is read through the read connection. A key of
                        ' zero or less means the offer row has none, and the computed path is
                        ' kept.
                        If StrRefRiga.Chiave > 0 Then
                            ' Copies the offer row's reference code, description, labels and extra
                            ' description onto the new order row.
                            If Not InserisciReferenzaRiga(DBdata, DBdataTran, ChiaveOrdine, i_ChiaveRigaOrdine, StrRefRiga.CodiceReferenza, StrRefRiga.DescrizioneReferenza, StrRefRiga.Etichette, StrRefRiga.DescrizioneAggiuntiva) Then Throw New Exception("Er_CalcolaReferenzeRiga_" & i_ChiaveRigaOrdine)
                            CalcolaReferenzeRighe = False
                        End If
                    End If
                    ' Always called when CalcolaReferenza is set, with the flag computed above.
                    ' Both the copied and the computed case therefore pass through the same
                    ' function, with the product, holder and order date.
                    If Not CalcolaReferenzeRiga(DBdata, DBdataTran, CodiceProdotto, ChiaveOrdine, i_ChiaveRigaOrdine, Intestatario, DataOrdine, CalcolaReferenzeRighe) Then Throw New Exception("Er_CalcolaReferenzeRiga_" & i_ChiaveRigaOrdine)
                End If
            End If

            'INSERISCO TUTTI GLI ELEMENTI DELLA DISTINTA ALLA RIGA
            '----------------------------------------------------------------------------------------------------
            If DistintaBase = "" AndAlso Promozione = 0 Then
                ' Bill-of-materials children are stored only for rows that carry no explicit bill
                ' and no promotion, and only when MemorizzaDistintaElos is set. DistintaBase equal
                ' to Nothing also compares equal to an empty string here. This block is not
                ' limited to product rows.
                If MemorizzaDistintaElos Then
                    Dim fn_Dist As New FunzioniDistintaBase(Login)
                    ' Children are taken for the product valid at the order date, with fixed
                    ' arguments "", 1 and False.
                    Dim ElencoDistinta As ArrayList = fn_Dist.RecuperaFigli(DBdata, DBdataTran, CodiceProdotto, DataOrdine, "", 1, False)
                    If ElencoDistinta.Count > 0 Then
                        For Each Dist As FunzioniDistintaBase.DistintaBase In ElencoDistinta
                            ' Each child is stored against the new row with its code and
                            ' coefficient. The first failure aborts the insert, and earlier
                            ' children are left to the transaction.
                            If Not InserisciRigaOrdineVendita_Distinta(DBdata, DBdataTran, i_ChiaveRigaOrdine, Dist.Codice, Dist.Coefficiente) Then Throw New Exception("er_InserisciRigaOrdine_Distinta_" & i_ChiaveRigaOrdine)
                        Next
                    End If
                End If
            End If

            '----------------------------------------------------------------------------------------------------                   
            'GESTIONE DEL RIFERIMENTO ALL'ORDINE DI PROGRAMMA
            '----------------------------------------------------------------------------------------------------
            If ChiaveOrdineProgrammaOri > 0 AndAlso ChiaveRigaProgrammaOri > 0 Then
                ' Both program keys must be positive for the link to be made. The row first
                ' records where it came from, and then the program row's quantity is updated with
                ' a 0 argument.
                If Not AggiornaRigaOrdineVenditaChiaviProgramma(DBdata, DBdataTran, i_ChiaveRigaOrdine, ChiaveOrdineProgrammaOri, ChiaveRigaProgrammaOri) Then Throw New Exception("Er_AggiornaRigaOrdineVenditaChiaviProgramma")
                'MODIFICO LA QUANTITA' DELLA RIGAORDINEPROGRAMMA SE NON E' RELATIVA AD UNA DISTINTA
                If Not AggiornaQuantitaProgrammaDaOrdine(DBdata, DBdataTran, ChiaveRigaProgrammaOri, 0) Then Throw New Exception("er_AggiornaQuantitaProgrammaDaOrdine_" & ChiaveRigaProgrammaOri)
            End If


            'GESTISCO L'AVANZAMENTO DELLE RIGHE OFFERTAVENDITA 
            '----------------------------------------------------------------------------------------------------
            If AggiornaAvanzamentoTestataOfferta Then
                ' Offer progress is updated only on request and only with a positive offer key.
                ' The helper is created here if the row did not come from an offer line.
                ' Afterwards the order header is recalculated only when AggiornaTestataOrdine is
                ' set, which is after all row-level writes. The logistics capacity update then
                ' runs for every row.
                If ChiaveOfferta > 0 Then
                    'AGGIORNO L'AVANZAMENTO OFFERTA VENDITA
                    If fn_OffVen Is Nothing Then fn_OffVen = New FunzioniOfferteVendita(Login)
                    ' Updates the outcome of the whole offer, not of a single offer row. The
                    ' update runs inside the same transaction as the insert.
                    If Not fn_OffVen.AggiornaEsitoOffertaVendita(DBdata, DBdataTran, ChiaveOfferta) Then Throw New Exception("er_AggiornaEsitoOffertaVendita_" & ChiaveOfferta)
                End If
            End If


            'IN CASO DI SUCCESSO E SE RICHIESTO ESEGUO IL RICALCOLO DELLA TESTATA
            '-------------------------------------------------------------------------------
            If AggiornaTestataOrdine Then If Not AggiornaTestataOrdineVendita(DBdata, DBdataTran, ChiaveOrdine, True) Then Throw New Exception("er_AggiornaTestataOrdineVendita_" & ChiaveOrdine)

            '----------------------------------------------------------------------------------------------------
            'GESTIONE DATI LOGISTICA (AUTO-ASSOCIAZIONE DIMENSIONI COMMESSA)
            '----------------------------------------------------------------------------------------------------
            'INSERISCO I CARICHI E LE DIMENSIONI
            If Not fn_Logistica.AggiornaCapacitaUtilizzataLineaComm(DBdataRead, DBdata, DBdataTran, i_ChiaveRigaOrdine, True) Then Throw New Exception("er_AggiornaCapacitaUtilizzataLineaComm_" & i_ChiaveRigaOrdine)

            'RITORNO LA CHIAVE DELLA RIGA INSERITA
            InserisciRigaOrdineVendita = i_ChiaveRigaOrdine
        Catch ex As Exception
            ' Reached from any failing step, including the final header and logistics updates.
            ' Writes already made are not undone here, because the caller's transaction decides
            ' whether they are kept.
            Utility.LogRecord(ex, Login.Utente)
            ' A failure after the row insert still returns -1, even though a row key exists.
            ' Callers must discard the whole transaction rather than keep a partial row.
            Return -1
        End Try
    End Function
#End Region

#End Region

End Class
