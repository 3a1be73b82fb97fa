' Stores and reads two kinds of sales-invoice data over ODBC: packaging records attached to
' in-transit invoice rows (table dt_fatven_tran_imb) and payment installments of an invoice (table
' dt_fatven_scad). Most operations come in pairs. A public overload opens its own connection from
' Login.DBAziendaString, starts a transaction, delegates, and then commits or rolls back. A second
' overload works on a caller's connection and transaction without committing, so several steps can
' share one unit of work. Failures are logged through Utility.LogRecord and reported as False,
' Nothing or -1 rather than thrown, and AggiornaScadenzeFattura ties the installment methods
' together by reading the invoice header, deleting its installments and inserting a freshly
' computed set.
Partial Public Class FunzioniFattureVendita


#Region "sezione imballi in transito"
    '****************************************************************************************************
    'Funzione che modifica un imballo di una riga fattura in transito
    'in ingresso la chiave dell'imballo, le quantita' e un flag che indica se devo ricalcolare la riga in transito
    'in uscita viene restituito un valore booleano
    '****************************************************************************************************
    Public Function ModificaImballoRigaFatturaInTransito(ByVal ChiaveImballo As Integer, ByVal QuantitaImballi As Decimal, ByVal QuantitaAssegnata As Decimal, ByVal AggiornaRigaInTransito As Boolean) As Boolean
        'instanza della classe di connessione
        Dim DBdata As New Odbc.OdbcConnection
        ' Stays Nothing until BeginTransaction succeeds, so the Catch block can tell whether there
        ' is anything to roll back, for example when Open itself fails.
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            'apre la connessione
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The transaction is handed to the inner overload, so the quantity update and the
            ' optional parent-row recount commit or roll back together.
            DBDataTran = DBdata.BeginTransaction
            'esegue l'operazione ed in caso di errore effettua un rollback
            If Not ModificaImballoRigaFatturaInTransito(DBdata, DBDataTran, ChiaveImballo, QuantitaImballi, QuantitaAssegnata, AggiornaRigaInTransito) Then
                ' The inner overload reports failure by logging and returning False; turning that
                ' into an exception routes control to the Catch block, which performs the
                ' rollback.
                Throw New Exception("er_ModificaImballoRigaFatturaInTransito")
            End If
            DBDataTran.Commit()
            'chiude la connesione
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)
            ' Errors never reach the caller as exceptions: the caller only sees False, and the
            ' details go to the log together with the current user.
            Return False
        Finally
            ' Runs on both paths: after a successful Commit the connection is already closed and
            ' nothing happens, while after an exception it is closed here.
            If DBdata.State <> ConnectionState.Closed Then
                'chiude la connesione
                DBdata.Close()

            End If
        End Try
    End Function

    '****************************************************************************************************
    'Funzione che modifica un imballo di una riga fattura in transito
    'in ingresso la chiave dell'imballo, le quantita' e un flag che indica se devo ricalcolare la riga in transito
    'in uscita viene restituito un valore booleano
    ' Variante che accetta una connessione e una transazione gia' attive
    '****************************************************************************************************
    Public Function ModificaImballoRigaFatturaInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveImballo As Integer, ByVal QuantitaImballi As Decimal, ByVal QuantitaAssegnata As Decimal, ByVal AggiornaRigaInTransito As Boolean) As Boolean
        ' Never commits or rolls back, because the transaction belongs to the caller, which must
        ' inspect the returned Boolean and undo its work on False.
        Try
            'ricava l'imballo
            Dim Imballo As ImballoRigaFatturaInTransito = RecuperaImballoRigaFatturaInTransito(DBdata, DBdataTran, ChiaveImballo)
            ' A key of zero or less is treated as "not found" and aborts before any write.
            If Imballo.Chiave <= 0 Then
                Throw New Exception("er_RecuperaImballoRigaFatturaInTransito")
            End If
            'aggiorno il record 
            Dim strSql As String
            ' Only the two quantities and the audit columns change; PWDATA takes the database's
            ' own current timestamp.
            strSql = "UPDATE dt_fatven_tran_imb"
            strSql = strSql & " SET PWDATA=CURRENT_TIMESTAMP,"
            strSql = strSql & " PWUTENTE=?,"
            strSql = strSql & " PWPROGRAMMA=?,"
            ' ToString follows the current culture, so a comma decimal separator would break the
            ' SQL literal and is replaced with a dot. Example: 12.34567 rounds to 12.3457 (Decimal
            ' rounding defaults to round-half-to-even), prints as "12,3457" under a comma culture
            ' and is sent as 12.3457.
            strSql = strSql & " QUANTITAIMBALLI=" & Math.Round(QuantitaImballi, 4).ToString.Replace(",", ".") & ","
            strSql = strSql & " QUANTITAASSEGNATA=" & Math.Round(QuantitaAssegnata, 4).ToString.Replace(",", ".")
            strSql = strSql & " WHERE CHIAVE=" & ChiaveImballo

            Dim myCmd As New Odbc.OdbcCommand(strSql, DBdata, DBdataTran)
            ' ODBC placeholders are positional: the names given here are ignored and the values
            ' bind to the question marks in the order they are added, so this order must match
            ' PWUTENTE then PWPROGRAMMA in the SQL. Appending an empty string turns a Nothing
            ' value into "".
            myCmd.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            myCmd.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")

            ' Exactly one row must change: zero means the key no longer matches after the read
            ' above, more than one means the key is duplicated, and both abort.
            If myCmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaImballoRigaDDT")
            End If
            'devo aggiornare la riga referente
            If AggiornaRigaInTransito Then
                ' Runs on the same transaction, so if the recount fails the transaction owner's
                ' rollback also undoes the quantity update.
                If Not AggiornaColliRigaFatturaInTransito(DBdata, DBdataTran, Imballo.ChiaveRigaFattura) Then
                    Throw New Exception("er_AggiornaColliRigaFatturaInTransito")
                End If
            End If
            'esco senza errori
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    '****************************************************************************************************
    'Funzione che elimina un imballo associatona una riga in transito di una fattura di Vendita
    'in ingresso il codice dell'imballo da eliminare e un flag che indica se devo ricalcolare la riga in transito ad esso associato
    'in uscita un valore booleano
    '****************************************************************************************************
    Public Function EliminaImballoRigaFatturaInTransito(ByVal ChiaveImballo As Integer, ByVal AggiornaRigaInTransito As Boolean) As Boolean
        'instanza della classe di connessione
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            'apre la connessione
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' Same pattern as the modify wrapper: the inner delete and the optional recount share
            ' this transaction and are committed only together.
            DBDataTran = DBdata.BeginTransaction

            'esegue l'operazione ed in caso di errore effettua un rollback
            If Not EliminaImballoRigaFatturaInTransito(DBdata, DBDataTran, ChiaveImballo, AggiornaRigaInTransito) Then
                Throw New Exception("er_EliminaImballoRigaFatturaInTransito")
            End If
            DBDataTran.Commit()
            'chiude la connesione
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                'chiude la connesione
                DBdata.Close()

            End If
        End Try
    End Function

    '****************************************************************************************************
    'Funzione che elimina un imballo associatona una riga in transito di una fattura di Vendita
    'in ingresso il codice dell'imballo da eliminare e un flag che indica se devo ricalcolare la riga in transito ad esso associato
    'in uscita un valore booleano
    'NB: variante che accetta una connessione e una transazione gia' attive
    '****************************************************************************************************
    Public Function EliminaImballoRigaFatturaInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveImballo As Integer, ByVal AggiornaRigaInTransito As Boolean) As Boolean
        ' The caller owns the transaction and must roll back on False, because the delete may
        ' already have run when the recount fails.
        Try
            'ricava l'imballo
            Dim Imballo As ImballoRigaFatturaInTransito = RecuperaImballoRigaFatturaInTransito(DBdata, DBdataTran, ChiaveImballo)
            If Imballo.Chiave <= 0 Then
                Throw New Exception("er_RecuperaImballoRigaFatturaInTransito")
            End If
            'elimino il record
            Dim sWhere As New Collections.Specialized.StringCollection
            sWhere.Add("CHIAVE=" & ChiaveImballo)
            ' Here exactly one deleted row counts as success, unlike EliminaScadenzeFattura, which
            ' also accepts zero rows.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_fatven_tran_imb", sWhere, True) <> 1 Then
                Throw New Exception("er_EliminaImballoRigaFatturaInTransito")
            End If
            'devo aggiornare la riga referente
            If AggiornaRigaInTransito Then
                If Not AggiornaColliRigaFatturaInTransito(DBdata, DBdataTran, Imballo.ChiaveRigaFattura) Then
                    Throw New Exception("er_AggiornaColliRigaFatturaInTransito")
                End If
            End If
            'esco senza errori
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region
#Region "sezione scadenze fattura"
    '****************************************************************************************************
    'Funzione di riempimento della Struttura
    '****************************************************************************************************
    Private Function RiempiStrutturaScadenzaFatturaVendita(ByVal RigheDati As IEnumerator) As ScadenzaFatturaVendita
        ' Copies the row RigheDati is positioned on, so MoveNext must already have been called.
        ' Values are read by column name; if a column is absent or a value cannot be converted,
        ' the exception is logged and Nothing is returned.
        Try
            Dim Scadenze As New ScadenzaFatturaVendita With {
            .Chiave = RigheDati.Current("CHIAVE"),
            .ChiaveFattura = RigheDati.Current("CHIAVEFATTURA"),
            .Tipopagamento = RigheDati.Current("TIPOPAGAMENTO"),
            .Importo = RigheDati.Current("IMPORTO"),
            .DataScadenza = RigheDati.Current("DATASCADENZA"),
            .TipoRata = RigheDati.Current("TIPORATA"),
            .Ordine = RigheDati.Current("ORDINE"),
            .Nota = RigheDati.Current("NOTA"),
            .Segno = RigheDati.Current("SEGNO"),
            .CodModPag = RigheDati.Current("CODMODPAG")
            }
            Return Scadenze

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    '*****************************************************************************************************************
    'Funzione che restituisce la struttura Scadenza con in ingresso la chiave
    '*****************************************************************************************************************
    Public Function RecuperaScadenzaFattura(ByVal ChiaveScadenza As Integer) As ScadenzaFatturaVendita

        ' This is a read-only path: a connection is opened but no transaction is started.
        Dim DBdata As New Odbc.OdbcConnection
        Try
            'apre la connessione
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The result goes into the function's implicit return variable, so the Close below
            ' still runs before the value is returned.
            RecuperaScadenzaFattura = RecuperaScadenzaFattura(DBdata, Nothing, ChiaveScadenza)
            'chiude la connesione
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                'chiude la connesione
                DBdata.Close()

            End If
        End Try
    End Function
    ''' <summary>
    ''' Convenience overload for callers that hold a connection without a transaction; it forwards
    ''' Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaScadenzaFattura(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveScadenza As Integer) As ScadenzaFatturaVendita
        Try
            Return RecuperaScadenzaFattura(DBdata, Nothing, ChiaveScadenza)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns a fresh, unfilled ScadenzaFatturaVendita when no row matches and Nothing on error,
    ''' so callers have to allow for both.
    ''' </summary>
    Public Function RecuperaScadenzaFattura(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveScadenza As Integer) As ScadenzaFatturaVendita
        Try
            Dim Scadenze As New ScadenzaFatturaVendita
            Dim StrSql As String
            StrSql = "SELECT * FROM dt_fatven_scad WHERE CHIAVE=" & ChiaveScadenza
            Dim DbCmd As Odbc.OdbcCommand = Nothing
            ' A command on a connection with a pending transaction must carry that transaction, so
            ' the transaction is attached only when one is supplied.
            If DBdataTran Is Nothing Then
                DbCmd = New Odbc.OdbcCommand(StrSql, DBdata)
            Else
                DbCmd = New Odbc.OdbcCommand(StrSql, DBdata, DBdataTran)
            End If

            Dim DAdapter As New Odbc.OdbcDataAdapter(DbCmd)
            Dim DT As New DataTable
            DAdapter.Fill(DT)
            ' The loop overwrites Scadenze on each pass: with several matching rows the last one
            ' is returned, and with none the empty structure created above.
            Dim Righe As IEnumerator = DT.Rows.GetEnumerator
            While Righe.MoveNext
                Scadenze = RiempiStrutturaScadenzaFatturaVendita(Righe)
            End While
            Return Scadenze
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    '*********************************************************************
    'Funzione che valorizza la struttura 
    'Parametri: Chiave Testata Fattura
    '*********************************************************************
    Public Function RecuperaListaScadenzeFattura(ByVal ChiaveFattura As Integer) As Collections.ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            'apre la connessione
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' Same pattern as RecuperaScadenzaFattura: no transaction is used, and the return
            ' value is stored before the connection is closed.
            RecuperaListaScadenzeFattura = RecuperaListaScadenzeFattura(DBdata, Nothing, ChiaveFattura)
            'chiude la connesione
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                'chiude la connesione
                DBdata.Close()

            End If
        End Try
    End Function
    Public Function RecuperaListaScadenzeFattura(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveFattura As Integer) As Collections.ArrayList
        Try
            Return RecuperaListaScadenzeFattura(DBdata, Nothing, ChiaveFattura)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns an empty list when the invoice has no installments, and Nothing on any error.
    ''' </summary>
    Public Function RecuperaListaScadenzeFattura(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveFattura As Integer) As Collections.ArrayList
        Try
            Dim Scadenze As New Collections.ArrayList
            Dim StrSql As String
            StrSql = "SELECT * FROM dt_fatven_scad WHERE CHIAVEFATTURA=" & ChiaveFattura
            ' Installments come back in due-date order, with ORDINE breaking ties between rows due
            ' on the same date.
            StrSql = StrSql & " ORDER BY DATASCADENZA,ORDINE"

            Dim DbCmd As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCmd = New Odbc.OdbcCommand(StrSql, DBdata)
            Else
                DbCmd = New Odbc.OdbcCommand(StrSql, DBdata, DBdataTran)
            End If

            Dim DAdapter As New Odbc.OdbcDataAdapter(DbCmd)
            Dim DT As New DataTable
            DAdapter.Fill(DT)
            Dim Righe As IEnumerator = DT.Rows.GetEnumerator
            While Righe.MoveNext
                ' A row that fails to convert adds a Nothing entry to the list rather than
                ' stopping the loop.
                Scadenze.Add(RiempiStrutturaScadenzaFatturaVendita(Righe))
            End While
            Return Scadenze
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Uses two connections. DBdata carries the transaction for the delete and the inserts, while
    ''' DBDataRead serves lookups whose helpers take only a connection, so they cannot run on DBdata
    ''' while its transaction is pending.
    ''' </summary>
    Public Function AggiornaScadenzeFattura(ByVal ChiaveFattura As Integer) As Boolean
        'instanza della classe di connessione
        Dim DBDataRead As New Odbc.OdbcConnection
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            ' apro la connessione di lettura
            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()
            'apre la connessione
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' Only the writing connection gets a transaction; reads on DBDataRead run outside it.
            DBDataTran = DBdata.BeginTransaction
            'esegue l'operazione ed in caso di errore effettua un rollback
            If Not AggiornaScadenzeFattura(DBdata, DBDataTran, DBDataRead, ChiaveFattura) Then
                Throw New Exception("er_AggiornaScadenzeFattura")
            End If
            ' Committing here makes the removal of the old installments and the insertion of the
            ' new ones visible together.
            DBDataTran.Commit()
            'chiude la connesione
            DBdata.Close()
            DBDataRead.Close()
            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                'chiude la connesione
                DBdata.Close()

            End If
            If DBDataRead.State <> ConnectionState.Closed Then
                'chiude la connesione
                DBDataRead.Close()

            End If
        End Try
    End Function
    ''' <summary>
    ''' For callers that already hold a transaction: the writes reuse it, a private read connection
    ''' is opened and closed here, and commit or rollback is left to the caller.
    ''' </summary>
    Public Function AggiornaScadenzeFattura(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveFattura As Integer) As Boolean
        Dim DBDataRead As New Odbc.OdbcConnection
        Try
            ' apro la connessione di lettura
            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()
            If Not AggiornaScadenzeFattura(DBdata, DBdataTran, DBDataRead, ChiaveFattura) Then
                Throw New Exception("er_AggiornaScadenzeFattura")
            End If
            'chiude la connessione
            DBDataRead.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBDataRead.State <> ConnectionState.Closed Then
                'chiude la connessione
                DBDataRead.Close()

            End If
        End Try
    End Function
    'procedura di aggiornamento scadenza. devo eliminare tutte le scadenze e inserire le nuove
    'NB: variante che accetta una connessione e una transazione gia' attive
    Public Function AggiornaScadenzeFattura(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBDataRead As Odbc.OdbcConnection, ByVal ChiaveFattura As Integer) As Boolean

        Try
            ' The header is read inside the write transaction, so it includes changes the caller
            ' has made to it but not yet committed.
            Dim TestataFattura As TestataFatturaVendita = RecuperaTestataFatturaVendita(DBdata, DBdataTran, ChiaveFattura)
            If TestataFattura.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaVendita")
            End If
            ' Existing installments are deleted before anything is computed; if a later step fails
            ' the method returns False, and the transaction owner must roll back to restore them.
            If Not EliminaScadenzeFattura(DBdata, DBdataTran, ChiaveFattura) Then
                Throw New Exception("er_EliminaScadenzeFattura_" & ChiaveFattura)
            End If

            'recupero la modalità di pagamento
            Dim FunzioniPagamento As New FunzioniModalitaPagamento(Login)
            ' The payment mode, the sales causale and the customer's financial parameters are all
            ' read through DBDataRead; a blank code in any of them is treated as "not found" and
            ' aborts.
            Dim ModalitaPagamento As FunzioniModalitaPagamento.ModalitaPagamento = FunzioniPagamento.RecuperaModalitaPagamento(DBDataRead, TestataFattura.ModalitaPagamento, False)
            If (ModalitaPagamento.Codice & "").Trim = "" Then
                Throw New Exception("er_ModalitaPagamento_" & TestataFattura.ModalitaPagamento)
            End If

            'recupero la causale
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim causale As FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBDataRead, TestataFattura.Causale)
            If (causale.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaCausaleVendita_" & TestataFattura.Causale)
            End If
            'recupero l'imtestatario
            Dim FunzElementi As New FunzioniElementi(Login)
            Dim Cliente As FunzioniElementi.ParametriFinanziari = FunzElementi.PrelevaAnagraficaParametriFinanziariDaElemento(DBDataRead, TestataFattura.IntestatarioOriginale)
            If (Cliente.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaParametriFinanziari" & TestataFattura.Causale)
            End If
            ' Start date for the schedule: the invoice date by default, the competence date when
            ' the payment mode computes from it, and DataDecorrenzaPag whenever that value is
            ' non-zero, because an If on a non-zero number is True.
            Dim PartoDa As Integer = TestataFattura.DataFattura
            If ModalitaPagamento.DataXCalcScad = FunzioniModalitaPagamento.DataXCalcScad.DataCompetenza Then
                PartoDa = TestataFattura.DataCompetenza
            End If
            If TestataFattura.DataDecorrenzaPag Then
                PartoDa = TestataFattura.DataDecorrenzaPag
            End If
            ' Installment sequence number, written to ORDINE and starting at 1.
            Dim Numero As Integer = 1
            'in caso di scadenza immediata inserisco la scadenza pari al tot fattura
            If causale.ScadenzaImmediata Then
                ' Example: Totale 1000, vaScontoPag 20, TotRitenuta 0 and TotaleImposte 220 give
                ' 1000 - 20 - 0 + 220 = 1200.
                Dim ImportoScadenza As Decimal = TestataFattura.Totale - TestataFattura.vaScontoPag - TestataFattura.TotRitenuta + TestataFattura.TotaleImposte
                Dim Segno As String = "+"
                ' For a credit note both the amount and SEGNO are negated, so the example above is
                ' stored as -1200 with Segno "-".
                If causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                    ImportoScadenza = ImportoScadenza * -1

                    Segno = "-"
                End If
                If InserisciScadenzaFattura(DBdata, DBdataTran, ChiaveFattura, ModalitaPagamento.Codice, ModalitaPagamento.TipologiaPagamento, ImportoScadenza, PartoDa, "rata+ivauniforme", Numero, "", Segno) <= 0 Then
                    Throw New Exception("er_InserisciScadenzaFattura")
                End If
            Else


                'calcolo le scadenze
                Dim Scadenze As ArrayList = FunzioniPagamento.CalcoloScadenze(DBDataRead, PartoDa, ModalitaPagamento, TestataFattura.Totale - TestataFattura.vaScontoPag - TestataFattura.TotRitenuta, TestataFattura.TotaleImposte, Cliente, 0, 0)
                ' When no installments come back, nothing is inserted and the method still returns
                ' True, which leaves the invoice with no installments after the delete above.
                If Not Scadenze Is Nothing AndAlso Scadenze.Count > 0 Then
                    Dim ImportoScadenza As Decimal = 0
                    Dim Segno As String = "+"
                    For Each item As FunzioniModalitaPagamento.Scadenza In Scadenze
                        ' Each installment's amount is its rate share plus its tax share; Segno is
                        ' reset on every pass, so the sign logic starts from "+" for each item.
                        ImportoScadenza = item.ValoreRata + item.ValoreIva
                        Segno = "+"
                        If causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                            ImportoScadenza = ImportoScadenza * -1
                            Segno = "-"
                        End If

                        If InserisciScadenzaFattura(DBdata, DBdataTran, ChiaveFattura, item.CodModPag, item.TipologiaPagamento, ImportoScadenza, item.DataScadenza, item.Descrizione, Numero, "", Segno) <= 0 Then
                            Throw New Exception("er_InserisciScadenzaFattura")
                        End If
                        ' Example: three returned items are stored with ORDINE 1, 2 and 3, in the
                        ' order CalcoloScadenze returned them.
                        Numero = Numero + 1

                    Next
                End If
            End If


            'exit function
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    '****************************************************************************************************
    '****************************************************************************************************
    'Funzione che elimina + tutte le scadenze di una ft di vendita
    'in input la chiave della fattura
    'in uscita un valore booleano
    '****************************************************************************************************
    Public Function EliminaScadenzeFattura(ByVal ChiaveFattura As Integer) As Boolean
        'instanza della classe di connessione
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            'apre la connessione
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBDataTran = DBdata.BeginTransaction

            'esegue l'operazione ed in caso di errore effettua un rollback
            If Not EliminaScadenzeFattura(DBdata, DBDataTran, ChiaveFattura) Then
                Throw New Exception("er_EliminaScadenzeFattura")
            End If
            DBDataTran.Commit()
            'chiude la connessione
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                'chiude la connessione
                DBdata.Close()

            End If
        End Try
    End Function
    ''' <summary>
    ''' Works on the caller's transaction and never commits, which lets AggiornaScadenzeFattura
    ''' delete and reinsert within one unit of work.
    ''' </summary>
    Public Function EliminaScadenzeFattura(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveFattura As Integer) As Boolean
        Try
            'elimino i record
            Dim sWhere As New Collections.Specialized.StringCollection
            sWhere.Add("CHIAVEFATTURA=" & ChiaveFattura)
            ' Zero deleted rows count as success, since an invoice may have no installments; only
            ' a negative result from DeleteRecord is treated as failure.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_fatven_scad", sWhere, True) < 0 Then
                Throw New Exception("er_delete_dt_fatturevendita_scad_chiavefat_" & ChiaveFattura)
            End If
            'esco senza errori
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    '****************************************************************************************************
    'Funzione che inserisce + assegna + restituisce una scadenza di una ft di vendita
    'in uscita la chiave della nuova scadenza, -1 in caso di errore
    '****************************************************************************************************
    Public Function InserisciScadenzaFattura(ByVal ChiaveFattura As Integer,
                                         ByVal CodModPag As String,
                                         ByVal TipoPagamento As String,
                                         ByVal Importo As Decimal,
                                         ByVal DataScadenza As Integer,
                                         ByVal TipoRata As String,
                                         ByVal ordine As Integer,
                                         ByVal Nota As String,
                                         ByVal Segno As String) As Integer
        'instanza della classe di connessione
        Dim DBdata As New Odbc.OdbcConnection
        ' Returns the new key on success and -1 on any failure, after rolling the insert back.
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            'apre la connessione
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            Dim Ris As Integer = InserisciScadenzaFattura(DBdata, DBdataTran, ChiaveFattura, CodModPag, TipoPagamento, Importo, DataScadenza, TipoRata, ordine, Nota, Segno)
            ' The inner overload returns -1 on error and 0 if the new key cannot be read back;
            ' both are treated as failure here.
            If Ris <= 0 Then
                Throw New Exception("er_InserisciScadenzaFattura")
            End If
            DBdataTran.Commit()
            'chiude la connessione
            DBdata.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                'chiude la connessione
                DBdata.Close()

            End If
        End Try

    End Function
    ''' <summary>
    ''' Inserts one installment on the caller's transaction and returns its key, or -1 on error.
    ''' TipoPagamento, TipoRata, Nota, Segno and CodModPag each pass through Utility.ValidateString
    ''' before being placed in quotes.
    ''' </summary>
    Public Function InserisciScadenzaFattura(ByRef DBdata As Odbc.OdbcConnection,
                                             ByRef DBdataTran As Odbc.OdbcTransaction,
                                         ByVal ChiaveFattura As Integer,
                                         ByVal CodModPag As String,
                                         ByVal TipoPagamento As String,
                                         ByVal Importo As Decimal,
                                         ByVal DataScadenza As Integer,
                                         ByVal TipoRata As String,
                                         ByVal ordine As Integer,
                                         ByVal Nota As String,
                                         ByVal Segno As String) As Integer
        Try


            'insert
            Dim Chiave As Integer = 0
            Dim StrSQL As String
            StrSQL = "INSERT INTO dt_fatven_scad(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            StrSQL = StrSQL & "CHIAVE,CHIAVEFATTURA,TIPOPAGAMENTO,IMPORTO,DATASCADENZA,TIPORATA,ORDINE,NOTA,SEGNO,CODMODPAG)"
            ' The four question marks bind, in order, to USERINUSE, PWUTENTE, PWPROGRAMMA and
            ' DITTA as added below; INUSE is set to 0, and PRGINUSE and STATO to empty strings.
            StrSQL = StrSQL & " VALUES(0,?,'',CURRENT_TIMESTAMP,?,?,?,'',"
            ' The new key is one past the table's current maximum. When the table is empty MAX
            ' returns NULL, NULL+1 is NULL, and COALESCE supplies 1. Example: with a highest key
            ' of 41 the new row gets 42.
            StrSQL = StrSQL & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_fatven_scad AS NEWK ),"
            StrSQL = StrSQL & ChiaveFattura & ","
            StrSQL = StrSQL & "'" & Utility.ValidateString((TipoPagamento & ""), TelnoVan.TelnoVan.MatchType.GenericoBloccoAlfanumerico) & "',"
            ' Rounded to six decimals, two more than the packaging quantities, and given a dot
            ' separator in the same way as the update above.
            StrSQL = StrSQL & Math.Round(Importo, 6).ToString.Replace(",", ".") & ","
            ' DataScadenza is an integer and is written into the SQL as a bare number.
            StrSQL = StrSQL & DataScadenza & ","
            StrSQL = StrSQL & "'" & Utility.ValidateString((TipoRata & ""), TelnoVan.TelnoVan.MatchType.GenericoBloccoAlfanumerico) & "',"
            StrSQL = StrSQL & ordine & ","
            StrSQL = StrSQL & "'" & Utility.ValidateString((Nota & ""), TelnoVan.TelnoVan.MatchType.GenericoBloccoAlfanumerico) & "',"
            StrSQL = StrSQL & "'" & Utility.ValidateString((Segno & ""), TelnoVan.TelnoVan.MatchType.GenericoBloccoAlfanumerico) & "',"
            StrSQL = StrSQL & "'" & Utility.ValidateString((CodModPag & ""), TelnoVan.TelnoVan.MatchType.GenericoBloccoAlfanumerico) & "')"


            Dim myCmd As New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
            ' Positional binding, so this order must match the placeholders. The session ID stored
            ' in USERINUSE is what lets the new key be found again below.
            myCmd.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
            myCmd.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            myCmd.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            myCmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            If myCmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_insert_dt_fatturevendita_scad")
            End If

            'ricavo il numero del nuovo record
            Chiave = 0
            ' The key is read back as the highest CHIAVE carrying this session's ID; the query
            ' runs in the same transaction, so it sees the row just inserted.
            StrSQL = "SELECT MAX(CHIAVE) FROM dt_fatven_scad WHERE USERINUSE = ?"
            myCmd = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
            myCmd.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
            Dim obj As Object = myCmd.ExecuteScalar
            ' If nothing is found Chiave stays 0, which the callers in this class treat as failure
            ' because they test for a result of 0 or less.
            If Not obj Is Nothing AndAlso obj IsNot DBNull.Value Then Chiave = Integer.Parse(obj)

            'exit function
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    '****************************************************************************************************
    'Funzione che elimina una scadenza di una ft di vendita
    'in input la chiave della scadenza
    'in uscita un valore booleano
    '****************************************************************************************************
    Public Function EliminaScadenzaFattura(ByVal ChiaveScadenza As Integer) As Boolean
        'instanza della classe di connessione
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            'apre la connessione
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            ' Delegates to the overload taking the connection and transaction; a False result is
            ' turned into an exception so the Catch block rolls the delete back.
            If Not EliminaScadenzaFattura(DBdata, DBdataTran, ChiaveScadenza) Then
                Throw New Exception("er_EliminaScadenzaFattura")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            'esco senza errori
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                'chiude la connessione
                DBdata.Close()

            End If
        End Try
    End Function




#End Region
End Class
