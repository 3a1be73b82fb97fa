' Updates purchase-order headers and the data that hangs off them, using ODBC commands that run
' inside a caller-supplied transaction. Most operations come in pairs. A wrapper opens a
' connection from Login.DBAziendaString, begins a transaction and calls the overload that takes
' the connection and transaction, then commits on True and rolls back on False or an exception.
' The inner overloads log any exception through Utility.LogRecord and return False instead of
' throwing, so code that chains them in one transaction must check every result itself.
' ModificaTestataOrdineAcquisto drives the main flow: it rewrites the header, then carries the
' changes to rows, archive entries, counters, activity references, VAT exemption and warehouse.
' Every UPDATE stamps PWDATA, PWUTENTE and PWPROGRAMMA from Login.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan
Imports Microsoft.VisualBasic.DateAndTime


Partial Public Class FunzioniOrdiniAcquisto

#Region "Attributi"

#End Region

#Region "Aggiornamento Ordine Acquisto"

    ''' <summary>
    ''' Rewrites every editable header field of one order, then carries the changes into dependent
    ''' tables in a fixed sequence: row number and causale, per-row delivery and approval dates
    ''' (with currency recalculation), archive entry, number counter, activity references, VAT
    ''' exemption and warehouse. It never commits or rolls back itself. A False result means the
    ''' caller's transaction is half-applied and must be rolled back by the caller.
    ''' </summary>
    Public Function ModificaTestataOrdineAcquisto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction _
                                        , ByVal ChiaveOrdine As Integer _
                                        , ByVal NumeroOrdine As String, ByVal DataOrdine As Integer, ByVal Causale As String, ByVal ModalitaConsegna As String _
                                        , ByVal ModalitaSpedizione As String, ByVal ModalitaPagamento As String _
                                        , ByVal Vettore As String, ByVal Vettore2 As String, ByVal IndirizzoPartenza As String _
                                        , ByVal IndirizzoAltElementoAssociato As String, ByVal IndirizzoAltIndirizzoAssociato As Integer _
                                        , ByVal Valuta As String, ByVal Banca As String _
                                        , ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer _
                                        , ByVal ContattoRifFornitore As Integer, ByVal ContattoRifSpedizione As Integer _
                                        , ByVal Imballi As String, ByVal EsenzioneIVA As Integer _
                                        , ByVal Riferimenti As String, ByVal Magazzino As String _
                                        , ByVal Ricorsivo As TelnoVan.TelnoVan.Periodo _
                                        , ByVal ContrattoRiferimento As Integer, ByVal DataDecorrenzaPagamento As Integer) As Boolean
        Try
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            ' The header is read before anything is written, so TestataOrdine keeps the old
            ' values. Every later comparison (currency, dates, number, exemption, warehouse)
            ' depends on this snapshot, so moving the read after the UPDATE would make all those
            ' checks see the new values.
            Dim TestataOrdine As TestataOrdineAcquisto = RecuperaTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine)
            ' A key of zero or less is how a missing header comes back, so the method aborts
            ' before touching any table.
            If TestataOrdine.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataOrdineAcquisto")
            End If

            ' Computed once against the old header; when the currency changes, each row's
            ' company-currency values are recalculated in the row loop below.
            Dim RicalcolaCambiValuta As Boolean = (Valuta <> TestataOrdine.Valuta)

            Dim Sql As String = ""
            Sql = "UPDATE dt_ordacq_head"
            Sql = Sql & " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql = Sql & " PWUTENTE='" & Login.Utente & "',"
            Sql = Sql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' NUMEROORDINE, IMBALLI and MAGAZZINO are ODBC "?" placeholders, which bind by
            ' position, so the AddWithValue calls below must stay in this same order.
            Sql = Sql & " NUMEROORDINE=?,"
            Sql = Sql & " DATAORDINE=" & DataOrdine & ","
            Sql = Sql & " CAUSALE='" & Utility.ValidateString(Causale & "", TelnoVan.TelnoVan.MatchType.VarChar) & "',"
            Sql = Sql & " MODALITACONSEGNA='" & Utility.ValidateString(ModalitaConsegna & "", TelnoVan.TelnoVan.MatchType.VarChar) & "',"
            Sql = Sql & " MODALITASPEDIZIONE='" & Utility.ValidateString(ModalitaSpedizione & "", TelnoVan.TelnoVan.MatchType.VarChar) & "',"
            Sql = Sql & " MODALITAPAGAMENTO='" & Utility.ValidateString(ModalitaPagamento & "", TelnoVan.TelnoVan.MatchType.VarChar) & "',"
            Sql = Sql & " VETTORE='" & Utility.ValidateString(Vettore & "", TelnoVan.TelnoVan.MatchType.VarChar) & "',"
            Sql = Sql & " VETTORE2='" & Utility.ValidateString(Vettore2 & "", TelnoVan.TelnoVan.MatchType.VarChar) & "',"
            Sql = Sql & " INDIRIZZOALTELEMENTOASSOCIATO='" & Utility.ValidateString(IndirizzoAltElementoAssociato & "", TelnoVan.TelnoVan.MatchType.VarChar) & "',"
            Sql = Sql & " INDIRIZZOALTINDIRIZZOASSOCIATO=" & IndirizzoAltIndirizzoAssociato & ","

            Sql = Sql & " VALUTA='" & Utility.ValidateString(Valuta & "", TelnoVan.TelnoVan.MatchType.VarChar) & "',"
            Sql = Sql & " BANCA='" & Utility.ValidateString(Banca & "", TelnoVan.TelnoVan.MatchType.VarChar) & "',"

            Sql = Sql & " DATACONSEGNARICHIESTA=" & DataConsegnaRichiesta & ","
            Sql = Sql & " DATACONSEGNACONFERMATA=" & DataConsegnaConfermata & ","

            Sql = Sql & " INDIRIZZOPARTENZA='" & Utility.ValidateString(IndirizzoPartenza & "", TelnoVan.TelnoVan.MatchType.VarChar) & "',"
            Sql = Sql & " CONTATTORIFFORNITORE=" & ContattoRifFornitore & ","
            Sql = Sql & " CONTATTORIFSPEDIZIONE=" & ContattoRifSpedizione & ","
            Sql = Sql & " IMBALLI=?,"
            ' Any edit resets the printed flag to 0, so the order shows as not printed after it
            ' changes.
            Sql = Sql & " STAMPATO=" & 0 & ","
            Sql = Sql & " RIFERIMENTI='" & Utility.ValidateString(Riferimenti & "", TelnoVan.TelnoVan.MatchType.VarChar) & "',"

            Sql = Sql & " ESENZIONEIVA=" & EsenzioneIVA & ","
            Sql = Sql & " MAGAZZINO=?,"
            Sql = Sql & " RICORSIVO=" & Ricorsivo & ","
            Sql = Sql & " CONTRATTORIFERIMENTO=" & ContrattoRiferimento & ","
            Sql = Sql & " DATADECORRENZAPAGAMENTO=" & DataDecorrenzaPagamento
            Sql = Sql & " WHERE CHIAVE=" & ChiaveOrdine
            Dim Comando1 As New OdbcCommand(Sql, DBdata, DBdataTran)
            Comando1.Parameters.AddWithValue("NUMEROORDINE", NumeroOrdine & "")
            Comando1.Parameters.AddWithValue("IMBALLI", Imballi & "")
            Comando1.Parameters.AddWithValue("MAGAZZINO", Magazzino & "")
            ' Exactly one header row must be updated. Zero means the key no longer matches, and
            ' the exception routes to the catch, which returns False.
            If Comando1.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaTestataOrdineAcquisto_" & ChiaveOrdine)

            ' Pushes the new order number, date and causale onto every row of the order; the row
            ' count is not checked, so an order with no rows passes.
            Sql = "UPDATE dt_ordacq_rows"
            Sql = Sql & " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql = Sql & " PWUTENTE='" & Login.Utente & "',"
            Sql = Sql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Sql = Sql & " NUMEROORDINE=?,"
            ' The date is written only when Utility.IsDate accepts it; otherwise the rows keep
            ' their previous DATAORDINE.
            If Utility.IsDate(DataOrdine) Then Sql = Sql & " DATAORDINE=" & DataOrdine & ","
            Sql = Sql & " CAUSALE='" & Utility.ValidateString(Causale & "", TelnoVan.TelnoVan.MatchType.VarChar) & "',"
            ' Drops the comma left by the last SET item so the list is valid before WHERE is
            ' appended.
            If Sql.EndsWith(",") Then Sql = Sql.Remove(Sql.Length - 1, 1)
            Sql = Sql & " WHERE CHIAVEORDINE=" & ChiaveOrdine
            Dim Comando2 As New OdbcCommand(Sql, DBdata, DBdataTran)
            Comando2.Parameters.AddWithValue("NUMEROORDINE", NumeroOrdine & "")
            Comando2.ExecuteNonQuery()


            'gestione date consegna di righe
            For Each Riga As RigaOrdineAcquisto In RecuperaRigheOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "")

                '# assegnazione data consegna richiesta 
                Dim NewDataConsegnaRichiesta As Integer = Riga.DataConsegnaRichiesta
                ' A row follows the new header requested date if it had none (0) or still held the
                ' old header value. For example, with old header X and new header Y, rows holding
                ' 0 or X become Y, while a row holding its own value Z keeps Z.
                If NewDataConsegnaRichiesta = 0 OrElse NewDataConsegnaRichiesta = TestataOrdine.DataConsegnaRichiesta Then
                    NewDataConsegnaRichiesta = DataConsegnaRichiesta
                End If

                '# assegnazione data consegna confermata 
                Dim NewDataConsegnaConfermata As Integer = Riga.DataConsegnaConfermata
                ' Same rule for the confirmed date, measured against the old header confirmed
                ' date.
                If NewDataConsegnaConfermata = 0 OrElse NewDataConsegnaConfermata = TestataOrdine.DataConsegnaConfermata Then
                    NewDataConsegnaConfermata = DataConsegnaConfermata
                End If

                '# assegnazione della data approvazione  
                Dim DataApprovazione As Integer = NewDataConsegnaRichiesta
                ' The approval date is the confirmed date when one exists (greater than 0),
                ' otherwise the requested date. For example, requested R with confirmed 0 gives R,
                ' and requested R with confirmed C gives C.
                If NewDataConsegnaConfermata > 0 Then
                    DataApprovazione = NewDataConsegnaConfermata
                End If

                ' The currency recalculation runs per row before the date update; one failing row
                ' aborts the whole method.
                If RicalcolaCambiValuta AndAlso Not RicalcolaValutaAziendaRigaOrdine(DBdata, DBdataTran, Riga.Chiave) Then
                    Throw New Exception("er_RicalcolaValutaAziendaRigaOrdine_" & Riga.Chiave)
                End If

                Sql = "UPDATE dt_ordacq_rows"
                Sql = Sql & " SET PWDATA=CURRENT_TIMESTAMP,"
                Sql = Sql & " PWUTENTE='" & Login.Utente & "',"
                Sql = Sql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
                Sql = Sql & " DATACONSEGNARICHIESTA=" & NewDataConsegnaRichiesta & ","
                Sql = Sql & " DATACONSEGNACONFERMATA=" & NewDataConsegnaConfermata & ","
                Sql = Sql & " DATAAPPR=" & DataApprovazione
                Sql = Sql & " WHERE CHIAVE=" & Riga.Chiave
                Dim Comando3 As New OdbcCommand(Sql, DBdata, DBdataTran)
                Comando3.ExecuteNonQuery()
            Next

            ' The archive entry linked to this order is only touched when the number or the date
            ' actually changed.
            If TestataOrdine.NumeroOrdine <> NumeroOrdine OrElse TestataOrdine.DataOrdine <> DataOrdine Then

                'dt_archivio
                Sql = "UPDATE dt_arch"
                Sql = Sql & " SET PWDATA=CURRENT_TIMESTAMP,"
                Sql = Sql & " PWUTENTE='" & Login.Utente & "',"
                Sql = Sql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
                Sql = Sql & " NUMERO=?,"
                ' As for the rows, the archive date is written only when Utility.IsDate accepts
                ' DataOrdine.
                If Utility.IsDate(DataOrdine) Then Sql = Sql & " DATA=" & DataOrdine & ","
                If Sql.EndsWith(",") Then Sql = Sql.Remove(Sql.Length - 1, 1)
                Sql = Sql & " WHERE ALIAS=" & TestataOrdine.Chiave
                Sql = Sql & " AND TIPORIFERIMENTO='ORDINEACQUISTO'"
                ' Comando2 is reused for the archive command; its earlier row update has already
                ' executed.
                Comando2 = New OdbcCommand(Sql, DBdata, DBdataTran)
                Comando2.Parameters.AddWithValue("NUMERO", NumeroOrdine & "")
                Dim NumeroRecord As Integer = Comando2.ExecuteNonQuery
                ' Zero affected rows is accepted, since an order may have no archive entry; only a
                ' negative count is treated as an error.
                If NumeroRecord < 0 Then Throw New Exception("er_dt_archiviodocumentale")
            End If

            ' A new number must be recorded in the numbering counter. An unchanged number instead
            ' releases the counter in the Else branch.
            If TestataOrdine.NumeroOrdine <> NumeroOrdine Then

                'Aggiornamento del contatore
                Dim RecuperaCausaleAcquisto = FunzioniAnagrafiche.RecuperaCausaleAcquisto(DBdata, DBdataTran, Causale)
                ' The causale must resolve to a purchase causale with a non-blank code, because
                ' its type and code select the numbering configuration.
                If (RecuperaCausaleAcquisto.Codice & "").Trim = "" Then
                    Throw New Exception("er_RecuperaCausaleAcquisto_" & Causale)
                Else

                    ' Takes the first value of the returned collection as the ArrayList
                    ' configuration for document type ORDACQ; an empty list aborts the method.
                    Dim ConfigurazioneNumeroDocumento As ArrayList = CType(FunzioniPegasoWeb.recuperaConfNumDocDaCausale(DBdata, DBdataTran, "ORDACQ", FunzioniAnagrafiche.TipoCausale.Acquisto, RecuperaCausaleAcquisto.TipoCausale, RecuperaCausaleAcquisto.Codice).Values(0), ArrayList)
                    If ConfigurazioneNumeroDocumento.Count <= 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_ORDACQ")
                    ' The counter year is the first four characters of DataOrdine's text, which
                    ' assumes the integer date starts with the year.
                    If Not SettaContatoreNumeroOrdineAcquisto(DBdata, DBdataTran, NumeroOrdine, DataOrdine.ToString.Substring(0, 4), ConfigurazioneNumeroDocumento) Then
                        Throw New Exception("er_SettaContatoreNumeroOrdineAcquisto")
                    End If
                End If


            Else
                ' With the number unchanged, SbloccaContatore is called instead of setting the
                ' counter; a False result aborts the method.
                If Not SbloccaContatore(DBdata, DBdataTran, False, "SessionID") Then Throw New Exception("er_SbloccaContatore")
            End If

            ' Activity references are rewritten on every save, not only when the number or date
            ' changed.
            If Not AggiornaRifermientiTestataOrdineSuAttivitaOrdine(DBdata, DBdataTran, ChiaveOrdine, NumeroOrdine, DataOrdine) Then
                Throw New Exception("Er_AggiornaRifermientiTestataOrdineSuAttivitaOrdine")
            End If

            'Allineo l'esenzione in tutte le righe del documento
            If TestataOrdine.EsenzioneIVA <> EsenzioneIVA Then
                ' The causale is fetched again here. The exemption is pushed to the rows only when
                ' it changed and the causale type is not ProgrammaAcquisti.
                Dim TipoCausaleAcquisto As FunzioniAnagrafiche.TipoCausaleAcquisto = FunzioniAnagrafiche.RecuperaCausaleAcquisto(DBdata, DBdataTran, Causale).TipoCausale
                If TipoCausaleAcquisto <> FunzioniAnagrafiche.TipoCausaleAcquisto.ProgrammaAcquisti Then
                    If Not RicalcolaEsenzioneIVA(DBdata, DBdataTran, ChiaveOrdine, EsenzioneIVA) Then
                        Throw New Exception("er_RicalcolaEsenzioneIVA_" & ChiaveOrdine)
                    End If
                End If
            End If

            'Allineo il magazzino in tutte le righe del documento
            If (Magazzino & "").Trim <> "" Then
                ' A blank warehouse leaves the rows alone. Otherwise rows are rewritten only when
                ' the value differs from the old header warehouse.
                If Magazzino <> TestataOrdine.Magazzino Then
                    ' This retrieval passes True and TextBox mode, unlike the date loop above;
                    ' each returned row gets the new warehouse through a positional parameter.
                    For Each Riga As RigaOrdineAcquisto In RecuperaRigheOrdineAcquisto(DBdata, DBdataTran, TestataOrdine.Chiave, "", True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")
                        Sql = "UPDATE dt_ordacq_rows"
                        Sql = Sql & " SET PWDATA=CURRENT_TIMESTAMP,"
                        Sql = Sql & " PWUTENTE='" & Login.Utente & "',"
                        Sql = Sql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
                        Sql = Sql & " MAGAZZINO=?"
                        Sql = Sql & " WHERE CHIAVE=" & Riga.Chiave
                        Dim Comando4 = New OdbcCommand(Sql, DBdata, DBdataTran)
                        Comando4.Parameters.AddWithValue("MAGAZZINO", Magazzino & "")
                        Comando4.ExecuteNonQuery()
                    Next
                End If
            End If

            Return True
        Catch ex As Exception
            ' Any failure above ends here; the transaction stays open and uncommitted for the
            ' caller to roll back.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone form of the revision change: it owns its connection and transaction and commits
    ''' only when the inner overload returns True.
    ''' </summary>
    Public Function RevisioneTestataOrdineAcquisto(ByVal ChiaveOrdine As Integer, ByVal IncrementoRevisione As Integer) As Boolean
        Dim Connessione As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Try

            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            Transazione = Connessione.BeginTransaction

            If Not RevisioneTestataOrdineAcquisto(Connessione, Transazione, ChiaveOrdine, IncrementoRevisione) Then
                Throw New Exception("er_RevisioneTestataOrdineAcquisto")
            Else
                Transazione.Commit()
                Connessione.Close()
                Return True
            End If
        Catch ex As Exception
            ' Transazione is Nothing when Open or BeginTransaction failed, so rollback is
            ' attempted only once a transaction exists.
            If Transazione IsNot Nothing Then Transazione.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Runs on every path, so the connection is closed even when the commit or the rollback
            ' throws.
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sets the revision to the stored revision plus IncrementoRevisione and clears the printed
    ''' flag. For example, stored revision 2 with increment 1 writes 3; an increment of 0 only
    ''' resets STAMPATO.
    ''' </summary>
    Public Function RevisioneTestataOrdineAcquisto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal IncrementoRevisione As Integer) As Boolean
        Try
            Dim TestataOrdine As TestataOrdineAcquisto = RecuperaTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine)
            ' Aborts with False when the header cannot be read, since the new revision is derived
            ' from its stored value.
            If TestataOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineAcquisto")

            Dim Sql As String = "UPDATE dt_ordacq_head"
            Sql = Sql & " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql = Sql & " PWUTENTE='" & Login.Utente & "',"
            Sql = Sql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Sql = Sql & " STAMPATO=" & 0 & ","
            Sql = Sql & " REVISIONE=" & TestataOrdine.Revisione + IncrementoRevisione
            Sql = Sql & " WHERE CHIAVE=" & ChiaveOrdine
            Dim Comando As New OdbcCommand(Sql, DBdata, DBdataTran)
            ' The header must match exactly one row, or the method returns False.
            If Comando.ExecuteNonQuery <> 1 Then Throw New Exception("er_RevisioneTestataOrdineAcquisto")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


