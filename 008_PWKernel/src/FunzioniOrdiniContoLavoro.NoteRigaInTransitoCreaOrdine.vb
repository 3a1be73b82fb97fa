' Manages the notes attached to in-transit subcontracting order rows (table dt_ordter_tran_note),
' updates a row's cost item, and turns a set of in-transit rows into a new or existing
' subcontracting order. Most operations come in layers. A public overload opens its own connection
' and, for writes, a transaction, then delegates to an overload that takes the caller's connection
' and transaction, and commits on success or rolls back on failure. Inner overloads signal failure
' by throwing an er_ code; their own Catch logs it through Utility.LogRecord and returns False,
' Nothing or -1, so the outer layer rethrows only to force the rollback. Order creation also opens
' a second connection, outside the transaction, used for reads.
Imports System.Data.Odbc

Partial Public Class FunzioniOrdiniContoLavoro

#Region "AAA - Funzioni Varie per la RIGA ORDINE IN TRANSITO"

    ''' <summary>
    ''' Inserts one note for the in-transit row ChiaveRiga through FunzioniCommenti, inside the
    ''' caller's transaction; there is no self-connecting overload here, so the caller must commit.
    ''' The note type is stored as an integer and the carry-over flag as text. A returned note key
    ''' of zero or less counts as failure and yields False.
    ''' </summary>
    Public Function InserisciNotaRigaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal Nota As String, ByVal TipoNota As TipoNotaRigaOrdineContoLavoro, ByVal RiportaNotaSuOrdine As Boolean) As Boolean
        Try
            Dim Commenti As New FunzioniCommenti(Me.Login)
            Dim ListaCampi As New Hashtable
            ListaCampi.Add("CHIAVERIGA", ChiaveRiga)
            ListaCampi.Add("TIPONOTA", Integer.Parse(TipoNota))
            ' Boolean.ToString gives True or False, lowered so the stored text is true or false,
            ' the same form the modify overload writes.
            ListaCampi.Add("RIPORTASUORDINE", RiportaNotaSuOrdine.ToString.ToLower)
            Dim ChiaveNota As Integer = Commenti.InserisciNuovoCommento(DBdata, DBdataTran, "dt_ordter_tran_note", ListaCampi, Nota, True, "", False, "", False)
            If ChiaveNota <= 0 Then Throw New Exception("er_InserisciNuovoCommento")

            Return True

        Catch ex As Exception
            ' Any exception, including the er_ one above, is logged with the current user and
            ' reported as False instead of propagating.
            Utility.LogRecord(ex, Me.Login.Utente)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection on the company database, starts a transaction and delegates to the
    ''' transactional overload; the transaction is committed only when that overload returns True.
    ''' </summary>
    Public Function ModificaNotaRigaInTransito(ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal TipoNota As TipoNotaRigaOrdineContoLavoro, ByVal RiportaNotaSuOrdine As Boolean) As Boolean
        Dim Conn As New OdbcConnection
        Dim Trans As OdbcTransaction = Nothing

        Try
            Conn.ConnectionString = Me.Login.DBAziendaString
            Conn.Open()
            Trans = Conn.BeginTransaction

            Dim Ritorno As Boolean = ModificaNotaRigaInTransito(Conn, Trans, ChiaveNota, Nota, TipoNota, RiportaNotaSuOrdine)
            ' A False result is turned into an exception so the Catch below rolls back; the inner
            ' overload has already logged its own cause.
            If Not Ritorno Then Throw New Exception("er_ModificaNotaRigaInTransito") Else Trans.Commit()

            Conn.Close()

            Return True

        Catch Ex As Exception
            ' Trans is still Nothing when the failure happened in Open or BeginTransaction, so
            ' there is nothing to roll back.
            If Not Trans Is Nothing Then Trans.Rollback()

            Utility.LogRecord(Ex, Me.Login.Utente)

            Return False

        Finally
            ' Closes the connection on the error path too, since the explicit Close above is
            ' skipped when an exception is raised.
            If Conn.State <> ConnectionState.Closed Then Conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates the text of note ChiaveNota and rewrites its type and carry-over flag as SET
    ''' fragments. The flag is quoted because it is stored as text; the type is not, because it is
    ''' numeric.
    ''' </summary>
    Public Function ModificaNotaRigaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal TipoNota As TipoNotaRigaOrdineContoLavoro, ByVal RiportaNotaSuOrdine As Boolean) As Boolean
        Try
            Dim Commenti As New FunzioniCommenti(Me.Login)
            Dim ListaCampiValue As New Specialized.StringCollection
            ListaCampiValue.Add("TIPONOTA=" & Integer.Parse(TipoNota))
            ListaCampiValue.Add("RIPORTASUORDINE='" & RiportaNotaSuOrdine.ToString.ToLower & "'")
            Dim Ritorno As Boolean = Commenti.ModificaCommento(DBdata, DBdataTran, "dt_ordter_tran_note", ChiaveNota, Nota, ListaCampiValue, False, True)
            If Not Ritorno Then Throw New Exception("er_ModificaCommento")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same connect, transaction and commit pattern as the modify wrapper, here deleting one note
    ''' by its key.
    ''' </summary>
    Public Function EliminaNotaRigaInTransito(ByVal ChiaveNota As Integer) As Boolean
        Dim Conn As New OdbcConnection
        Dim Trans As OdbcTransaction = Nothing

        Try
            Conn.ConnectionString = Me.Login.DBAziendaString
            Conn.Open()
            Trans = Conn.BeginTransaction

            Dim Ritorno As Boolean = EliminaNotaRigaInTransito(Conn, Trans, ChiaveNota)
            If Not Ritorno Then Throw New Exception("er_EliminaNotaRigaInTransito") Else Trans.Commit()

            Conn.Close()

            Return True

        Catch Ex As Exception
            If Not Trans Is Nothing Then Trans.Rollback()

            Utility.LogRecord(Ex, Me.Login.Utente)

            Return False

        Finally
            If Conn.State <> ConnectionState.Closed Then Conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' The delete is keyed on the note's own CHIAVE, not on CHIAVERIGA, so other notes of the same
    ''' row are not targeted.
    ''' </summary>
    Public Function EliminaNotaRigaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer) As Boolean
        Try
            Dim Commenti As New FunzioniCommenti(Me.Login)
            Dim ListaCampiKey As New Specialized.StringCollection
            ListaCampiKey.Add("CHIAVE=" & ChiaveNota)
            Dim Ritorno As Boolean = Commenti.EliminaCommento(DBdata, DBdataTran, "dt_ordter_tran_note", ListaCampiKey)
            If Not Ritorno Then Throw New Exception("er_EliminaCommento")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Read-only, so no transaction is started; notes default to Html format, and Nothing is
    ''' returned when anything fails.
    ''' </summary>
    Public Function PrelevaNoteRigaInTransito(ByVal ChiaveRiga As Integer, Optional ByVal ModalitaRestituzioneNota As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As ArrayList
        Dim Conn As New OdbcConnection

        Try
            Conn.ConnectionString = Me.Login.DBAziendaString
            Conn.Open()

            Dim Ritorno As ArrayList = PrelevaNoteRigaInTransito(Conn, ChiaveRiga, ModalitaRestituzioneNota)

            Conn.Close()

            Return Ritorno

        Catch Ex As Exception
            Utility.LogRecord(Ex, Me.Login.Utente)

            Return Nothing

        Finally
            If Conn.State <> ConnectionState.Closed Then Conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passes Nothing as the transaction, for callers holding an open connection without one.
    ''' </summary>
    Public Function PrelevaNoteRigaInTransito(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer, Optional ByVal ModalitaRestituzioneNota As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As ArrayList
        Try
            Dim Ritorno As ArrayList = PrelevaNoteRigaInTransito(DBdata, Nothing, ChiaveRiga, ModalitaRestituzioneNota)

            Return Ritorno

        Catch Ex As Exception
            Utility.LogRecord(Ex, Me.Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Selects the notes whose CHIAVERIGA matches the row and asks FunzioniCommenti to return
    ''' TIPONOTA and RIPORTASUORDINE with each note, so every entry carries its type and carry-over
    ''' flag.
    ''' </summary>
    Public Function PrelevaNoteRigaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, Optional ByVal ModalitaRestituzioneNota As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As ArrayList
        Try
            Dim Note As New ArrayList

            Dim Commenti As New FunzioniCommenti(Me.Login)

            Dim ListaCampiKey As New Specialized.StringCollection
            ListaCampiKey.Add("CHIAVERIGA=" & ChiaveRiga)
            Dim ListaCampiInfo As New Specialized.StringCollection
            ListaCampiInfo.Add("TIPONOTA")
            ListaCampiInfo.Add("RIPORTASUORDINE")
            Note = Commenti.PrelevaNote(DBdata, DBdataTran, "dt_ordter_tran_note", ModalitaRestituzioneNota, ListaCampiKey, ListaCampiInfo, True, "", "")

            Return Note

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fetches a single note by its key on a fresh connection, in the format requested by
    ''' ModalitaRestituzione; Nothing means the read failed.
    ''' </summary>
    Public Function RecuperaNotaRigaInTransito(ByVal ChiaveNota As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As FunzioniCommenti.Nota
        Dim Conn As New OdbcConnection

        Try
            Conn.ConnectionString = Me.Login.DBAziendaString
            Conn.Open()

            Dim Nota As FunzioniCommenti.Nota = RecuperaNotaRigaInTransito(Conn, Nothing, ChiaveNota, ModalitaRestituzione)

            Conn.Close()

            Return Nota

        Catch Ex As Exception
            Utility.LogRecord(Ex, Me.Login.Utente)

            Return Nothing

        Finally
            If Conn.State <> ConnectionState.Closed Then Conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Connection-only overload; forwards with no transaction.
    ''' </summary>
    Public Function RecuperaNotaRigaInTransito(ByRef DBdata As OdbcConnection, ByVal ChiaveNota As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As FunzioniCommenti.Nota
        Try
            Dim Nota As FunzioniCommenti.Nota = RecuperaNotaRigaInTransito(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)

            Return Nota

        Catch Ex As Exception
            Utility.LogRecord(Ex, Me.Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks the note up by its CHIAVE through FunzioniCommenti.PrelevaNota on DBdata, with
    ''' TIPONOTA and RIPORTASUORDINE as extra info fields.
    ''' </summary>
    Public Function RecuperaNotaRigaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As FunzioniCommenti.Nota
        Try
            Dim Commenti As New FunzioniCommenti(Me.Login)

            Dim ListaCampiKey As New Specialized.StringCollection
            ListaCampiKey.Add("CHIAVE=" & ChiaveNota)
            Dim ListaCampiInfo As New Specialized.StringCollection
            ListaCampiInfo.Add("TIPONOTA")
            ListaCampiInfo.Add("RIPORTASUORDINE")
            Dim NotaProdotto As FunzioniCommenti.Nota = Commenti.PrelevaNota(DBdata, "dt_ordter_tran_note", ModalitaRestituzione, ListaCampiKey, ListaCampiInfo, True, Nothing)

            Return NotaProdotto

        Catch Ex As Exception
            Utility.LogRecord(Ex, Me.Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Updates a row's cost item in its own transaction; Ritorno is True whenever the commit is
    ''' reached, so that is what is returned.
    ''' </summary>
    Public Function AggiornaVoceDiCostoRigaOrdineContoLavoroInTransito(ByVal ChiaveRiga As Integer, ByVal VoceDiCosto As String) As Boolean
        Dim Conn As New OdbcConnection
        Dim Trans As OdbcTransaction = Nothing

        Try
            Conn.ConnectionString = Me.Login.DBAziendaString
            Conn.Open()
            Trans = Conn.BeginTransaction

            Dim Ritorno As Boolean = AggiornaVoceDiCostoRigaOrdineContoLavoroInTransito(Conn, Trans, ChiaveRiga, VoceDiCosto)
            If Not Ritorno Then Throw New Exception("er_AggiornaVoceDiCostoRigaOrdineContoLavoroInTransito") Else Trans.Commit()

            Conn.Close()

            Return Ritorno

        Catch Ex As Exception
            If Not Trans Is Nothing Then Trans.Rollback()

            Utility.LogRecord(Ex, Me.Login.Utente)

            Return False

        Finally
            If Conn.State <> ConnectionState.Closed Then Conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sets VOCEDICOSTO on the dt_ordter_tran row whose key is ChiaveRiga and stamps PWDATA,
    ''' PWUTENTE and PWPROGRAMMA with the current timestamp, the user and the application tab.
    ''' </summary>
    Public Function AggiornaVoceDiCostoRigaOrdineContoLavoroInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal VoceDiCosto As String) As Boolean
        Try
            Dim Query As String
            Query = "UPDATE dt_ordter_tran"
            Query &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Query &= " PWUTENTE=?,"
            Query &= " PWPROGRAMMA=?,"
            ' A Nothing cost item becomes an empty string before Utility.ValidateString processes
            ' it, and the result is placed inside quotes in the statement.
            Query &= " VOCEDICOSTO='" & Utility.ValidateString(If(VoceDiCosto, ""), TelnoVan.TelnoVan.MatchType.Normale) & "'"
            Query &= " WHERE CHIAVE=" & ChiaveRiga
            Dim Cmd As New OdbcCommand(Query, DBdata, DBdataTran)
            ' ODBC binds ? placeholders by position, not by name, so these two AddWithValue calls
            ' must stay in the order PWUTENTE then PWPROGRAMMA, as in the SET list; Nothing values
            ' are sent as empty strings.
            Cmd.Parameters.AddWithValue("PWUTENTE", If(Me.Login.Utente, ""))
            Cmd.Parameters.AddWithValue("PWPROGRAMMA", If(Me.Login.ApplicazioneDelTab, ""))
            Dim RigheModificate As Integer = Cmd.ExecuteNonQuery
            ' Exactly one row must change. Zero (no row with that key) or more than one counts as
            ' failure, which makes the self-connecting overload roll back.
            If RigheModificate <> 1 Then Throw New Exception("er_AggiornaVoceDiCostoRigaOrdineContoLavoroInTransito")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)

            Return False
        End Try
    End Function

#End Region
#Region "AAA - Funzioni Varie per l'ORDINE"

    ''' <summary>
    ''' Creates an order from in-transit rows in one transaction on Conn. A second connection,
    ''' dbDataRead, is opened on the same database for reads outside that transaction. Both are
    ''' handed to the worker overload; the commit happens only when it returns a positive order key,
    ''' otherwise everything is rolled back and -1 is returned.
    ''' </summary>
    Public Function CreaNuovoOrdineDaRigheInTransito(
        ByVal NumeroOrdine As String, ByVal DataOrdine As Integer, ByVal TipoOrdine As TipoOrdineContoLavoroAAA,
        ByVal Fornitore As String, ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal ModalitaPagamento As String,
        ByVal Causale As String, ByVal Valuta As String, ByVal Vettore As String, ByVal Vettore2 As String,
        ByVal IndirizzoPartenza As Integer, ByVal IndirizzoAltElementoAssociato As String, ByVal IndirizzoAltIndirizzoAssociato As Integer,
        ByVal Banca As String,
        ByVal FaseLavorazione As String, ByVal Magazzino As String, ByVal MagazzinoImpegnoComponenti As String,
        ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer, ByVal ContattoRifFornitore As Integer, ByVal ContattoRifSpedizione As Integer,
        ByVal ListaChiaviRigheOrdineInTransito As String,
        ByVal AbilitaInserimentoComponenteInCommessa As Boolean, ByVal UtilizzaSegnalazioni As Boolean,
        ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean, ByVal InserisciNoteAutomaticheFasiLavorazione As Boolean,
        ByVal Imballi As String, ByVal Riferimenti As String, ByVal ContrattoRiferimento As Integer, ByVal StatoApprDoc As TelnoVan.TelnoVan.StatoApprovazioneDoc, ByVal DataDecorrenzaPagamento As Integer) As Integer
        Dim Conn As New OdbcConnection
        Dim Trans As OdbcTransaction = Nothing

        Dim dbDataRead As New OdbcConnection

        Try
            Conn.ConnectionString = Me.Login.DBAziendaString
            Conn.Open()
            Trans = Conn.BeginTransaction

            dbDataRead.ConnectionString = Me.Login.DBAziendaString
            dbDataRead.Open()

            Dim Ritorno As Integer = CreaNuovoOrdineDaRigheInTransito(dbDataRead, Conn, Trans, NumeroOrdine, DataOrdine, TipoOrdine, Fornitore, ModalitaConsegna, ModalitaSpedizione, ModalitaPagamento, Causale, Valuta, Vettore, Vettore2, IndirizzoPartenza, IndirizzoAltElementoAssociato, IndirizzoAltIndirizzoAssociato, Banca, FaseLavorazione, Magazzino, MagazzinoImpegnoComponenti, DataConsegnaRichiesta, DataConsegnaConfermata, ContattoRifFornitore, ContattoRifSpedizione, ListaChiaviRigheOrdineInTransito, AbilitaInserimentoComponenteInCommessa, UtilizzaSegnalazioni, AbilitaInsAutoNoteDettagliProdotto, InserisciNoteAutomaticheFasiLavorazione, Imballi, Riferimenti, ContrattoRiferimento, StatoApprDoc, DataDecorrenzaPagamento)
            ' Keys of zero or less are failures, matching the -1 the worker returns from its
            ' Catch.
            If Ritorno <= 0 Then Throw New Exception("er_CreaNuovoOrdineDaRigheInTransito") Else Trans.Commit()

            Conn.Close()
            dbDataRead.Close()

            Return Ritorno

        Catch ex As Exception
            If Not Trans Is Nothing Then Trans.Rollback()

            Utility.LogRecord(ex, Me.Login.Utente)

            Return -1

        Finally
            If Conn.State <> ConnectionState.Closed Then Conn.Close()
            ' Both connections are closed on every path, including failures before the explicit
            ' Close calls.
            If dbDataRead.State <> ConnectionState.Closed Then dbDataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds the order in a fixed sequence on the write transaction: header, detail rows, causale
    ''' lookup, numbering counter, VAT exemption recalculation and a final header update. A failing
    ''' step throws an er_ code naming it, with the causale or order key appended where present. The
    ''' Catch logs it and returns -1, leaving the rollback to the caller. Detail rows are added with
    ''' header updating off, since the last step updates the header once.
    ''' </summary>
    Public Function CreaNuovoOrdineDaRigheInTransito(
        ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
        ByVal NumeroOrdine As String, ByVal DataOrdine As Integer, ByVal TipoOrdine As TipoOrdineContoLavoroAAA,
        ByVal Fornitore As String, ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal ModalitaPagamento As String,
        ByVal Causale As String, ByVal Valuta As String, ByVal Vettore As String, ByVal Vettore2 As String,
        ByVal IndirizzoPartenza As Integer, ByVal IndirizzoAltElementoAssociato As String, ByVal IndirizzoAltIndirizzoAssociato As Integer,
        ByVal Banca As String,
        ByVal FaseLavorazione As String, ByVal Magazzino As String, ByVal MagazzinoImpegnoComponenti As String,
        ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer, ByVal ContattoRifFornitore As Integer, ByVal ContattoRifSpedizione As Integer,
        ByVal ListaChiaviRigheOrdineInTransito As String,
        ByVal AbilitaInserimentoComponenteInCommessa As Boolean, ByVal UtilizzaSegnalazioni As Boolean,
        ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean, ByVal InserisciNoteAutomaticheFasiLavorazione As Boolean,
        ByVal Imballi As String, ByVal Riferimenti As String, ByVal ContrattoRiferimento As Integer, ByVal StatoApprDoc As TelnoVan.TelnoVan.StatoApprovazioneDoc, ByVal DataDecorrenzaPagamento As Integer) As Integer
        Try
            ' Crea la testata dell'ordine inserendo i dati generali
            Dim ChiaveOrdine As Integer = Me.CreaTestataOrdineContoLavoro(DBdata, DBdataTran, NumeroOrdine, DataOrdine, TipoOrdine, Fornitore, Causale, Valuta, ModalitaSpedizione, ModalitaConsegna, ModalitaPagamento, Vettore, Vettore2, IndirizzoPartenza, IndirizzoAltElementoAssociato, IndirizzoAltIndirizzoAssociato, Riferimenti, True, Banca, FaseLavorazione, Magazzino, DataConsegnaRichiesta, DataConsegnaConfermata, ContattoRifFornitore, ContattoRifSpedizione, Imballi, ContrattoRiferimento, StatoApprDoc, DataDecorrenzaPagamento)
            ' A non-positive key means the header insert failed, and every later step needs this
            ' key.
            If ChiaveOrdine <= 0 Then Throw New Exception("er_CreaTestataOrdineContoLavoro")

            ' Aggiunge alla testata dell'ordine le righe di dettaglio
            If Not (Me.DaRigheInTranstitoARigheOrdine(dbDataRead, DBdata, DBdataTran, ChiaveOrdine, MagazzinoImpegnoComponenti, ListaChiaviRigheOrdineInTransito, AbilitaInserimentoComponenteInCommessa, False, UtilizzaSegnalazioni, AbilitaInsAutoNoteDettagliProdotto, InserisciNoteAutomaticheFasiLavorazione)) Then Throw New Exception("er_DaRigheInTranstitoARigheOrdine")

            ' Recupera i dati della causale di acquisto
            Dim FunzAna As New FunzioniAnagrafiche(Me.Login)
            ' The causale is read on dbDataRead, outside the write transaction; a blank or missing
            ' Codice is treated as failure and reported with the causale code.
            Dim DatiCausale As FunzioniAnagrafiche.CausaleAcquisto = FunzAna.RecuperaCausaleAcquisto(dbDataRead, Causale)
            If If(DatiCausale.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaCausaleAcquisto_" & Causale)

            ' Recupera Configurazione per la Numerazione della Causale Documento
            Dim FunzPW As New FunzioniPegasoWeb(Me.Login)
            ' Values(0) takes the first entry of the numbering configuration returned for document
            ' type ORDTER and for the causale's type and code, and uses it as an ArrayList.
            Dim InfoCaus As ArrayList = FunzPW.recuperaConfNumDocDaCausale(DBdata, DBdataTran, "ORDTER", FunzioniAnagrafiche.TipoCausale.Acquisto, DatiCausale.TipoCausale, DatiCausale.Codice).Values(0)
            ' An empty configuration stops creation before the counter step. That step receives
            ' the order number and the first four characters of DataOrdine, the year of a yyyyMMdd
            ' value, and records the number so it is not proposed again; a date integer shorter
            ' than four digits makes Substring throw, which also ends in -1.
            If InfoCaus.Count <= 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_ORDTER")

            ' Setta il contatore per la causale del documento in modo da non riproporre più questo numero documento
            If Not (Me.SettaContatoreNumeroOrdineContoLavoro(DBdata, DBdataTran, NumeroOrdine, DataOrdine.ToString.Substring(0, 4), InfoCaus)) Then Throw New Exception("er_SettaContatoreNumeroOrdineContoLavoro")

            ' Ricalcola l'esenzione dell'IVA in testata
            If Not (Me.RicalcolaEsenzioneIVA(DBdata, DBdataTran, ChiaveOrdine)) Then Throw New Exception("er_RicalcolaEsenzioneIVA_" & ChiaveOrdine)

            ' Consolida il tutto
            If Not (Me.AggiornaTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine, True, True, True)) Then Throw New Exception("er_AggiornaTestataOrdineContoLavoro_" & ChiaveOrdine)

            ' Reached only after every step succeeded; the caller commits.
            Return ChiaveOrdine

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)

            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Raises a notice for users allowed into the GestioneOrdiniContoLavoro application, saying
    ''' that no transport DDT was generated for the order. The notice links to page 6 of that
    ''' application for the given order key and is tagged ORDINECONTOLAVORO with that key.
    ''' DataOrdine, a yyyyMMdd integer, is converted to text and reformatted as dd/MM/yyyy for the
    ''' message. No connection is passed in, and any failure returns False.
    ''' </summary>
    Private Function TrasformaRigheOrdineInTransito_SegnalazioniOrdiniContoLavoro(ByVal ChiaveOrdine As Integer, ByVal NumeroOrdine As String, ByVal DataOrdine As Integer) As Boolean
        Try
            ' Inserisce segnalazione per avvisare che siamo sceso nell'ordine senza generare DDT di Trasporto
            Dim FunzSegn As New FunzioniSegnalazioni(Me.Login)
            If Not (FunzSegn.InserisciSegnalazionePerAccessiAbilitatiAApplicazione("GestioneOrdiniContoLavoro", "Ordini Conto Lavoro", "Non Generata DDT di Trasporto per l'Ordine di Conto Lavoro Numero " & NumeroOrdine & " del " & Date.ParseExact(DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"), "default.aspx?app=GestioneOrdiniContoLavoro&page=6&chiaveordine=" & ChiaveOrdine, "", "ORDINECONTOLAVORO", ChiaveOrdine)) Then Throw New Exception("er_InserisciSegnalazionePerAccessiAbilitatiAApplicazione")

            Return True

        Catch Ex As Exception
            Utility.LogRecord(Ex, Me.Login.Utente)

            Return False
        End Try
    End Function

    ' Aggiunge righe in transito ... a righe effettive dell'ordine
    Public Function DaRigheInTranstitoARigheOrdine(ByVal ChiaveOrdine As Integer, ByVal MagazzinoImpegnoForzato As String, ByVal ListaChiaviRigheOrdineInTransito As String, ByVal AbilitaInserimentoComponenteInCommessa As Boolean, ByVal AggiornaTestataOrdine As Boolean, ByVal UtilizzaSegnalazioni As Boolean, ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean, ByVal InserisciNoteAutomaticheFasiLavorazione As Boolean) As Boolean
        ' Same two-connection layout as order creation: writes go on Conn inside Trans and reads
        ' on dbDataRead, and the commit happens only when the worker returns True.
        Dim Conn As New OdbcConnection
        Dim Trans As OdbcTransaction = Nothing

        Dim dbDataRead As New OdbcConnection

        Try
            Conn.ConnectionString = Me.Login.DBAziendaString
            Conn.Open()
            Trans = Conn.BeginTransaction

            dbDataRead.ConnectionString = Me.Login.DBAziendaString
            dbDataRead.Open()

            If Not (Me.DaRigheInTranstitoARigheOrdine(dbDataRead, Conn, Trans, ChiaveOrdine, MagazzinoImpegnoForzato, ListaChiaviRigheOrdineInTransito, AbilitaInserimentoComponenteInCommessa, AggiornaTestataOrdine, UtilizzaSegnalazioni, AbilitaInsAutoNoteDettagliProdotto, InserisciNoteAutomaticheFasiLavorazione)) Then Throw New Exception("er_DaRigheInTranstitoARigheOrdine") Else Trans.Commit()

            Conn.Close()
            dbDataRead.Close()

            Return True

        Catch ex As Exception
            If Not Trans Is Nothing Then Trans.Rollback()

            Utility.LogRecord(ex, Me.Login.Utente)

            Return False

        Finally
            If Conn.State <> ConnectionState.Closed Then Conn.Close()
            If dbDataRead.State <> ConnectionState.Closed Then dbDataRead.Close()
        End Try
    End Function

    ' Aggiunge righe in transito ... a righe effettive dell'ordine
    Public Function DaRigheInTranstitoARigheOrdine(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal MagazzinoImpegnoForzato As String, ByVal ListaChiaviRigheOrdineInTransito As String, ByVal AbilitaInserimentoComponenteInCommessa As Boolean, ByVal AggiornaTestataOrdine As Boolean, ByVal UtilizzaSegnalazioni As Boolean, ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean, ByVal InserisciNoteAutomaticheFasiLavorazione As Boolean) As Boolean
        ' Works on an existing order. The header is read through the write connection and
        ' transaction, so a header created earlier in the same transaction, as order creation
        ' does, is visible here.
        Try
            ' Recupera la testata dell'ordine del conto lavoro
            Dim TestataOrdine As TestataOrdineContoLavoro = Me.RecuperaTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine)
            ' A header key of zero or less is treated as no order found for ChiaveOrdine.
            If TestataOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineContoLavoro")

            ' Hands off to the overload that takes the header object. It forwards all flags and
            ' adds a fixed False argument before InserisciNoteAutomaticheFasiLavorazione;
            ' AggiornaTestataOrdine is passed on as received.
            If Not (Me.DaRigheInTranstitoARigheOrdine(dbDataRead, DBdata, DBdataTran, TestataOrdine, MagazzinoImpegnoForzato, ListaChiaviRigheOrdineInTransito, AbilitaInserimentoComponenteInCommessa, AggiornaTestataOrdine, UtilizzaSegnalazioni, AbilitaInsAutoNoteDettagliProdotto, False, InserisciNoteAutomaticheFasiLavorazione)) Then Throw New Exception("er_DaRigheInTranstitoARigheOrdine")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)

            Return False
        End Try
    End Function

#End Region

End Class
