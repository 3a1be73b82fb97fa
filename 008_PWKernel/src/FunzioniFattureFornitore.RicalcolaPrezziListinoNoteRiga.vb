' Recalculates supplier-invoice row prices from purchase price lists, manages the notes attached
' to invoice rows in the dt_fatfor_rows_note table, and merges pre-invoices. Most operations come
' in pairs. An outer overload opens a connection on Login.DBAziendaString, starts a transaction,
' delegates, then commits, or rolls back on failure. An inner overload works on the caller's
' connection and transaction, so several operations can share one unit of work. Inner overloads
' log and return False or Nothing instead of throwing, and outer overloads turn that result into
' an exception so the catch block rolls everything back.
Imports TelnoVan.TelnoVan
Imports System.Web
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports Siberix.ReportWriter

Partial Public Class FunzioniFattureFornitore

#Region "Operazion su testata e righe"

    ''' <summary>
    ''' Recalculates every eligible row of one invoice in its own transaction. True is returned only
    ''' after the commit; any failing row rolls back the rows already rewritten and the header
    ''' update.
    ''' </summary>
    Public Function RicalcolaPrezziListinoFatturaForn(ByVal ChiaveFattura As Integer, ByVal AggFlagStampato As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not RicalcolaPrezziListinoFatturaForn(DBdata, DBdataTran, ChiaveFattura, AggFlagStampato) Then
                Throw New Exception("er_RicalcolaPrezziListinoFatturaForn" & ChiaveFattura)
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing when Open or BeginTransaction failed, so the rollback is
            ' attempted only once a transaction exists.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Releases the connection on the failure paths; on success it was already closed after
            ' the commit.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Works inside the caller's transaction and never commits or rolls back itself. A header with
    ''' Chiave &lt;= 0 counts as not found. Rows are repriced one at a time with AggTestata False,
    ''' so the header totals are recomputed once at the end, not once per row.
    ''' </summary>
    Public Function RicalcolaPrezziListinoFatturaForn(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal AggFlagStampato As Boolean) As Boolean

        Try
            Dim OggettoFunzioniListini As New FunzioniListini(Login)
            Dim OggettoFunzioniElementi As New FunzioniElementi(Login)
            Dim ObjTestata As TestataFatturaFornitore = RecuperaTestataFatturaFornitore(DBdata, DBdataTran, ChiaveFattura)
            If ObjTestata.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaFornitore_" & ChiaveFattura)
            End If
            Dim TipoRestituzioneNote As String = CStr(1)
            Dim Righe As ArrayList = RecuperaRigheFatturaFornitore(DBdata, DBdataTran, ChiaveFattura, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, TipoRestituzioneNote)
            If Righe Is Nothing Then
                Throw New Exception("er_RecuperaRigheFatturaFornitore_" & ChiaveFattura)
            End If

            Dim RigheAggiornate As Integer = 0

            ' The first row that fails throws and ends the loop. Rows already rewritten stay
            ' pending in the caller's transaction until the caller rolls it back.
            For Each ObjRiga As RigaFattura In Righe
                ' Only rows not linked to an order row (ChiaveRigaOrdine = 0) are repriced; rows
                ' coming from an order keep their current price.
                If ObjRiga.ChiaveRigaOrdine = 0 Then
                    If Not RicalcolaPrezziListinoRigaFatturaForn(DBdata, DBdataTran, ObjTestata, ObjRiga, False, False) Then
                        Throw New Exception("er_RicalcolaPrezziListinoRigaFatturaVendita_" & ObjRiga.Chiave)
                    End If
                    ' Counts rows processed, not rows whose price changed. A row with no matching
                    ' price band still returns True and is counted.
                    RigheAggiornate += 1
                End If
            Next

            ' Example: an invoice with three rows, two of them not linked to an order, gives
            ' RigheAggiornate = 2 and one header update. If every row is linked to an order, the
            ' header is left untouched.
            If RigheAggiornate > 0 Then
                If Not AggiornaTestataFatturaFornitore(DBdata, DBdataTran, ChiaveFattura, AggFlagStampato, "ricalcolaprezzi", True, True, True, True) Then
                    Throw New Exception("er_AggiornaTestataFatturaVendita_" & ChiaveFattura)
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reprices a single row by key in its own transaction; AggTestata decides whether the invoice
    ''' header is recomputed afterwards.
    ''' </summary>
    Public Function RicalcolaPrezziListinoRigaFatturaForn(ByVal ChiaveRigaFattura As Integer, ByVal AggTestata As Boolean, ByVal AggFlagStampato As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not RicalcolaPrezziListinoRigaFatturaForn(DBdata, DBdataTran, ChiaveRigaFattura, AggTestata, AggFlagStampato) Then
                Throw New Exception("er_RicalcolaPrezziListinoRigaFatturaForn_" & ChiaveRigaFattura)
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Loads the row, then its header through ObjRiga.ChiaveFattura, and hands both objects to the
    ''' overload that does the actual repricing. A key of 0 or less on either object counts as not
    ''' found.
    ''' </summary>
    Public Function RicalcolaPrezziListinoRigaFatturaForn(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaFattura As Integer, ByVal AggTestata As Boolean, ByVal AggFlagStampato As Boolean) As Boolean

        Try

            Dim ObjRiga As RigaFattura = RecuperaRigaFatturaFornitore(DBdata, DBdataTran, ChiaveRigaFattura, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            If ObjRiga.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaFatturaFornitore_" & ChiaveRigaFattura)
            End If
            Dim ObjTestata As TestataFatturaFornitore = RecuperaTestataFatturaFornitore(DBdata, DBdataTran, ObjRiga.ChiaveFattura)
            If ObjTestata.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaFornitore_" & ObjRiga.ChiaveFattura)
            End If
            If Not RicalcolaPrezziListinoRigaFatturaForn(DBdata, DBdataTran, ObjTestata, ObjRiga, AggTestata, AggFlagStampato) Then
                Throw New Exception("er_RicalcolaPrezziListinoRigaFatturaForn_" & ObjRiga.Chiave)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Core repricing step: works out the warehouse, the supplier and its specific purchase list,
    ''' finds the price band valid on the invoice date, and rewrites the row with that band's price.
    ''' </summary>
    Public Function RicalcolaPrezziListinoRigaFatturaForn(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ObjTestata As TestataFatturaFornitore, ByVal ObjRiga As RigaFattura, ByVal AggTestata As Boolean, ByVal AggFlagStampato As Boolean) As Boolean

        Try
            Dim OggettoFunzioniListini As New FunzioniListini(Login)
            Dim OggettoFunzioniElementi As New FunzioniElementi(Login)
            Dim AnagraficaFornitore As FunzioniElementi.AnagraficaElementi = Nothing
            Dim MagazzinoSuListino As String = ""

            ' The row's own warehouse, trimmed, has priority; a Nothing or blank value leaves
            ' MagazzinoSuListino empty so a later step can fill it.
            If (If(ObjRiga.Magazzino, "")).Trim <> "" Then
                MagazzinoSuListino = If(ObjRiga.Magazzino, "").Trim
            End If

            ' A row that came from a supplier delivery note takes its supplier from that note's
            ' header instead of from the row's CodiceElemento.
            If ObjRiga.ChiaveDDT > 0 Then
                Dim OggettoDDTFornitore As New FunzioniDDTFornitore(Login)
                Dim ObjDDTFornitore As FunzioniDDTFornitore.TestataDDTFornitore
                ObjDDTFornitore = OggettoDDTFornitore.RecuperaTestataDDTFornitore(DBdata, DBdataTran, ObjRiga.ChiaveDDT)
                If ObjDDTFornitore.Chiave <= 0 Then
                    Throw New Exception("erRecuperaTestataDDTFornitore_" & ObjRiga.ChiaveDDT)
                End If

                AnagraficaFornitore = OggettoFunzioniElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, ObjDDTFornitore.Fornitore, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                ' A supplier record with an empty Codice counts as not found.
                If AnagraficaFornitore.Codice = "" Then
                    Throw New Exception("er_PrelevaAnagraficaElementi_" & ObjDDTFornitore.Fornitore)
                End If

                ' The delivery note's destination warehouse is used only when the row has no
                ' warehouse of its own.
                If (If(MagazzinoSuListino, "")).Trim = "" Then
                    MagazzinoSuListino = ObjDDTFornitore.MagazzinoDestinazione
                End If
            Else
                AnagraficaFornitore = OggettoFunzioniElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, ObjRiga.CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                If AnagraficaFornitore.Codice = "" Then
                    Throw New Exception("er_PrelevaAnagraficaElementi_" & ObjRiga.CodiceElemento)
                End If
            End If

            Dim ListinoDettaglioFornitore As String = ""
            ' A specific purchase price list is used only when the supplier has financial
            ' attributes (Codice > 0) and a non-blank ListinoAcquisto; otherwise an empty list
            ' code is passed on.
            If AnagraficaFornitore.AttributiFinanziari.Codice > 0 Then
                If (AnagraficaFornitore.AttributiFinanziari.ListinoAcquisto IsNot Nothing) AndAlso (AnagraficaFornitore.AttributiFinanziari.ListinoAcquisto.Trim <> "") Then
                    ListinoDettaglioFornitore = AnagraficaFornitore.AttributiFinanziari.ListinoAcquisto
                End If
            End If

            ' The band lookup uses the header date rather than any row date, together with the
            ' row's product, quantity, currency and unit of measure, the supplier's type, code,
            ' category, consortium and association, the purchase order type and the chosen
            ' warehouse.
            Dim ObjScaglione As FunzioniListini.Scaglione = OggettoFunzioniListini.RecuperaScaglioneValiditaAl(DBdata, DBdataTran, ObjRiga.Prodotto, ObjTestata.Data, ObjRiga.Quantita, ObjRiga.Valuta, AnagraficaFornitore.Tipo, TipoOrdine.Acquisto, AnagraficaFornitore.Codice, "", AnagraficaFornitore.CategoriaAppartenenza, AnagraficaFornitore.Consorzio, AnagraficaFornitore.Associazione, "", False, ListinoDettaglioFornitore, MagazzinoSuListino, ObjRiga.UnitaMisura, 0)

            ' When no band matches (Chiave <= 0), the row is left unchanged and the method still
            ' returns True.
            If ObjScaglione.Chiave > 0 Then
                Dim TotaliListino As FunzioniListini.ListinoDettagliato = OggettoFunzioniListini.CalcolaListinoDettagliato(ObjScaglione)

                ' Every field is passed back with the row's current value except the price, taken
                ' from the band, and the warehouse, which may now come from the delivery note.
                ' AggTestata is forwarded so the header is refreshed only when the caller asked
                ' for it.
                If Not ModificaRigaFatturaFornitore(DBdata, DBdataTran, ObjRiga.Chiave, ObjRiga.Prodotto, ObjRiga.Quantita, ObjRiga.Valuta, ObjRiga.Cambio, TotaliListino.Prezzo, AggTestata, True, True, ObjRiga.CodiceIva, ObjRiga.DescProdotto, True, ObjRiga.Omaggio, ObjRiga.ContoStandard, ObjRiga.CentroDiCosto, ObjRiga.VoceDiCosto, MagazzinoSuListino, ObjRiga.DataCompetenzaRiga, True) Then
                    Throw New Exception("er_ModificaRigaFatturaFornitore_" & ObjRiga.Chiave)
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region "Note righe fattura"
    ''' <summary>
    ''' Adds a note to an invoice row in its own transaction, optionally refreshing the invoice
    ''' header in the same unit of work.
    ''' </summary>
    Public Function InserisciNotaRigaFattura(ByVal ChiaveRiga As Integer, ByVal ChiaveFattura As Integer, ByVal Nota As String, ByVal RiportaSuFattura As Boolean, aggFlagStampato As Boolean, IfAggiornaTestataFatturaFornitore As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not InserisciNotaRigaFattura(DBdata, DBdataTran, ChiaveRiga, ChiaveFattura, Nota, RiportaSuFattura, aggFlagStampato, IfAggiornaTestataFatturaFornitore) Then
                Throw New Exception("er_InserisciNotaRigaFattura")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' The note text goes to the comments table dt_fatfor_rows_note. The row key and the print flag
    ''' travel as extra column values in the hashtable.
    ''' </summary>
    Public Function InserisciNotaRigaFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal ChiaveFattura As Integer, ByVal Nota As String, ByVal RiportaSuFattura As Boolean, aggFlagStampato As Boolean, IfAggiornaTestataFatturaFornitore As Boolean) As Boolean

        Try

            Dim OggettoFunzioniCommenti As New FunzioniCommenti(Login)
            Dim Hashtable As New Hashtable

            Hashtable.Add("CHIAVERIGA", ChiaveRiga)
            ' Boolean.ToString gives "True"/"False", so the column stores "true" or "false"; the
            ' edit overload writes the same lowercase form.
            Hashtable.Add("RIPORTASUFATTURA", RiportaSuFattura.ToString.ToLower)

            ' A result of 0 or less from InserisciNuovoCommento counts as a failed insert.
            If OggettoFunzioniCommenti.InserisciNuovoCommento(DBdata, DBdataTran, "dt_fatfor_rows_note", Hashtable, Nota, True, "", False, "", False) <= 0 Then
                Throw New Exception("er_InserisciNuovoCommento")
            End If

            ' The header is refreshed only on request, with the "inseriscinotariga" reason and
            ' only the first of the four update flags set.
            If IfAggiornaTestataFatturaFornitore Then
                If Not AggiornaTestataFatturaFornitore(DBdata, DBdataTran, ChiaveFattura, aggFlagStampato, "inseriscinotariga", True, False, False, False) Then
                    Throw New Exception("er_AggiornaTestataDDTVendita")
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Edits a note's text and print flag in its own transaction.
    ''' </summary>
    Public Function ModificaNotaRigaFattura(ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal RiportaSuFattura As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not ModificaNotaRigaFattura(DBdata, DBdataTran, ChiaveNota, Nota, RiportaSuFattura) Then
                Throw New Exception("er_ModificaNotaRigaFattura")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Unlike the insert, no header refresh happens after an edit.
    ''' </summary>
    Public Function ModificaNotaRigaFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal RiportaSuFattura As Boolean) As Boolean

        Try

            Dim OggettoFunzioniCommenti As New FunzioniCommenti(Login)
            Dim Parameters As New Specialized.StringCollection
            ' The flag is passed as a ready-made column assignment, for example
            ' RIPORTASUFATTURA='false'.
            Parameters.Add("RIPORTASUFATTURA='" & RiportaSuFattura.ToString.ToLower & "'")
            If Not OggettoFunzioniCommenti.ModificaCommento(DBdata, DBdataTran, "dt_fatfor_rows_note", ChiaveNota, Nota, Parameters, False, True) Then
                Throw New Exception("er_ModificaCommento")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Deletes one note by key in its own transaction.
    ''' </summary>
    Public Function EliminaNotaRigaFattura(ByVal ChiaveNota As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not EliminaNotaRigaFattura(DBdata, DBdataTran, ChiaveNota) Then
                Throw New Exception("er_EliminaNotaRigaFattura")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    Public Function EliminaNotaRigaFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer) As Boolean

        Try

            Dim OggettoFunzioniCommenti As New FunzioniCommenti(Login)
            Dim Parameters As New Specialized.StringCollection
            ' The filter is a condition on the note key, for example "CHIAVE=42"; the invoice
            ' header is not refreshed after a delete.
            Parameters.Add("CHIAVE=" & ChiaveNota)
            If Not OggettoFunzioniCommenti.EliminaCommento(DBdata, DBdataTran, "dt_fatfor_rows_note", Parameters) Then
                Throw New Exception("er_EliminaCommento")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Read-only listing, so it opens a connection without a transaction. Nothing signals a
    ''' failure.
    ''' </summary>
    Public Function PrelevaNoteRigaFattura(ByVal ChiaveRiga As Integer) As ArrayList
        Dim DBdata As New OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim ArrayDati As ArrayList = PrelevaNoteRigaFattura(DBdata, ChiaveRiga)

            DBdata.Close()

            Return ArrayDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Passes Nothing as the transaction, so the read runs outside any transaction on the given
    ''' connection.
    ''' </summary>
    Public Function PrelevaNoteRigaFattura(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer) As ArrayList

        Try
            Dim ArrayDati As ArrayList = PrelevaNoteRigaFattura(DBdata, Nothing, ChiaveRiga)

            Return ArrayDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Lists every note whose CHIAVERIGA equals the row key, returned in TextBox mode, with the
    ''' RIPORTASUFATTURA column read alongside each note.
    ''' </summary>
    Public Function PrelevaNoteRigaFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer) As ArrayList

        Try

            Dim OggettoFunzioniCommenti As New FunzioniCommenti(Login)

            Dim Parameters As New Specialized.StringCollection
            Parameters.Add("CHIAVERIGA=" & ChiaveRiga)
            Dim Campi As New Specialized.StringCollection
            Campi.Add("RIPORTASUFATTURA")
            Dim ArrayDati As ArrayList = OggettoFunzioniCommenti.PrelevaNote(DBdata, DBdataTran, "dt_fatfor_rows_note", FunzioniCommenti.ModalitaRestituzioneNota.TextBox, Parameters, Campi, True, "", "")

            Return ArrayDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Reads a single note; the default Html mode differs from the TextBox mode used for the row
    ''' listing.
    ''' </summary>
    Public Function RecuperaNotaRigaFattura(ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Dim DBdata As New OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim ObjDati As FunzioniCommenti.Nota = RecuperaNotaRigaFattura(DBdata, ChiaveNota, ModalitaRestituzione)

            DBdata.Close()

            Return ObjDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Same pattern as the listing: delegates with a Nothing transaction.
    ''' </summary>
    Public Function RecuperaNotaRigaFattura(ByRef DBdata As OdbcConnection, ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota

        Try
            Dim ObjDati As FunzioniCommenti.Nota = RecuperaNotaRigaFattura(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)

            Return ObjDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Selects the note by its own key and also reads RIPORTASUFATTURA; Nothing is returned on
    ''' failure.
    ''' </summary>
    Public Function RecuperaNotaRigaFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota

        Try

            Dim OggettoFunzioniCommenti As New FunzioniCommenti(Login)

            Dim Parameters As New Specialized.StringCollection
            Parameters.Add("CHIAVE=" & ChiaveNota)
            Dim Campi As New Specialized.StringCollection
            Campi.Add("RIPORTASUFATTURA")
            Dim ObjDati As FunzioniCommenti.Nota = OggettoFunzioniCommenti.PrelevaNota(DBdata, DBdataTran, "dt_fatfor_rows_note", ModalitaRestituzione, Parameters, Campi, True, Nothing)

            Return ObjDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Merges pre-invoices with two connections: the system database on Login.DBString and the
    ''' company database on Login.DBAziendaString. Only the company connection is transactional.
    ''' Here the error is logged before the rollback, and the finally block closes both connections.
    ''' </summary>
    Public Function UnisciPrefatture(ByVal KPrefattura As Integer, ByVal ChiaviDaAggiungere As String, ByVal ChiaveTask As Integer) As Boolean
        Dim DbSys As New OdbcConnection
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DbSys.ConnectionString = Login.DBString
            DbSys.Open()
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not UnisciPrefatture(DbSys, DBdata, DBdataTran, KPrefattura, ChiaviDaAggiungere, ChiaveTask) Then
                Throw New Exception("er_UnisciPrefatture")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            DbSys.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
            If DbSys.State <> ConnectionState.Closed Then
                DbSys.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Opens a third connection on the company database outside DBdataTran and passes it, together
    ''' with the transactional connection, to the overload that does the merge. Work done through
    ''' ConnessioneAziendale is not part of DBdataTran, so a later rollback of that transaction does
    ''' not undo it.
    ''' </summary>
    Public Function UnisciPrefatture(ByRef DbSys As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KPrefattura As Integer, ByVal ChiaviDaAggiungere As String, ByVal ChiaveTask As Integer) As Boolean
        Dim ConnessioneAziendale As New OdbcConnection
        Try

            ConnessioneAziendale.ConnectionString = Login.DBAziendaString
            ConnessioneAziendale.Open()

            If Not UnisciPrefatture(DbSys, DBdata, DBdataTran, ConnessioneAziendale, KPrefattura, ChiaviDaAggiungere, ChiaveTask) Then
                ' The message carries the target pre-invoice key and the keys to add, so the log
                ' identifies which merge failed.
                Throw New Exception("er_UnisciPrefatture_" & KPrefattura & "_" & ChiaviDaAggiungere)
            End If

            ConnessioneAziendale.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the extra company connection when the merge failed before the explicit Close.
            If ConnessioneAziendale.State <> ConnectionState.Closed Then
                ConnessioneAziendale.Close()
            End If
        End Try
    End Function

End Class
