' Reopens and settles rows of the dt_ordven_rows sales order table, and changes their customer
' references and their COMMESSA value. Most operations come in pairs. A public overload opens its
' own ODBC connection from Login.DBAziendaString and begins a transaction. It then calls the
' overload that takes a connection and a transaction, and commits or rolls back. The inner
' overloads never commit: they run their UPDATE inside the caller's transaction, log any exception
' through Utility.LogRecord and return False. Several inner routines first re-read the row, then
' update it, then optionally refresh header progress keyed by the row's order key.
Imports PWKernel
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports TelnoVan

Namespace Global.PWKernel
Partial Public Class FunzioniOrdiniVendita

    ''' <summary>
    ''' Reopens a row within the caller's transaction. It clears SALDATO and recomputes the
    ''' allestimento and bollettazione progress flags from the quantities. It then refreshes the
    ''' row's invoicing progress, and optionally the header. For customer job rows it also
    ''' recalculates stock commitments and reopens each packaging component. Any failure is logged
    ''' and yields False.
    ''' </summary>
    Public Function RiapriRigaOrdineVendita(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                            ByVal ChiaveRiga As Integer, ByVal AggiornaTestata As Boolean) As Boolean
        Try

            Dim ObjRiga As RigaOrdine
            ' The row is read first because its quantities, causale, order key and row type drive
            ' every later step.
            ObjRiga = RecuperaRigaOrdineVendita(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A Chiave that is not greater than zero is treated as row not found.
            If Not (ObjRiga.Chiave > 0) Then
                Throw New Exception("er_RecuperaRigaOrdineVendita")
            End If
            Dim ObjCntCau As FunzioniAnagrafiche
            ObjCntCau = New FunzioniAnagrafiche(Login)
            Dim ObjCausaleVendita As FunzioniAnagrafiche.CausaleVendita
            ' The causale is needed because programma vendite rows measure what is still committed
            ' against AvanQtaConfPrg rather than the delivered quantity.
            ObjCausaleVendita = ObjCntCau.RecuperaCausaleVendita(DBdata, DBdataTran, ObjRiga.CausaleVendita)

            ' A blank causale code is treated as causale not found, and the method aborts before
            ' anything is written.
            If Trim(ObjCausaleVendita.Codice) = "" Then
                Throw New Exception("er_objCausaleVen_" & ObjRiga.CausaleVendita)
            End If

            ' For example, Quantita 10 with QuantitaBollettazione 4 leaves 6 still committed.
            Dim QuantitaImpegnata As Decimal = ObjRiga.Quantita - ObjRiga.QuantitaBollettazione
            If ObjCausaleVendita.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.ProgrammaVendite Then
                ' For example, Quantita 10 with AvanQtaConfPrg 10 gives 0, so the row falls into
                ' the 'C' branch below.
                QuantitaImpegnata = ObjRiga.Quantita - ObjRiga.AvanQtaConfPrg
            End If

            Dim Comando As String = "UPDATE dt_ordven_rows"
            Comando &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Comando &= " PWUTENTE='" & Login.Utente & "',"
            Comando &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Comando &= " SALDATO='false',"

            ' The order of the branches decides the flags. Zero quantity always gives 'N', even
            ' though QuantitaImpegnata is then not positive. Fully covered or over-covered rows
            ' give 'C'. Rows with nothing delivered give 'N', and the rest give 'P'. By the last
            ' ElseIf, QuantitaImpegnata is already known to be positive, so one branch always runs
            ' and the SET list never ends on the trailing comma after SALDATO.
            If ObjRiga.Quantita = 0 Then
                Comando &= " AVANZAMENTOALLESTIMENTO='N',"
                Comando &= " AVANZAMENTOBOLLETTAZIONE='N'"
            ElseIf QuantitaImpegnata <= 0 Then
                Comando &= " AVANZAMENTOALLESTIMENTO='C',"
                Comando &= " AVANZAMENTOBOLLETTAZIONE='C'"
            ElseIf ObjRiga.QuantitaBollettazione = 0 Then
                Comando &= " AVANZAMENTOALLESTIMENTO='N',"
                Comando &= " AVANZAMENTOBOLLETTAZIONE='N'"
            ElseIf QuantitaImpegnata > 0 Then
                Comando &= " AVANZAMENTOBOLLETTAZIONE='P',"
                Comando &= " AVANZAMENTOALLESTIMENTO='P'"
            End If
            Comando &= " WHERE CHIAVE=" & ChiaveRiga
            Dim update As New OdbcCommand(Comando, DBdata, DBdataTran)
            ' Exactly one updated row is required; a missing key (0 rows) and a duplicate key
            ' (more than 1) both abort.
            If update.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_SaldaRigaOrdineVendita_" & ChiaveRiga)
            End If

            ' The header is refreshed only on request, so a caller that reopens many rows can
            ' refresh it once at the end.
            If AggiornaTestata Then
                If Not AggiornaAvanzamentoBollettazioneTestataOrdineVendita(DBdata, DBdataTran, ObjRiga.ChiaveOrdine) Then
                    Throw New Exception("er_AggiornaTestataOrdineVendita")
                End If
                If Not AggiornaAvanzamentoAllestimentoTestataOrdineVendita(DBdata, DBdataTran, ObjRiga.ChiaveOrdine) Then
                    Throw New Exception("er_AggiornaAvanzamentoAllestimentoTestataOrdineVendita_" & ObjRiga.ChiaveOrdine)
                End If
            End If
            ' The row's invoicing progress is recomputed every time, whatever AggiornaTestata
            ' says.
            If Not (Me.aggAvanzFattRigaOrdVen(DBdata, DBdataTran, ChiaveRiga, True)) Then
                Throw New Exception("er_aggAvanzFattRigaOrdVen_" & ChiaveRiga)
            End If

            ' Only customer job rows touch stock commitments and packaging.
            If ObjRiga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.COMMESSACLIENTE Then
                ' Commitment progressives for the row's product and warehouse are recalculated
                ' only when some quantity is still committed.
                If QuantitaImpegnata > 0 Then
                    Dim objMagaFunz As FunzioniMagazzino = New FunzioniMagazzino(Login)
                    If Not (objMagaFunz.RicalcolaProgrGiacenze_ImpegniMaga_OrdVen(DBdata, DBdataTran, ObjRiga.Prodotto, ObjRiga.Magazzino)) Then
                        Throw New Exception("er_RicalcolaProgrGiacenze_ImpegniMaga_OrdVen_" & ObjRiga.Prodotto & "_" & ObjRiga.Magazzino)
                    End If
                End If
                Dim ListaImball As ArrayList = Me.RecuperaImballiRigaOrdine(DBdata, DBdataTran, ObjRiga.Chiave)
                ' The first packaging component that fails to reopen ends the loop. Updates
                ' already made stay in the transaction, and the caller must roll them back.
                For Each Imball As ImballoRigaOrdine In ListaImball
                    If Not (Me.RiapriComponenteImballoRigaOrdine(DBdata, DBdataTran, Imball.Chiave)) Then
                        Throw New Exception("er_RiapriComponenteImballoRigaOrdine")
                    End If
                Next
            End If

            RiapriRigaOrdineVendita = True
        Catch ex As Exception
            ' The exception is not rethrown, so callers must check the Boolean result to know
            ' whether to roll back.
            Utility.LogRecord(ex, Login.Utente)
            RiapriRigaOrdineVendita = False
        End Try
    End Function

    ''' <summary>
    ''' Wraps the invoicing settlement in its own connection and transaction. The transaction
    ''' commits only if the inner overload returns True. Its False is turned into an exception so
    ''' that it reaches the rollback path.
    ''' </summary>
    Public Function SaldaFatturazioneRigaOrdineVendita(ByVal Chiave As Integer, ByVal AggiornaTestata As Boolean, ByVal SaldoManuale As Boolean) As Boolean
        Dim DBAzienda As New System.Data.Odbc.OdbcConnection
        Dim DBAziendaTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try

            ' creo la connessione al database
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            DBAziendaTran = DBAzienda.BeginTransaction

            If Not SaldaFatturazioneRigaOrdineVendita(DBAzienda, DBAziendaTran, Chiave, AggiornaTestata, SaldoManuale) Then
                Throw New Exception("er_SaldaFatturazioneRigaOrdineVendita")
            End If

            DBAziendaTran.Commit()
            DBAzienda.Close()
            Return True

        Catch ex As Exception
            ' DBAziendaTran is still Nothing if Open or BeginTransaction failed, so rollback is
            ' attempted only when a transaction exists.
            If DBAziendaTran IsNot Nothing Then
                DBAziendaTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' On failure paths the connection is closed here; after a successful commit it is
            ' already closed, so nothing happens.
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Marks a row as fully invoiced. QUANTITAFATTURAZIONE is copied from QUANTITA and
    ''' AVANZAMENTOFATTURAZIONE is set to 'C'. SALDATO is set to true only for a manual settlement;
    ''' otherwise it is left as it was.
    ''' </summary>
    Public Function SaldaFatturazioneRigaOrdineVendita(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal AggiornaTestata As Boolean, ByVal SaldoManuale As Boolean) As Boolean
        Try

            Dim ObjRiga As RigaOrdine
            ' The row is read only to confirm it exists and to obtain ChiaveOrdine for the header
            ' refresh.
            ObjRiga = RecuperaRigaOrdineVendita(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If Not (ObjRiga.Chiave > 0) Then
                Throw New Exception("er_RecuperaRigaOrdineVendita_" & ChiaveRiga)
            End If

            Dim Comando As String = "UPDATE dt_ordven_rows"
            Comando &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Comando &= " PWUTENTE='" & Login.Utente & "',"
            Comando &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            If SaldoManuale Then
                Comando &= " SALDATO='true',"
            End If
            ' The copy is done column to column by the database. For example, QUANTITA 10 with 3
            ' already invoiced ends with QUANTITAFATTURAZIONE 10.
            Comando &= " QUANTITAFATTURAZIONE=QUANTITA,"
            Comando &= " AVANZAMENTOFATTURAZIONE='C'"
            Comando &= " WHERE CHIAVE=" & ChiaveRiga
            Dim update As New OdbcCommand(Comando, DBdata, DBdataTran)
            ' Exactly one row must be updated, or the settlement is treated as failed.
            If update.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_SaldaFatturazioneRigaOrdineVendita_" & ChiaveRiga)
            End If

            ' The header invoicing progress follows only when requested, keyed by the order read
            ' from the row.
            If AggiornaTestata Then
                If Not AggiornaAvanzamentoFatturazioneTestataOrdineVendita(DBdata, DBdataTran, ObjRiga.ChiaveOrdine) Then
                    Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataOrdineVendita_" & ObjRiga.ChiaveOrdine)
                End If
            End If

            SaldaFatturazioneRigaOrdineVendita = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            SaldaFatturazioneRigaOrdineVendita = False
        End Try
    End Function

    ''' <summary>
    ''' Wraps the invoicing reopen in its own connection and transaction, with the same commit,
    ''' rollback and close pattern as the settlement wrapper.
    ''' </summary>
    Public Function RiapriFatturazioneRigaOrdineVendita(ByVal Chiave As Integer, ByVal AggiornaTestata As Boolean) As Boolean
        Dim DBAzienda As New System.Data.Odbc.OdbcConnection
        Dim DBAziendaTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try

            ' creo la connessione al database
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            DBAziendaTran = DBAzienda.BeginTransaction

            If Not RiapriFatturazioneRigaOrdineVendita(DBAzienda, DBAziendaTran, Chiave, AggiornaTestata) Then
                Throw New Exception("er_RiapriFatturazioneRigaOrdineVendita")
            End If

            DBAziendaTran.Commit()
            DBAzienda.Close()
            Return True

        Catch ex As Exception
            If DBAziendaTran IsNot Nothing Then
                DBAziendaTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Undoes an invoicing settlement. It clears SALDATO, resets AVANZAMENTOFATTURAZIONE to 'N' and
    ''' sets QUANTITAFATTURAZIONE to 0, then optionally refreshes the header invoicing progress.
    ''' </summary>
    Public Function RiapriFatturazioneRigaOrdineVendita(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal AggiornaTestata As Boolean) As Boolean
        Try

            Dim ObjRiga As RigaOrdine
            ObjRiga = RecuperaRigaOrdineVendita(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If Not (ObjRiga.Chiave > 0) Then
                Throw New Exception("er_RecuperaRigaOrdineVendita_" & ChiaveRiga)
            End If

            Dim QuantitaImpegnata As Decimal = ObjRiga.Quantita - ObjRiga.QuantitaBollettazione

            Dim Comando As String = "UPDATE dt_ordven_rows"
            Comando &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Comando &= " PWUTENTE='" & Login.Utente & "',"
            Comando &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Comando &= " SALDATO='false',"
            Comando &= " AVANZAMENTOFATTURAZIONE='N',"
            ' Any recorded invoiced quantity is discarded, not recomputed; for example, 7 becomes
            ' 0 even if invoices exist.
            Comando &= " QUANTITAFATTURAZIONE=0"
            Comando &= " WHERE CHIAVE=" & ChiaveRiga
            Dim update As New OdbcCommand(Comando, DBdata, DBdataTran)
            ' Exactly one row must match the key, otherwise the reopen aborts.
            If update.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_SaldaRigaOrdineVendita_" & ChiaveRiga)
            End If

            If AggiornaTestata Then
                If Not AggiornaAvanzamentoFatturazioneTestataOrdineVendita(DBdata, DBdataTran, ObjRiga.ChiaveOrdine) Then
                    Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataOrdineVendita_" & ObjRiga.ChiaveOrdine)
                End If
            End If

            RiapriFatturazioneRigaOrdineVendita = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RiapriFatturazioneRigaOrdineVendita = False
        End Try
    End Function

    ''' <summary>
    ''' <para>Gestione saldo riga ordine di vendita</para>
    ''' <para>Questa funzione apre la connessione internamente</para>
    ''' </summary>
    ''' <param name="ChiaveOrdine"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaldaOrdineVendita(ByVal ChiaveOrdine As Integer) As Boolean
        Dim DBAzienda As New System.Data.Odbc.OdbcConnection
        Dim DBAziendaTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try

            ' creo la connessione al database
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            DBAziendaTran = DBAzienda.BeginTransaction

            ' The inner overload does all the work; a False result is turned into an exception so
            ' that the transaction is rolled back.
            If Not SaldaOrdineVendita(DBAzienda, DBAziendaTran, ChiaveOrdine) Then
                Throw New Exception("er_SaldaOrdineVendita")
            End If

            DBAziendaTran.Commit()
            DBAzienda.Close()
            Return True

        Catch ex As Exception
            If DBAziendaTran IsNot Nothing Then
                DBAziendaTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' <para>Gestione saldo riga ordine di vendita</para>
    ''' <para>Questa funzione riceve una connessione aperta e ne gestisce gli eventi di commit e rollback</para>
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ChiaveOrdine"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaldaOrdineVendita(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer) As Boolean
        Try
            ' Loads every row of the order, passing empty strings and zeros for the remaining
            ' filter arguments.
            Dim ListaRighe As ArrayList = RecuperaRigheOrdineVendita(DBdata, DBdataTran, ChiaveOrdine, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", "", "", "", 0, 0)
            For Each objSaldoRiga As RigaOrdine In ListaRighe
                ' The first row that fails stops the loop. Rows already settled stay in the
                ' transaction until the caller rolls back.
                If Not SaldaRigaOrdineVendita(DBdata, DBdataTran, objSaldoRiga, False) Then
                    Throw New Exception("er_SaldaRigaOrdineVendita_" & objSaldoRiga.Chiave)
                End If
            Next

            ' Only the header's bollettazione progress is recomputed here, once, after all rows
            ' have been processed.
            If Not AggiornaAvanzamentoBollettazioneTestataOrdineVendita(DBdata, DBdataTran, ChiaveOrdine) Then
                Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataOrdineVendita_" & ChiaveOrdine)
            End If

            SaldaOrdineVendita = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            SaldaOrdineVendita = False
        End Try


    End Function

    ''' <summary>
    ''' Wraps the reference change in its own connection and transaction; the header refresh flag is
    ''' passed through unchanged.
    ''' </summary>
    Public Function ModificaRiferimentiRigheOrdine(ByVal ChiaveOrdine As Integer, ByVal OldRiferimenti As String, ByVal OldDataRiferimenti As Integer, _
                                                   ByVal NewRiferimenti As String, ByVal NewDataRiferimenti As Integer, ByVal IfAggiornaTestataOrdineVendita As Boolean) As Boolean

        Dim DBazienda As New System.Data.Odbc.OdbcConnection
        Dim DBazienda_Tran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            ' creo la connessione al database

            DBazienda.ConnectionString = Login.DBAziendaString

            DBazienda.Open()

            'inizio transazione 
            DBazienda_Tran = DBazienda.BeginTransaction

            If Not ModificaRiferimentiRigheOrdine(DBazienda, DBazienda_Tran, ChiaveOrdine, OldRiferimenti, OldDataRiferimenti, NewRiferimenti, NewDataRiferimenti, IfAggiornaTestataOrdineVendita) Then
                Throw New Exception("er_ModificaRiferimentiRigheOrdine")
            End If

            'commit della transazione
            DBazienda_Tran.Commit()
            DBazienda.Close()
            Return True

        Catch ex As Exception
            If Not DBazienda_Tran Is Nothing Then
                DBazienda_Tran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBazienda.State <> ConnectionState.Closed Then
                ' chiudo la connessione al database
                DBazienda.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Replaces the customer reference and reference date on every row of the order that still
    ''' holds the old pair. Rows of the same order with other references are left alone. The header
    ''' is then optionally refreshed.
    ''' </summary>
    Public Function ModificaRiferimentiRigheOrdine(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal OldRiferimenti As String, ByVal OldDataRiferimenti As Integer, ByVal NewRiferimenti As String, ByVal NewDataRiferimenti As Integer, ByVal IfAggiornaTestataOrdineVendita As Boolean) As Boolean

        Try
            Dim Comando As String = "UPDATE dt_ordven_rows"
            Comando &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Comando &= " PWUTENTE='" & Login.Utente & "',"
            Comando &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' Nothing becomes an empty string, so a Nothing and an empty old reference match the
            ' same rows.
            If NewRiferimenti Is Nothing Then NewRiferimenti = ""
            ' Text values go through Utility.ValidateString before being quoted; the integer dates
            ' are concatenated directly.
            Comando &= " RIFERIMENTICLIENTE='" & Utility.ValidateString(NewRiferimenti, TelnoVan.TelnoVan.MatchType.Generic) & "',"
            Comando &= " DATARIFERIMENTICLIENTE=" & NewDataRiferimenti
            Comando &= " WHERE CHIAVEORDINE=" & ChiaveOrdine
            If OldRiferimenti Is Nothing Then OldRiferimenti = ""
            Comando &= " AND RIFERIMENTICLIENTE='" & Utility.ValidateString(OldRiferimenti, TelnoVan.TelnoVan.MatchType.Generic) & "'"
            Comando &= " AND DATARIFERIMENTICLIENTE=" & OldDataRiferimenti
            Dim update As New OdbcCommand(Comando, DBdata, DBdataTran)
            ' Only a negative count is an error, so an update that matches no row still succeeds.
            ' For example, an old reference that no row holds gives 0 rows and True.
            If update.ExecuteNonQuery() < 0 Then
                Throw New Exception("er_ModificaRigaOrdineVendita")
            End If
            If IfAggiornaTestataOrdineVendita Then
                ' The header refresh runs in the same transaction, so its failure makes the whole
                ' change roll back in the wrapper.
                If Not AggiornaTestataOrdineVendita(DBdata, DBdataTran, ChiaveOrdine, True) Then
                    Throw New Exception("er_AggiornaTestataOrdineVendita")
                End If
            End If
            ModificaRiferimentiRigheOrdine = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ModificaRiferimentiRigheOrdine = False
        End Try
    End Function

    ''' <summary>
    ''' ChiaviRigaOrdine is a comma-separated list of row keys, passed unchanged to the inner
    ''' overload inside a fresh transaction.
    ''' </summary>
    Public Function AssociaCommessaARigheOrdine(ByVal ChiaviRigaOrdine As String, ByVal Commessa As String) As Boolean

        Dim DBazienda As New System.Data.Odbc.OdbcConnection
        Dim DBazienda_Tran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            ' creo la connessione al database

            DBazienda.ConnectionString = Login.DBAziendaString

            DBazienda.Open()

            'inizio transazione 
            DBazienda_Tran = DBazienda.BeginTransaction

            If Not AssociaCommessaARigheOrdine(DBazienda, DBazienda_Tran, ChiaviRigaOrdine, Commessa) Then
                Throw New Exception("er_AssociaCommessaARigheOrdine")
            End If

            'commit della transazione
            DBazienda_Tran.Commit()
            DBazienda.Close()
            Return True

        Catch ex As Exception
            If Not DBazienda_Tran Is Nothing Then
                DBazienda_Tran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBazienda.State <> ConnectionState.Closed Then
                ' chiudo la connessione al database
                DBazienda.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Sets the same COMMESSA on every row whose key is in the list. Both the value and the keys
    ''' are bound as parameters, not concatenated.
    ''' </summary>
    Public Function AssociaCommessaARigheOrdine(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaviRigaOrdine As String, ByVal Commessa As String) As Boolean

        Try
            Dim Comando As String = "UPDATE dt_ordven_rows"
            Comando &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Comando &= " PWUTENTE='" & Login.Utente & "',"
            Comando &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Comando &= " COMMESSA=?"
            ' For example, "12,15,20" gives three keys and the clause IN (?,?,?). An empty string
            ' still yields one empty element and so one placeholder.
            Dim Chiavi() As String = ChiaviRigaOrdine.Split(","c)
            Dim Segnaposti(Chiavi.Length - 1) As String
            For i As Integer = 0 To Chiavi.Length - 1
                Segnaposti(i) = "?"
            Next
            ' ODBC binds ? placeholders by position, so the parameters must be added in text
            ' order: COMMESSA first, then the keys.
            Comando &= " WHERE CHIAVE IN (" & String.Join(",", Segnaposti) & ")"
            Dim update As New OdbcCommand(Comando, DBdata, DBdataTran)
            ' Nothing becomes an empty string, so no null is written; the parameter names play no
            ' part in positional binding.
            update.Parameters.AddWithValue("@COMMESSA", If(Commessa, ""))
            For i As Integer = 0 To Chiavi.Length - 1
                ' The keys are bound as the split strings and are compared against CHIAVE by the
                ' database.
                update.Parameters.AddWithValue("@CHIAVE" & i, Chiavi(i))
            Next
            ' Keys that match no row are not reported; only a negative count is an error.
            If update.ExecuteNonQuery() < 0 Then
                Throw New Exception("er_AssociaCommessaARigheOrdine")
            End If

            AssociaCommessaARigheOrdine = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            AssociaCommessaARigheOrdine = False
        End Try
    End Function

    ''' <summary>
    ''' Takes a single key as text. CInt throws on non-numeric input after the transaction has
    ''' begun, which leads to rollback and False.
    ''' </summary>
    Public Function DissociaCommessaARigaOrdine(ByVal ChiaveRigaOrdine As String) As Boolean

        Dim DBazienda As New System.Data.Odbc.OdbcConnection
        Dim DBazienda_Tran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            ' creo la connessione al database

            DBazienda.ConnectionString = Login.DBAziendaString

            DBazienda.Open()

            'inizio transazione 
            DBazienda_Tran = DBazienda.BeginTransaction

            If Not DissociaCommessaDaRigaOrdine(DBazienda, DBazienda_Tran, CInt(ChiaveRigaOrdine)) Then
                Throw New Exception("er_DissociaCommessaARigaOrdine")
            End If

            'commit della transazione
            DBazienda_Tran.Commit()
            DBazienda.Close()
            Return True

        Catch ex As Exception
            If Not DBazienda_Tran Is Nothing Then
                DBazienda_Tran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBazienda.State <> ConnectionState.Closed Then
                ' chiudo la connessione al database
                DBazienda.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Empties COMMESSA on one row by key. A key that matches nothing still returns True, because
    ''' only a negative count raises.
    ''' </summary>
    Public Function DissociaCommessaDaRigaOrdine(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveRigaOrdine As Integer) As Boolean

        Try
            Dim Comando As String = "UPDATE dt_ordven_rows"
            Comando &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Comando &= " PWUTENTE='" & Login.Utente & "',"
            Comando &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Comando &= " COMMESSA=''"
            Comando &= " WHERE CHIAVE = " & ChiaveRigaOrdine
            Dim update As New OdbcCommand(Comando, DBdata, DBdataTran)
            If update.ExecuteNonQuery() < 0 Then
                Throw New Exception("er_DissociaCommessaDaRigaOrdine")
            End If

            DissociaCommessaDaRigaOrdine = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            DissociaCommessaDaRigaOrdine = False
        End Try
    End Function

    ''' <summary>
    ''' Wraps the multi-row detach in its own connection and transaction, passing the
    ''' comma-separated key list through unchanged.
    ''' </summary>
    Public Function DissociaCommessaDaRigheOrdine(ByVal ChiaviRigheOrdine As String) As Boolean

        Dim DBazienda As New System.Data.Odbc.OdbcConnection
        Dim DBazienda_Tran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            ' creo la connessione al database

            DBazienda.ConnectionString = Login.DBAziendaString

            DBazienda.Open()

            'inizio transazione 
            DBazienda_Tran = DBazienda.BeginTransaction

            If Not DissociaCommessaDaRigheOrdine(DBazienda, DBazienda_Tran, ChiaviRigheOrdine) Then
                Throw New Exception("er_DissociaCommessaDaRigheOrdine")
            End If

            'commit della transazione
            DBazienda_Tran.Commit()
            DBazienda.Close()
            Return True

        Catch ex As Exception
            If Not DBazienda_Tran Is Nothing Then
                DBazienda_Tran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBazienda.State <> ConnectionState.Closed Then
                ' chiudo la connessione al database
                DBazienda.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses the same placeholder scheme as the association, but only the keys are bound, because
    ''' the empty COMMESSA is written literally.
    ''' </summary>
    Public Function DissociaCommessaDaRigheOrdine(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaviRigheOrdine As String) As Boolean

        Try
            Dim Comando As String = "UPDATE dt_ordven_rows"
            Comando &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Comando &= " PWUTENTE='" & Login.Utente & "',"
            Comando &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Comando &= " COMMESSA=''"
            ' As with the association, "3,8" gives IN (?,?), and each key is bound in order.
            Dim Chiavi() As String = ChiaviRigheOrdine.Split(","c)
            Dim Segnaposti(Chiavi.Length - 1) As String
            For i As Integer = 0 To Chiavi.Length - 1
                Segnaposti(i) = "?"
            Next
            Comando &= " WHERE CHIAVE IN (" & String.Join(",", Segnaposti) & ")"
            Dim update As New OdbcCommand(Comando, DBdata, DBdataTran)
            For i As Integer = 0 To Chiavi.Length - 1
                update.Parameters.AddWithValue("@CHIAVE" & i, Chiavi(i))
            Next
            ' Rows already without a COMMESSA, or keys with no row, do not cause failure.
            If update.ExecuteNonQuery() < 0 Then
                Throw New Exception("er_DissociaCommessaDaRigaOrdine")
            End If

            DissociaCommessaDaRigheOrdine = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            DissociaCommessaDaRigheOrdine = False
        End Try
    End Function

End Class
End Namespace