#Region "Stato Approvazione Ordine Acquisto"

    ''' <summary>
    ''' Sets the approval state in its own transaction; the order of the log and the rollback in the
    ''' catch does not affect the outcome.
    ''' </summary>
    Public Function ModificaStatoApprovazioneOrdine(ByVal ChiaveOrdine As Integer, ByVal StatoApprovazione As TelnoVan.TelnoVan.StatoApprovazioneDoc) As Boolean
        Dim Connessione As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Try

            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            Transazione = Connessione.BeginTransaction

            If Not ModificaStatoApprovazioneOrdine(Connessione, Transazione, ChiaveOrdine, StatoApprovazione) Then _
                Throw New Exception("er_ModificaStatoApprovazioneOrdine_" & ChiaveOrdine)

            Transazione.Commit()
            Connessione.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Transazione IsNot Nothing Then Transazione.Rollback()
            Return False
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes only STATOAPPROVAZIONE and the audit columns. Exactly one header must match the key,
    ''' or the method returns False.
    ''' </summary>
    Public Function ModificaStatoApprovazioneOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal StatoApprovazione As TelnoVan.TelnoVan.StatoApprovazioneDoc) As Boolean
        Try
            Dim Sql As String = "UPDATE dt_ordacq_head"
            Sql = Sql & " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql = Sql & " PWUTENTE='" & Login.Utente & "',"
            Sql = Sql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Sql = Sql & " STATOAPPROVAZIONE=" & StatoApprovazione
            Sql = Sql & " WHERE CHIAVE=" & ChiaveOrdine
            Dim Comando As New OdbcCommand(Sql, DBdata, DBdataTran)
            If Comando.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaStatoApprovazioneOrdine_" & ChiaveOrdine)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function
