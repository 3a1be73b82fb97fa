' Moves purchase-order rows held in transit (table dt_ordacq_tran and its notes table
' dt_ordacq_tran_note) into real purchase orders, and reads, deletes or edits those transit rows
' and notes. Most operations come as overload sets: one public overload opens its own ODBC
' connection from Login.DBAziendaString, and another takes an open connection and an optional
' transaction so several steps can share one unit of work. The self-opening write overloads begin
' a transaction, commit only when the inner call reports success, and roll back otherwise. The
' self-opening read overloads pass Nothing as the transaction. The inner overloads shown here
' never commit or roll back: they log the exception, return False, Nothing or -1, and leave the
' outcome to the caller.
Imports System.Data.Odbc
Imports Microsoft.VisualBasic
Imports System.Linq
Imports TelnoVan.TelnoVan
Imports TelnoVan

Imports System.IO
Partial Public Class FunzioniOrdiniAcquisto

#Region "In Transito, solo in righe"

    'Funzioni X "Note" specifiche per la TABELLA: dt_ordacq_tran_note
#Region "Funzioni X Note in tabella: dt_ordacq_tran_note"
    ''' <summary>
    ''' Deletes one transit note by its key in its own transaction and returns False on any failure,
    ''' after rolling back whatever the inner call did.
    ''' </summary>
    Public Function EliminaNotaRigaInTransito(ByVal ChiaveNota As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        ' Starts as Nothing so the Catch block can tell whether BeginTransaction was reached; if
        ' Open fails there is nothing to roll back.
        Dim myTransaction As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            myTransaction = DBdata.BeginTransaction

            ' The inner overload catches its own exception and returns False, so the failure is
            ' turned back into an exception here to reach the rollback; the error is therefore
            ' logged twice.
            If EliminaNotaRigaInTransito(DBdata, myTransaction, ChiaveNota) = False Then Throw New Exception("er_EliminaNotaRigaInTransito")

            myTransaction.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            If Not myTransaction Is Nothing Then
                ' Rolling back undoes the note deletion, which ran on this same transaction.
                myTransaction.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' On the success path the connection is already closed, so this only closes it when an
            ' exception skipped the earlier Close.
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Deletes from dt_ordacq_tran_note the rows matching CHIAVE, through
    ''' FunzioniCommenti.EliminaCommento, inside the caller's transaction. Each criterion is a
    ''' "COLUMN=value" text, and the integer key is concatenated as digits, so key 57 becomes
    ''' CHIAVE=57.
    ''' </summary>
    Public Function EliminaNotaRigaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer) As Boolean
        Try
            Dim FunzioniNote As New FunzioniCommenti(Login)
            Dim ListaCriteri As System.Collections.Specialized.StringCollection = New System.Collections.Specialized.StringCollection
            ListaCriteri.Add("CHIAVE=" & ChiaveNota)
            If FunzioniNote.EliminaCommento(DBdata, DBdataTran, "dt_ordacq_tran_note", ListaCriteri) = False Then Throw New Exception("er_EliminaCommento")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Opens a connection without a transaction for a read. It returns Nothing rather than an empty
    ''' list when anything fails, so callers must check for Nothing before using the result.
    ''' </summary>
    Public Function PrelevaNoteRigaInTransito(ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim ListaNote As ArrayList

            ' Nothing is passed as the transaction because this read is not part of a larger unit
            ' of work.
            ListaNote = PrelevaNoteRigaInTransito(DBdata, Nothing, ChiaveRiga, ModalitaRestituzione)

            DBdata.Close()

            Return ListaNote
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Read overload for a caller that already holds an open connection but no transaction; it
    ''' forwards Nothing as the transaction.
    ''' </summary>
    Public Function PrelevaNoteRigaInTransito(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try

            Return PrelevaNoteRigaInTransito(DBdata, Nothing, ChiaveRiga, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Returns the notes whose CHIAVERIGA equals the given transit-row key, shaped according to
    ''' ModalitaRestituzione, by delegating to the shared FunzioniCommenti.PrelevaNote. TIPONOTA and
    ''' RIPORTASUORDINE are passed in the list of fields to exclude. Any failure yields Nothing.
    ''' </summary>
    Public Function PrelevaNoteRigaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Dim ListaNote As New ArrayList

            Dim FunzioniNote As New FunzioniCommenti(Login)

            Dim ListaCriteri As New System.Collections.Specialized.StringCollection
            ListaCriteri.Add("CHIAVERIGA=" & ChiaveRiga)

            Dim ListaCampiDaEscludere As New System.Collections.Specialized.StringCollection
            ListaCampiDaEscludere.Add("TIPONOTA")
            ListaCampiDaEscludere.Add("RIPORTASUORDINE")

            ListaNote = FunzioniNote.PrelevaNote(DBdata, DBdataTran, "dt_ordacq_tran_note", ModalitaRestituzione, ListaCriteri, ListaCampiDaEscludere, True, "", "")

            Return ListaNote
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Uses the same connection handling as PrelevaNoteRigaInTransito, but fetches a single note by
    ''' its own key instead of all the notes of a row.
    ''' </summary>
    Public Function RecuperaNotaRigaInTransito(ByVal ChiaveNota As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As FunzioniCommenti.Nota
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Nota As FunzioniCommenti.Nota

            Nota = RecuperaNotaRigaInTransito(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)

            DBdata.Close()

            Return Nota
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    Public Function RecuperaNotaRigaInTransito(ByRef DBdata As OdbcConnection, ByVal ChiaveNota As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As FunzioniCommenti.Nota
        Try

            Return RecuperaNotaRigaInTransito(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Looks up one note by CHIAVE in dt_ordacq_tran_note, excluding the same two fields as the
    ''' list read, and returns a FunzioniCommenti.Nota. Any failure yields Nothing.
    ''' </summary>
    Public Function RecuperaNotaRigaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As FunzioniCommenti.Nota
        Try

            Dim FunzioniNote As New FunzioniCommenti(Login)

            Dim ListaCriteri As New System.Collections.Specialized.StringCollection
            ListaCriteri.Add("CHIAVE=" & ChiaveNota)

            Dim ListaCampiDaEscludere As New System.Collections.Specialized.StringCollection
            ListaCampiDaEscludere.Add("TIPONOTA")
            ListaCampiDaEscludere.Add("RIPORTASUORDINE")

            Dim nota As FunzioniCommenti.Nota = FunzioniNote.PrelevaNota(DBdata, DBdataTran, "dt_ordacq_tran_note", ModalitaRestituzione, ListaCriteri, ListaCampiDaEscludere, True, Nothing)

            Return nota
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Sets the cost item of one transit row in its own transaction. It returns False and rolls
    ''' back if the row is missing or the update fails.
    ''' </summary>
    Public Function AggiornaVoceDiCostoRigaOrdineAcquistoInTransito(ByVal ChiaveRiga As Integer, ByVal VoceDicosto As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim myTransaction As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            myTransaction = DBdata.BeginTransaction

            If AggiornaVoceDiCostoRigaOrdineAcquistoInTransito(DBdata, myTransaction, ChiaveRiga, VoceDicosto) = False Then Throw New Exception("er_AggiornaVoceDiCostoRigaOrdineAcquistoInTransito")

            myTransaction.Commit()

            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not myTransaction Is Nothing Then myTransaction.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function AggiornaVoceDiCostoRigaOrdineAcquistoInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal VoceDiCosto As String) As Boolean
        Try

            ' OdbcCommand binds "?" markers by position, not by name. The three AddWithValue calls
            ' below must therefore stay in the same order as PWUTENTE, PWPROGRAMMA and VOCEDICOSTO
            ' appear here, and the "@" names are only labels. PWDATA is stamped by the database
            ' clock, not by the client.
            Dim Update As String = "UPDATE dt_ordacq_tran"
            Update = Update & " SET PWDATA=CURRENT_TIMESTAMP,"
            Update = Update & " PWUTENTE=?,"
            Update = Update & " PWPROGRAMMA=?,"
            Update = Update & " VOCEDICOSTO=?"
            ' The key is an Integer, so it is concatenated as plain digits, as in WHERE CHIAVE=42.
            Update = Update & " WHERE CHIAVE=" & ChiaveRiga

            Dim CmdOBJEx As New Odbc.OdbcCommand(Update, DBdata, DBdataTran)
            ' Appending an empty string turns a Nothing value into an empty string, so none of the
            ' three parameters is sent as null.
            CmdOBJEx.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            CmdOBJEx.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            CmdOBJEx.Parameters.AddWithValue("@VOCEDICOSTO", Utility.ValidateString(VoceDiCosto & "", TelnoVan.TelnoVan.MatchType.NonNumericString) & "")
            Dim Modificati As Integer = CmdOBJEx.ExecuteNonQuery()
            ' Exactly one row must change. A count of 0 means no transit row has that key, and
            ' more than one means the key matched several rows. Both cases make the method return
            ' False, so the caller rolls back.
            If Modificati <> 1 Then Throw New Exception("er_AggiornaVoceDiCostoRigaOrdineAcquistoInTransito")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Creates a complete purchase order from a list of transit rows in one transaction and returns
    ''' the new order key, or -1 on failure. The header, rows, IVA exemption and document counter
    ''' are either all committed together or all rolled back.
    ''' </summary>
    Public Function CreaNuovoOrdineDaRigheInTransito(ByVal NumeroOrdine As String _
                                              , ByVal DataOrdine As Integer _
                                              , ByVal Fornitore As String _
                                              , ByVal Causale As String _
                                              , ByVal ModalitaConsegna As String _
                                              , ByVal ModalitaSpedizione As String _
                                              , ByVal ModalitaPagamento As String _
                                              , ByVal Valuta As String _
                                              , ByVal Vettore As String _
                                              , ByVal Vettore2 As String _
                                              , ByVal IndirizzoPartenza As String _
                                              , ByVal IndirizzoAltElementoAssociato As String _
                                              , ByVal IndirizzoAltIndirizzoAssociato As Integer _
                                              , ByVal Banca As String _
                                              , ByVal Magazzino As String _
                                              , ByVal DataConsegnaRichiesta As Integer _
                                              , ByVal DataConsegnaConfermata As Integer _
                                              , ByVal ContattoRifFornitore As Integer _
                                              , ByVal ContattoRifSpedizione As Integer _
                                              , ByVal ListaChiaviRigheOrdineInTransito As String _
                                              , ByVal AbilitaCreazioneListini As Boolean _
                                              , ByVal AbilitaInsAutoAggiuntiviInCommessa As Boolean _
                                              , ByVal AbilitaInsAutoAnticipiInCommessa As Boolean _
                                              , ByVal AbilitaInsAutoComponentiInCommessa As Boolean _
                                              , ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean _
                                              , ByVal ControllaSeSommareRigheOrdine As Boolean _
                                              , ByVal Imballi As String _
                                              , ByVal Riferimenti As String _
                                              , ByVal Ricorsivo As TelnoVan.TelnoVan.Periodo _
                                              , ByVal ContrattoRiferimento As Integer _
                                              , ByVal StatoApprovazione As TelnoVan.TelnoVan.StatoApprovazioneDoc _
                                              , ByVal DataDecorrenzaPagamento As Integer) As Integer
        Dim DBdata As New Odbc.OdbcConnection
        Dim myTransaction As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            myTransaction = DBdata.BeginTransaction
            Dim chiaveOrdine As Integer = CreaNuovoOrdineDaRigheInTransito(DBdata, myTransaction, NumeroOrdine, DataOrdine, Fornitore, Causale, _
                                                                           ModalitaConsegna, ModalitaSpedizione, ModalitaPagamento, Valuta, Vettore, _
                                                                           Vettore2, IndirizzoPartenza, _
                                                                           IndirizzoAltElementoAssociato, _
                                                                           IndirizzoAltIndirizzoAssociato, _
                                                                           Banca, Magazzino, DataConsegnaRichiesta, DataConsegnaConfermata, _
                                                                           ContattoRifFornitore, ContattoRifSpedizione, _
                                                                           ListaChiaviRigheOrdineInTransito, _
                                                                           AbilitaCreazioneListini, AbilitaInsAutoAggiuntiviInCommessa, _
                                                                           AbilitaInsAutoAnticipiInCommessa, AbilitaInsAutoComponentiInCommessa, _
                                                                           AbilitaInsAutoNoteDettagliProdotto, _
                                                                           ControllaSeSommareRigheOrdine, Imballi, Riferimenti, Ricorsivo, _
                                                                           ContrattoRiferimento, StatoApprovazione, DataDecorrenzaPagamento)
            ' Any key of 0 or less, including the -1 the inner overload returns after logging,
            ' sends control to the rollback below.
            If chiaveOrdine <= 0 Then Throw New Exception("er_CreaNuovoOrdineDaRigheInTransito")

            myTransaction.Commit()

            DBdata.Close()
            Return chiaveOrdine
        Catch ex As Exception
            ' The exception is logged before the rollback; a failure inside the inner overload has
            ' already been logged once there.
            Utility.LogRecord(ex, Login.Utente)
            If Not myTransaction Is Nothing Then myTransaction.Rollback()
            Return -1
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Runs in this order: load the transit rows, create the header, copy the rows into it,
    ''' recompute the IVA exemption, then advance the document counter for the order's causale and
    ''' year. Every step uses the caller's connection and transaction and none commits, so a later
    ''' failure lets the caller undo the header and rows already written.
    ''' </summary>
    Public Function CreaNuovoOrdineDaRigheInTransito(ByRef DBdata As Odbc.OdbcConnection _
                                                      , ByRef DBdataTran As Odbc.OdbcTransaction _
                                                      , ByVal NumeroOrdine As String _
                                                      , ByVal DataOrdine As Integer _
                                                      , ByVal Fornitore As String _
                                                      , ByVal Causale As String _
                                                      , ByVal ModalitaConsegna As String _
                                                      , ByVal ModalitaSpedizione As String _
                                                      , ByVal ModalitaPagamento As String _
                                                      , ByVal Valuta As String _
                                                      , ByVal Vettore As String _
                                                      , ByVal Vettore2 As String _
                                                      , ByVal IndirizzoPartenza As String _
                                                      , ByVal IndirizzoAltElementoAssociato As String _
                                                      , ByVal IndirizzoAltIndirizzoAssociato As Integer _
                                                      , ByVal Banca As String _
                                                      , ByVal Magazzino As String _
                                                      , ByVal DataConsegnaRichiesta As Integer _
                                                      , ByVal DataConsegnaConfermata As Integer _
                                                      , ByVal ContattoRifFornitore As Integer _
                                                      , ByVal ContattoRifSpedizione As Integer _
                                                      , ByVal ListaChiaviRigheOrdineInTransito As String _
                                                      , ByVal AbilitaCreazioneListini As Boolean _
                                                      , ByVal AbilitaInsAutoAggiuntiviInCommessa As Boolean _
                                                      , ByVal AbilitaInsAutoAnticipiInCommessa As Boolean _
                                                      , ByVal AbilitaInsAutoComponentiInCommessa As Boolean _
                                                      , ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean _
                                                      , ByVal ControllaSeSommareRigheOrdine As Boolean _
                                                      , ByVal Imballi As String _
                                                      , ByVal Riferimenti As String _
                                                      , ByVal Ricorsivo As TelnoVan.TelnoVan.Periodo _
                                                      , ByVal ContrattoRiferimento As Integer _
                                                      , ByVal StatoApprovazione As TelnoVan.TelnoVan.StatoApprovazioneDoc _
                                                      , ByVal DataDecorrenzaPagamento As Integer) As Integer
        Try
            ' Loads the listed transit rows, with their notes in TextBox form, on the same
            ' transaction as the writes that follow.
            Dim listaRighe As ArrayList = RecuperaRigheOrdineAcquistoInTransitoDaChiaviRighe(DBdata, DBdataTran, ListaChiaviRigheOrdineInTransito, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            ' The header is created first because the row transfer below needs its key.
            Dim chiaveOrdine As Integer = CreaTestataOrdineAcquisto(DBdata, DBdataTran, NumeroOrdine, DataOrdine, Fornitore, Causale, _
                                          Valuta, ModalitaSpedizione, ModalitaConsegna, ModalitaPagamento, Vettore, Vettore2, _
                                          IndirizzoPartenza, _
                                           IndirizzoAltElementoAssociato, _
                                           IndirizzoAltIndirizzoAssociato, _
                                          Riferimenti, _
                                          True, Banca, Magazzino, DataConsegnaRichiesta, DataConsegnaConfermata, _
                                          ContattoRifFornitore, ContattoRifSpedizione, Imballi, Ricorsivo, ContrattoRiferimento, _
                                          StatoApprovazione, DataDecorrenzaPagamento)
            If chiaveOrdine <= 0 Then Throw New Exception("er_CreaTestataOrdineAcquisto")
            ' AggiornaTestataOrdine is fixed to True here. The public
            ' DaRigheInTranstitoARigheOrdine overloads instead let the caller choose it.
            If DaRigheInTranstitoARigheOrdine(DBdata, DBdataTran, chiaveOrdine, ListaChiaviRigheOrdineInTransito _
                                       , AbilitaCreazioneListini, AbilitaInsAutoAggiuntiviInCommessa _
                                       , AbilitaInsAutoAnticipiInCommessa _
                                       , AbilitaInsAutoComponentiInCommessa _
                                       , True, AbilitaInsAutoNoteDettagliProdotto, ControllaSeSommareRigheOrdine) = False Then Throw New Exception("er_DaRigheInTranstitoARigheOrdine")

            'ricalcolo l'esenzione IVA perchè la fattura in tran non prevede questo campo
            If RicalcolaEsenzioneIVA(DBdata, DBdataTran, chiaveOrdine) = False Then Throw New Exception("er_RicalcolaEsenzioneIVA_" & chiaveOrdine)

            Dim FunzAnagrafica As New PWKernel.FunzioniAnagrafiche(Me.Login)
            Dim infoCausale As FunzioniAnagrafiche.CausaleAcquisto = _
                FunzAnagrafica.RecuperaCausaleAcquisto(DBdata, DBdataTran, Causale)
            ' An empty code means the causale was not found. The numbering lookup below depends on
            ' it, so the whole creation fails.
            If (infoCausale.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleAcquisto_" & Causale)

            Dim DatiNumerazione As ArrayList
            Dim Fun As New PWKernel.FunzioniPegasoWeb(Me.Login)

            ' Asks for the numbering configuration of ORDACQ documents for this purchase causale,
            ' passing its type as a string and its code, then takes the first entry of the
            ' returned Values as an ArrayList.
            DatiNumerazione = CType(Fun.recuperaConfNumDocDaCausale(DBdata, DBdataTran, "ORDACQ", _
                                                                    PWKernel.FunzioniAnagrafiche.TipoCausale.Acquisto, _
                                                                    CType(infoCausale.TipoCausale, String), _
                                                                    infoCausale.Codice).Values(0), ArrayList)
            ' The counter cannot be set without at least one configuration entry, so an empty list
            ' aborts the creation.
            If DatiNumerazione.Count <= 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_ORDACQ")

            ' The year given to the counter is the first four characters of DataOrdine's decimal
            ' text, so DataOrdine must carry the year in its leading four digits. A value with
            ' fewer than four digits makes Substring throw, and the method returns -1. The counter
            ' is set last, so it only moves once the header and rows have been written.
            If SettaContatoreNumeroOrdineAcquisto(DBdata, DBdataTran, NumeroOrdine, DataOrdine.ToString.Substring(0, 4), DatiNumerazione) = False Then Throw New Exception("er_SettaContatoreNumeroOrdineAcquisto")

            Return chiaveOrdine
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Si occupa di prelevare i dati dalle righe/note/iva della riga in transito 
    ''' e creare una  nuova paralle riga in
    ''' </summary>
    ''' <param name="ChiaveOrdine">Chiave dell'ordine in cui travasare dati in transito</param>
    Public Function DaRigheInTranstitoARigheOrdine(ByVal ChiaveOrdine As Integer, ByVal ListaChiaviRigheOrdineInTransito As String, _
                          ByVal AbilitaCreazioneListini As Boolean, _
                          ByVal AbilitaInsAutoAggiuntiviInCommessa As Boolean, _
                          ByVal AbilitaInsAutoAnticipiInCommessa As Boolean, ByVal AbilitaInsAutoComponentiInCommessa As Boolean, _
                          ByVal AggiornaTestataOrdine As Boolean, ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean, ByVal ControllaSeSommareRigheOrdine As Boolean) As Boolean
        ' Transfers transit rows into an existing order in its own transaction. On failure it
        ' logs, rolls back and returns False.
        Dim DBdata As New Odbc.OdbcConnection
        Dim myTransaction As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            myTransaction = DBdata.BeginTransaction
            If DaRigheInTranstitoARigheOrdine(DBdata, myTransaction, ChiaveOrdine, ListaChiaviRigheOrdineInTransito _
                                       , AbilitaCreazioneListini, AbilitaInsAutoAggiuntiviInCommessa _
                                       , AbilitaInsAutoAnticipiInCommessa _
                                       , AbilitaInsAutoComponentiInCommessa _
                                       , AggiornaTestataOrdine, AbilitaInsAutoNoteDettagliProdotto, ControllaSeSommareRigheOrdine) = False Then Throw New Exception("er_DaRigheInTranstitoARigheOrdine")
            myTransaction.Commit()

            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not myTransaction Is Nothing Then myTransaction.Rollback()
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Si occupa di prelevare i dati dalla riga in transito e creare una  nuova paralle riga in
    ''' </summary>
    Public Function DaRigheInTranstitoARigheOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal ListaChiaviRigheOrdineInTransito As String, _
                          ByVal AbilitaCreazioneListini As Boolean, _
                          ByVal AbilitaInsAutoAggiuntiviInCommessa As Boolean, _
                          ByVal AbilitaInsAutoAnticipiInCommessa As Boolean, ByVal AbilitaInsAutoComponentiInCommessa As Boolean, _
                          ByVal AggiornaTestataOrdine As Boolean, ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean, ByVal ControllaSeSommareRigheOrdine As Boolean) As Boolean
        Try
            ' Loads the order header first, because the overload called next takes the full header
            ' rather than just its key. A header key of 0 or less means no order was found for
            ' ChiaveOrdine, and the transfer is not attempted.
            Dim infoTestataOrdine As FunzioniOrdiniAcquisto.TestataOrdineAcquisto = RecuperaTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine)
            If infoTestataOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineAcquisto")
            If DaRigheInTranstitoARigheOrdine(DBdata, DBdataTran, infoTestataOrdine, ListaChiaviRigheOrdineInTransito _
                                       , AbilitaCreazioneListini, AbilitaInsAutoAggiuntiviInCommessa _
                                       , AbilitaInsAutoAnticipiInCommessa _
                                       , AbilitaInsAutoComponentiInCommessa _
                                       , AggiornaTestataOrdine, AbilitaInsAutoNoteDettagliProdotto, ControllaSeSommareRigheOrdine) = False Then Throw New Exception("er_DaRigheInTranstitoARigheOrdine")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