#End Region

#End Region

#Region "Aggiornamento riferimenti attività su Ordini Acquisto"

    ''' <summary>
    ''' Transactional wrapper around the activity-reference update. ModificaTestataOrdineAcquisto
    ''' calls the inner overload directly so that it shares that method's transaction.
    ''' </summary>
    Public Function AggiornaRifermientiTestataOrdineSuAttivitaOrdine(ByVal ChiaveOrdine As Integer, ByVal NumeroOrdine As String, ByVal DataOrdine As Integer) As Boolean
        Dim Connessione As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            Transazione = Connessione.BeginTransaction

            If Not AggiornaRifermientiTestataOrdineSuAttivitaOrdine(Connessione, Transazione, ChiaveOrdine, NumeroOrdine, DataOrdine) Then Throw New Exception("er_AggiornaRifermientiTestataFatturaSuRigheFattura")

            Transazione.Commit()
            Connessione.Close()
            Return True
        Catch ex As Exception
            If Transazione IsNot Nothing Then Transazione.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Function

    ''' <summary>
    ''' Copies the header number and date onto every an_prod_cesp_ord row linked by CHIAVEORDINE.
    ''' </summary>
    Public Function AggiornaRifermientiTestataOrdineSuAttivitaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal NumeroOrdine As String, ByVal DataOrdine As Integer) As Boolean
        Try
            Dim Sql As String
            Sql = "UPDATE an_prod_cesp_ord SET NUMEROORDINE='" & Utility.ValidateString(NumeroOrdine & "", TelnoVan.TelnoVan.MatchType.VarChar) & "', DATAORDINE=" & DataOrdine & " WHERE CHIAVEORDINE=" & ChiaveOrdine
            Dim Comando As New OdbcCommand(Sql, DBdata, DBdataTran)
            Dim NumeroRecord As Integer = Comando.ExecuteNonQuery
            ' Zero rows is a valid result, since an order may have no activities; only a negative
            ' count fails.
            If NumeroRecord < 0 Then Throw New Exception("Er_UPDATE_an_prod_cesp_ord")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Flag Stampato"
    ''' <summary>
    ''' Sets the printed flag in a self-contained transaction.
    ''' </summary>
    Public Function SettaFlagStampatoTestataOrdineAcquisto(ByVal ChiaveOrdine As Integer, ByVal Flag As FunzioniDocumentale.StatoStampaDocumento) As Boolean
        Dim Connessione As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Try

            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            Transazione = Connessione.BeginTransaction

            If Not SettaFlagStampatoTestataOrdineAcquisto(Connessione, Transazione, ChiaveOrdine, Flag) Then Throw New Exception("er_SettaFlagStampatoTestataOrdineAcquisto")

            Transazione.Commit()
            Connessione.Close()
            Return True
        Catch ex As Exception
            If Transazione IsNot Nothing Then Transazione.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Function

    ''' <summary>
    ''' Delegates to Utility.SetFlag with a single condition, CHIAVE=key. Anything other than
    ''' exactly one affected row counts as failure.
    ''' </summary>
    Public Function SettaFlagStampatoTestataOrdineAcquisto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal Flag As FunzioniDocumentale.StatoStampaDocumento) As Boolean
        Try
            Dim ParamArr As New Collections.Specialized.StringCollection
            ParamArr.Add("CHIAVE=" & ChiaveOrdine)
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ordacq_head", Flag, "STAMPATO", ParamArr) <> 1 Then Throw New Exception("er_SetFlag")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Controllo numerazione ordini Acquisto"
    ''' <summary>
    ''' Checks uniqueness on a plain connection without a transaction. Any error, including a failed
    ''' open, returns False, so callers see the number as not unique.
    ''' </summary>
    Public Function ControllaNumeroOrdineAcquistoUnivoco(ByVal NumeroOrdine As String, ByVal ChiaveOrdine As Integer) As Object
        Dim DBdata As New OdbcConnection
        Try


            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Univoco As Boolean = ControllaNumeroOrdineAcquistoUnivoco(DBdata, NumeroOrdine, ChiaveOrdine)

            DBdata.Close()

            Return Univoco
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Unique means no other header carries the same number.
    ''' </summary>
    Public Function ControllaNumeroOrdineAcquistoUnivoco(ByRef DBdata As OdbcConnection, ByVal NumeroOrdine As String, ByVal ChiaveOrdine As Integer) As Boolean
        Try
            Dim Sql As String
            Sql = "SELECT NUMEROORDINE FROM dt_ordacq_head"
            Sql = Sql & " WHERE NUMEROORDINE=?"
            ' ChiaveOrdine 0 stands for an order not yet saved, so no row is excluded. Otherwise
            ' the order's own header is excluded, so re-saving it with its current number still
            ' counts as unique.
            If ChiaveOrdine <> 0 Then Sql = Sql & " AND CHIAVE<>" & ChiaveOrdine
            Dim Comando As New OdbcCommand(Sql, DBdata)
            Comando.Parameters.AddWithValue("NUMEROORDINE", NumeroOrdine & "")
            ' ExecuteScalar returns Nothing when no row matches. Appending "" turns that into an
            ' empty string, so no match yields True.
            Return (Comando.ExecuteScalar & "").Trim = ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Deletes an order across two databases, company and archive, each with its own transaction.
    ''' Both commit only after the inner overload succeeds.
    ''' </summary>
    Public Function EliminaOrdineAcquisto(ByVal ChiaveOrdine As Integer) As Boolean

        Dim ConnessioneAzienda As New OdbcConnection
        Dim TransazioneAzienda As OdbcTransaction = Nothing
        Dim ConnessioneArchivio As New OdbcConnection
        Dim TransazioneArchivio As OdbcTransaction = Nothing

        Try

            ConnessioneAzienda.ConnectionString = Login.DBAziendaString
            ConnessioneAzienda.Open()
            TransazioneAzienda = ConnessioneAzienda.BeginTransaction
            ConnessioneArchivio.ConnectionString = Login.DBArchivioString
            ConnessioneArchivio.Open()
            TransazioneArchivio = ConnessioneArchivio.BeginTransaction

            If Not EliminaOrdineAcquisto(ConnessioneAzienda, TransazioneAzienda, ConnessioneArchivio, TransazioneArchivio, ChiaveOrdine) Then Throw New Exception("er_EliminaOrdineAcquisto")

            TransazioneAzienda.Commit()
            ' Cleared after commit so that, if the archive commit then throws, the catch does not
            ' try to roll back a transaction that is already committed; the archive rollback is
            ' still attempted.
            TransazioneAzienda = Nothing
            TransazioneArchivio.Commit()
            ConnessioneAzienda.Close()
            ConnessioneArchivio.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Each transaction is rolled back only if it was started and, for the company one, not
            ' already committed.
            If TransazioneAzienda IsNot Nothing Then TransazioneAzienda.Rollback()
            If TransazioneArchivio IsNot Nothing Then TransazioneArchivio.Rollback()
            Return False
        Finally
            ' Both connections are closed on every path, including when only one of them was
            ' opened.
            If ConnessioneAzienda.State <> ConnectionState.Closed Then ConnessioneAzienda.Close()
            If ConnessioneArchivio.State <> ConnectionState.Closed Then ConnessioneArchivio.Close()
        End Try
    End Function



End Class
