Imports System.Data.Odbc

Partial Public Class FunzioniRichieste

#Region "Richieste"

    ''' <summary>
    ''' Inserisce una nuova RICHIESTA partendo da una commessa 
    ''' </summary>
    ''' <param name="Prodotto">Codice del prodotto</param>
    ''' <param name="UnitaMisura">Unita di misura della richiesta</param>
    ''' <param name="Quantita">Quantita richiesta</param>
    ''' <param name="ChiaveDettaglioRigaCommessa">Chiave della riga del dettaglio della commessa da cui nasce la richiesta</param>
    ''' <param name="CodiceCommessa">Codice della commessa da cui nasce la richiesta</param>
    ''' <param name="Nota">Nota da associare alla Richiesta</param>
    Public Function InserisciRichiestaDaCommessa(ByVal Prodotto As String, ByVal UnitaMisura As String, ByVal Quantita As Double, ByVal ChiaveDettaglioRigaCommessa As Integer, ByVal CodiceCommessa As String, ByVal Nota As String) As Integer

        ' Owns its connection and transaction. The request and its note are committed together
        ' only when the inner overload returns a key above 0. Any exception rolls both back, is
        ' logged, and yields -1.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            Dim ChiaveRichiestaInserita As Integer = InserisciRichiestaDaCommessa(DBData, DBDataTran, Prodotto, UnitaMisura, Quantita, ChiaveDettaglioRigaCommessa, CodiceCommessa, Nota)
            If ChiaveRichiestaInserita <= 0 Then
                Throw New Exception("er_InserisciRichiestaDaCommessa")
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return ChiaveRichiestaInserita
        Catch ex As Exception
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, so in that case
            ' there is nothing to roll back.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' Needed for the exception path only; on success the connection was already closed
            ' before returning.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserisce una nuova RICHIESTA partendo da una commessa 
    ''' </summary>
    ''' <param name="DBData">Connessione al database</param>
    ''' <param name="DBDataTran">Transazione database nella quale si stà lavorando</param>
    ''' <param name="Prodotto">Codice del prodotto</param>
    ''' <param name="UnitaMisura">Unita di misura della richiesta</param>
    ''' <param name="Quantita">Quantita richiesta</param>
    ''' <param name="ChiaveDettaglioRigaCommessa">Chiave della riga del dettaglio della commessa da cui nasce la richiesta</param>
    ''' <param name="CodiceCommessa">Codice della commessa da cui nasce la richiesta</param>
    ''' <param name="Nota">Nota da associare alla Richiesta</param>
    Public Function InserisciRichiestaDaCommessa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                                 ByVal Prodotto As String, ByVal UnitaMisura As String, ByVal Quantita As Double _
                                                 , ByVal ChiaveDettaglioRigaCommessa As Integer, ByVal CodiceCommessa As String _
                                                 , Optional ByVal Nota As String = "" _
                                                 ) As Integer

        ' Works inside the caller's transaction and never commits or rolls back. A -1 can come
        ' back after the dt_rich row was already inserted, for example when the note fails. The
        ' caller must roll back whenever the result is below 1.
        Dim ChiaveRichiestaInserita As Integer
        ' Fills dt_rich as type 'C'. The commessa row key and code go to their own columns, the
        ' product is repeated as PRODOTTOINCOMMESSA, and the order fields are 0 or empty. All
        ' progress states start as 'N', there is no production line, and both creation and due
        ' date get today's date as a yyyyMMdd number.
        Try
            '--------------------------------------------------------------------------------
            'Inserimento della nuova richiesta scaturita dall'evasione della commessa ------ 
            '--------------------------------------------------------------------------------
            ChiaveRichiestaInserita = InserisciRichiesta_Dati(DBData, DBDataTran, Prodotto, UnitaMisura, Quantita _
                                                              , TipoRichiesta.PerCommessa, ChiaveDettaglioRigaCommessa _
                                                              , CodiceCommessa, Prodotto, 0, 0, String.Empty _
                                                              , AvanzamentoOrdine.NonIniziata, 0, 0 _
                                                              , FunzioniDDTFornitore.AvanzamentoDDTFornitore.NonIniziata, 0, Login.Utente _
                                                              , Date.Now.ToString("yyyyMMdd"), 0 _
                                                              , FunzioniFattureFornitore.AvanzamentoFatturaFornitore.NonIniziata, 0, "" _
                                                              , Integer.Parse(Date.Now.ToString("yyyyMMdd")) _
                                                              )
            If ChiaveRichiestaInserita <= 0 Then
                Throw New Exception("er_InserisciRichiesta_Dati")
            End If
            '-------------------------------------------
            'Aggiungi note alla richiesta
            '-------------------------------------------
            If Nota.Trim() <> "" Then
                ' This is only reached for note text that is not blank; whitespace-only notes add
                ' nothing. Nota must not be Nothing: the Trim in the If would throw on Nothing,
                ' and the method then returns -1 after the row was already inserted.
                If Not InserisciNotaRichiesta(DBData, DBDataTran, ChiaveRichiestaInserita, Nota) Then
                    Throw New Exception("er_InserisciNotaRichiesta")
                End If
            End If

            Return ChiaveRichiestaInserita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Inserisce una nuova RICHIESTA partendo da un ordine di vendita
    ''' </summary>
    ''' <param name="Prodotto">Codice del prodotto</param>
    ''' <param name="UnitaMisura">Unita di misura della richiesta</param>
    ''' <param name="Quantita">Quantita richiesta</param>
    ''' <param name="ChiaveOrdineVendita">Chiave della riga dell'ordine di vendita da cui nasce la richiesta</param>
    ''' <param name="ChiaveRigaOrdineVendita">Chiave della riga dell'ordine di vendita da cui nasce la richiesta</param>
    ''' <param name="ClienteVendita">Fornitore dell'ordine di vendita da cui nasce la richiesta</param>
    ''' <param name="Nota">Nota da associare alla richiesta</param>
    Public Function InserisciRichiestaDaVenditaMellalia(ByVal Prodotto As String, ByVal UnitaMisura As String _
                                                    , ByVal Quantita As Double _
                                                    , ByVal ChiaveOrdineVendita As Integer, ByVal ChiaveRigaOrdineVendita As Integer _
                                                    , ByVal ClienteVendita As String, ByVal Nota As String) As Integer

        ' Same pattern as the commessa wrapper: one transaction, commit only for a key above 0,
        ' rollback and -1 otherwise.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            Dim ChiaveRichiestaInserita As Integer = InserisciRichiestaDaVenditaMellalia(DBData, DBDataTran, Prodotto, UnitaMisura, Quantita, ChiaveOrdineVendita, ChiaveRigaOrdineVendita, ClienteVendita, Nota)
            If ChiaveRichiestaInserita <= 0 Then
                Throw New Exception("er_InserisciRichiestaDaVendita")
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return ChiaveRichiestaInserita
        Catch ex As Exception
            ' Nothing when the failure happened before the transaction began.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Inserisce una nuova RICHIESTA partendo da un ordine di vendita
    ''' </summary>
    ''' <param name="DBData">Connessione al database</param>
    ''' <param name="DBDataTran">Transazione database nella quale si stà lavorando</param>
    ''' <param name="Prodotto">Codice del prodotto</param>
    ''' <param name="UnitaMisura">Unita di misura della richiesta</param>
    ''' <param name="Quantita">Quantita richiesta</param>
    ''' <param name="ChiaveOrdineVendita">Chiave della riga dell'ordine di vendita da cui nasce la richiesta</param>
    ''' <param name="ChiaveRigaOrdineVendita">Chiave della riga dell'ordine di vendita da cui nasce la richiesta</param>
    ''' <param name="ClienteVendita">Fornitore dell'ordine di vendita da cui nasce la richiesta</param>
    ''' <param name="Nota">Nota da associare alla richiesta</param>
    Public Function InserisciRichiestaDaVenditaMellalia(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Prodotto As String, ByVal UnitaMisura As String _
                                                    , ByVal Quantita As Double _
                                                    , ByVal ChiaveOrdineVendita As Integer, ByVal ChiaveRigaOrdineVendita As Integer _
                                                    , ByVal ClienteVendita As String, ByVal Nota As String) As Integer

        ' Same transaction rule as the commessa overload. Type 'V': ChiaveOrdineVendita and
        ' ChiaveRigaOrdineVendita fill CHIAVEORDINE and CHIAVERIGAORDINE, and ClienteVendita goes
        ' to CODICEELEMENTO. There is no production line, and the due date is today as a yyyyMMdd
        ' number.
        Dim ChiaveRichiestaInserita As Integer
        Try

            '--------------------------------------------------------------------------------
            'Inserimento della nuova richiesta scaturita dall'evasione della vendita ------- 
            '--------------------------------------------------------------------------------
            ChiaveRichiestaInserita = InserisciRichiesta_Dati(DBData, DBDataTran, Prodotto, UnitaMisura, Quantita _
                                                              , TipoRichiesta.PerVendita, 0, String.Empty, Prodotto _
                                                              , ChiaveOrdineVendita, ChiaveRigaOrdineVendita _
                                                              , ClienteVendita _
                                                              , AvanzamentoOrdine.NonIniziata, 0, 0 _
                                                              , FunzioniDDTFornitore.AvanzamentoDDTFornitore.NonIniziata, 0, Login.Utente _
                                                              , Date.Now.ToString("yyyyMMdd"), 0 _
                                                              , FunzioniFattureFornitore.AvanzamentoFatturaFornitore.NonIniziata, 0, "" _
                                                              , Integer.Parse(Date.Now.ToString("yyyyMMdd")) _
                                                              )

            If ChiaveRichiestaInserita <= 0 Then
                Throw New Exception("er_InserisciRichiesta_Dati")
            End If

            '-------------------------------------------
            'Aggiungi note alla richiesta
            '-------------------------------------------
            If Nota.Trim() <> "" Then
                ' Nota must not be Nothing, because the Trim above throws on it. A failure here
                ' returns -1 with the request row already inserted.
                If Not InserisciNotaRichiesta(DBData, DBDataTran, ChiaveRichiestaInserita, Nota) Then
                    Throw New Exception("er_InserisciNotaRichiesta")
                End If
            End If

            Return ChiaveRichiestaInserita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Inserisce una nuova RICHIESTA partendo da un ordine di vendita
    ''' </summary>
    ''' <param name="DBData">Connessione al database</param>
    ''' <param name="DBDataTran">Transazione database nella quale si stà lavorando</param>
    ''' <param name="Prodotto">Codice del prodotto</param>
    ''' <param name="UnitaMisura">Unita di misura della richiesta</param>
    ''' <param name="Quantita">Quantita richiesta</param>
    ''' <param name="ChiaveOrdineVendita">Chiave della riga dell'ordine di vendita da cui nasce la richiesta</param>
    ''' <param name="ChiaveRigaOrdineVendita">Chiave della riga dell'ordine di vendita da cui nasce la richiesta</param>
    ''' <param name="ClienteVendita">Fornitore dell'ordine di vendita da cui nasce la richiesta</param>
    ''' <param name="Nota">Nota da associare alla richiesta</param>
    Public Function InserisciRichiestaPerOrdineVendita(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction _
                                                    , ByVal Prodotto As String, ByVal UnitaMisura As String _
                                                    , ByVal Quantita As Double _
                                                    , ByVal ChiaveOrdineVendita As Integer, ByVal ChiaveRigaOrdineVendita As Integer _
                                                    , ByVal ClienteVendita As String, ByVal Nota As String _
                                                    , ByVal LineaProduzione As String, ByVal DataEvasione As Integer) As Integer

        ' Same mapping as InserisciRichiestaDaVenditaMellalia, type 'V', except that the caller
        ' supplies the production line and the due date. The caller owns the transaction and must
        ' roll back on a result below 1.
        Dim ChiaveRichiestaInserita As Integer
        Try

            '--------------------------------------------------------------------------------
            'Inserimento della nuova richiesta scaturita dall'evasione della vendita ------- 
            '--------------------------------------------------------------------------------
            ChiaveRichiestaInserita = InserisciRichiesta_Dati(DBData, DBDataTran, Prodotto, UnitaMisura, Quantita _
                                                              , TipoRichiesta.PerVendita, 0, String.Empty, Prodotto _
                                                              , ChiaveOrdineVendita, ChiaveRigaOrdineVendita _
                                                              , ClienteVendita _
                                                              , AvanzamentoOrdine.NonIniziata, 0, 0 _
                                                              , FunzioniDDTFornitore.AvanzamentoDDTFornitore.NonIniziata, 0, Login.Utente _
                                                              , Date.Now.ToString("yyyyMMdd"), 0 _
                                                              , FunzioniFattureFornitore.AvanzamentoFatturaFornitore.NonIniziata, 0 _
                                                              , LineaProduzione, DataEvasione)

            If ChiaveRichiestaInserita <= 0 Then
                Throw New Exception("er_InserisciRichiesta_Dati")
            End If

            '-------------------------------------------
            'Aggiungi note alla richiesta
            '-------------------------------------------
            If Nota.Trim() <> "" Then
                If Not InserisciNotaRichiesta(DBData, DBDataTran, ChiaveRichiestaInserita, Nota) Then
                    Throw New Exception("er_InserisciNotaRichiesta")
                End If
            End If

            Return ChiaveRichiestaInserita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Inserisce una nuova RICHIESTA partendo da un ordine di produzione
    ''' </summary>
    ''' <param name="DBData">Connessione al database</param>
    ''' <param name="DBDataTran">Transazione database nella quale si stà lavorando</param>
    ''' <param name="Prodotto">Codice del prodotto</param>
    ''' <param name="UnitaMisura">Unita di misura della richiesta</param>
    ''' <param name="Quantita">Quantita richiesta</param>
    ''' <param name="ChiaveOrdineProduzione">Chiave dell'ordine di produzione</param>
    ''' <param name="Nota">Nota da associare alla richiesta</param>
    Public Function InserisciRichiestaPerOrdineProduzione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction _
                                                    , ByVal Prodotto As String, ByVal UnitaMisura As String _
                                                    , ByVal Quantita As Double, ByVal ChiaveOrdineProduzione As Integer _
                                                    , ByVal Nota As String, ByVal LineaProduzione As String _
                                                    , ByVal DataEvasione As Integer) As Integer

        ' Type 'P': ChiaveOrdineProduzione goes to CHIAVEORDINE, while the order row key is 0 and
        ' CODICEELEMENTO is empty. The caller owns the transaction and must roll back on a result
        ' below 1.
        Dim ChiaveRichiestaInserita As Integer
        Try

            '--------------------------------------------------------------------------------
            'Inserimento della nuova richiesta scaturita dall'evasione dell'ordine --------
            '--------------------------------------------------------------------------------
            ChiaveRichiestaInserita = InserisciRichiesta_Dati(DBData, DBDataTran, Prodotto, UnitaMisura, Quantita _
                                                              , TipoRichiesta.PerProduzione, 0, String.Empty, Prodotto _
                                                              , ChiaveOrdineProduzione, 0, String.Empty _
                                                              , AvanzamentoOrdine.NonIniziata, 0, 0 _
                                                              , FunzioniDDTFornitore.AvanzamentoDDTFornitore.NonIniziata, 0, Login.Utente _
                                                              , Date.Now.ToString("yyyyMMdd"), 0 _
                                                              , FunzioniFattureFornitore.AvanzamentoFatturaFornitore.NonIniziata, 0 _
                                                              , LineaProduzione, DataEvasione _
                                                              )

            If ChiaveRichiestaInserita <= 0 Then
                Throw New Exception("er_InserisciRichiesta_Dati")
            End If

            '-------------------------------------------
            'Aggiungi note alla richiesta
            '-------------------------------------------
            If Nota.Trim() <> "" Then
                If Not InserisciNotaRichiesta(DBData, DBDataTran, ChiaveRichiestaInserita, Nota) Then
                    Throw New Exception("er_InserisciNotaRichiesta")
                End If
            End If

            Return ChiaveRichiestaInserita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Inserisce una nuova RICHIESTA partendo da un ordine di conto lavoro
    ''' </summary>
    ''' <param name="DBData">Connessione al database</param>
    ''' <param name="DBDataTran">Transazione database nella quale si stà lavorando</param>
    ''' <param name="Prodotto">Codice del prodotto</param>
    ''' <param name="UnitaMisura">Unita di misura della richiesta</param>
    ''' <param name="Quantita">Quantita richiesta</param>
    ''' <param name="ChiaveOrdineContoLavoro">Chiave della riga dell'ordine di conto lavoro da cui nasce la richiesta</param>
    ''' <param name="ChiaveRigaOrdineContoLavoro">Chiave della riga dell'ordine di conto lavoro da cui nasce la richiesta</param>
    ''' <param name="Nota">Nota da associare alla richiesta</param>
    Public Function InserisciRichiestaPerOrdineContoLavoro(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Prodotto As String, ByVal UnitaMisura As String _
                                                    , ByVal Quantita As Double _
                                                    , ByVal ChiaveOrdineContoLavoro As Integer, ByVal ChiaveRigaOrdineContoLavoro As Integer _
                                                    , ByVal FornitoreContoLavoro As String, ByVal Nota As String _
                                                    , ByVal LineaProduzione As String, ByVal DataEvasione As Integer) As Integer

        ' Type 'T': the subcontracting order and row keys fill CHIAVEORDINE and CHIAVERIGAORDINE,
        ' and FornitoreContoLavoro goes to CODICEELEMENTO. The caller owns the transaction and
        ' must roll back on a result below 1.
        Dim ChiaveRichiestaInserita As Integer
        Try

            '--------------------------------------------------------------------------------
            'Inserimento della nuova richiesta scaturita dall'evasione della vendita ------- 
            '--------------------------------------------------------------------------------
            ChiaveRichiestaInserita = InserisciRichiesta_Dati(DBData, DBDataTran, Prodotto, UnitaMisura, Quantita _
                                                              , TipoRichiesta.PerContoLavoro, 0, String.Empty _
                                                              , Prodotto _
                                                              , ChiaveOrdineContoLavoro, ChiaveRigaOrdineContoLavoro _
                                                              , FornitoreContoLavoro _
                                                              , AvanzamentoOrdine.NonIniziata, 0, 0 _
                                                              , FunzioniDDTFornitore.AvanzamentoDDTFornitore.NonIniziata, 0, Login.Utente _
                                                              , Date.Now.ToString("yyyyMMdd"), 0 _
                                                              , FunzioniFattureFornitore.AvanzamentoFatturaFornitore.NonIniziata, 0 _
                                                              , LineaProduzione, DataEvasione)

            If ChiaveRichiestaInserita <= 0 Then
                Throw New Exception("er_InserisciRichiesta_Dati")
            End If

            '-------------------------------------------
            'Aggiungi note alla richiesta
            '-------------------------------------------
            If Nota.Trim() <> "" Then
                If Not InserisciNotaRichiesta(DBData, DBDataTran, ChiaveRichiestaInserita, Nota) Then
                    Throw New Exception("er_InserisciNotaRichiesta")
                End If
            End If

            Return ChiaveRichiestaInserita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Inserisce una nuova richiesta dei ricambi da generare su Produzione
    ''' </summary>
    ''' <param name="Prodotto">Prodotto</param>
    ''' <param name="UnitaMisura">Unita di misura</param>
    ''' <param name="Quantita">Quantita richiesta</param>
    ''' <param name="Nota">La nota che descrive la richiesta</param>
    ''' <param name="LineaProduzione"></param>
    ''' <param name="DataEvasione"></param>
    ''' <returns></returns>
    Public Function InserisciRichiesta(ByVal Prodotto As String, ByVal UnitaMisura As String, ByVal Quantita As Double, ByVal Nota As String, ByVal LineaProduzione As String, ByVal DataEvasione As Integer) As Integer

        ' One transaction around the insert and its note. The result is committed only for a key
        ' above 0; otherwise it is rolled back and -1 is returned.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            Dim ChiaveRichiestaInserita As Integer = InserisciRichiesta(DBData, DBDataTran, Prodotto, UnitaMisura, Quantita, Nota, LineaProduzione, DataEvasione)
            If ChiaveRichiestaInserita <= 0 Then
                Throw New Exception("er_InserisciRichiesta")
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return ChiaveRichiestaInserita
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Inserisce una nuova richiesta dei ricambi da generare su Produzione
    ''' </summary>
    ''' <param name="DBData">Connessione al database</param>
    ''' <param name="DBDataTran">Transazione database nella quale si stà lavorando</param>
    ''' <param name="Prodotto">Prodotto</param>
    ''' <param name="UnitaMisura">Unita di misura</param>
    ''' <param name="Quantita">Quantita richiesta</param>
    ''' <param name="Nota">La nota che descrive la richiesta</param>
    ''' <param name="LineaProduzione"></param>
    ''' <param name="DataEvasione"></param>
    Public Function InserisciRichiesta(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Prodotto As String, ByVal UnitaMisura As String, ByVal Quantita As Double, ByVal Nota As String, ByVal LineaProduzione As String, ByVal DataEvasione As Integer) As Integer

        ' Stored as type 'C' but with no commessa link: the commessa row key, commessa code,
        ' ProdottoInCommessa and order fields are 0 or empty. Production line and due date come
        ' from the caller. The caller must roll back on a result below 1.
        Dim ChiaveRichiestaInserita As Integer
        Try

            '--------------------------------------------------------------------------------
            'Inserimento della nuova richiesta scaturita dall'evasione della commessa ------ 
            '--------------------------------------------------------------------------------
            ChiaveRichiestaInserita = InserisciRichiesta_Dati(DBData, DBDataTran, Prodotto, UnitaMisura, Quantita, TipoRichiesta.PerCommessa, 0, String.Empty, String.Empty, 0, 0, String.Empty, AvanzamentoOrdine.NonIniziata, 0, 0, FunzioniDDTFornitore.AvanzamentoDDTFornitore.NonIniziata, 0, Login.Utente, Date.Now.ToString("yyyyMMdd"), 0, FunzioniFattureFornitore.AvanzamentoFatturaFornitore.NonIniziata, 0, LineaProduzione, DataEvasione)

            If ChiaveRichiestaInserita <= 0 Then
                Throw New Exception("er_InserisciRichiesta_Dati")
            End If

            '-------------------------------------------
            'Aggiungi note alla richiesta
            '-------------------------------------------
            If Nota.Trim() <> "" Then
                If Not InserisciNotaRichiesta(DBData, DBDataTran, ChiaveRichiestaInserita, Nota) Then
                    Throw New Exception("er_InserisciNotaRichiesta")
                End If
            End If

            Return ChiaveRichiestaInserita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Inserisce una nuova RICHIESTA partendo da un ordine di vendita
    ''' </summary>
    ''' <param name="Prodotto">Codice del prodotto</param>
    ''' <param name="UnitaMisura">Unita di misura della Richiesta</param>
    ''' <param name="Quantita">Quantita richiesta</param>
    ''' <param name="ChiaveDettaglioRigaCommessa">Chiave della riga del dettaglio della commessa da cui nasce la Richiesta </param>
    ''' <param name="CodiceCommessa">Codice della commessa da cui nasce la Richiesta </param>
    ''' <param name="ProdottoInCommessa">Codice del prodotto finito in commessa da cui ha origine il requerimento di acquisto</param>
    ''' <param name="ChiaveOrdine">Chiave dell'ordine di vendita da cui nasce la Richiesta </param>
    ''' <param name="ChiaveRigaOrdine">Chiave della riga dell'ordine di vendita da cui nasce la Richiesta </param>
    ''' <param name="CodiceElemento">Codice ordine di vendita</param>
    ''' <param name="AvanzamentoOrdine">Stato di avanzamento dell'ordine al momento della bollettazione. Determina se la riga ha saldo o meno.</param>
    ''' <param name="QuantitaInOrdine">Quantita in ordine quando viene emesso il DDT</param>
    ''' <param name="DataArrivoEffettivo">Data di arrivo effettivo della riga</param>
    ''' <param name="AvanzamentoBollettazione">Flag che identifica se la riga sull'ordine stato parzialmente o completamente bollettato</param>
    ''' <param name="QuantitaRicevuta">Quantita evasa ossia ricevuta dal DDT in arrivo</param>
    ''' <param name="UtenteCreazione">Utente di creazione della riga</param>
    ''' <param name="DataCreazione">Data di creazione della riga</param>
    ''' <param name="QuantitaInOrdineInTransito">Quantita in ordine totale non evasa al momento della creazione dalla mail ricevuta dal magazzino</param>
    ''' <param name="AvanzamentoFatturazione">Flag che identifica se la riga stata fatturata</param>
    ''' <param name="QuantitaEvasa">Quantità effetivamente evasa dell ordine</param>
    Private Function InserisciRichiesta_Dati(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Prodotto As String, ByVal UnitaMisura As String, ByVal Quantita As Double, ByVal TipoRichiesta As FunzioniRichieste.TipoRichiesta, ByVal ChiaveDettaglioRigaCommessa As Integer, ByVal CodiceCommessa As String, ByVal ProdottoInCommessa As String, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal CodiceElemento As String, ByVal AvanzamentoOrdine As AvanzamentoOrdine, ByVal QuantitaInOrdine As Double, ByVal DataArrivoEffettivo As Integer, ByVal AvanzamentoBollettazione As FunzioniDDTFornitore.AvanzamentoDDTFornitore, ByVal QuantitaRicevuta As Double, ByVal UtenteCreazione As String, ByVal DataCreazione As Integer, ByVal QuantitaInOrdineInTransito As Double, ByVal AvanzamentoFatturazione As FunzioniFattureFornitore.AvanzamentoFatturaFornitore, ByVal QuantitaEvasa As Double, ByVal LineaProduzione As String, ByVal DataEvasione As Integer) As Integer

        ' Returns the new key, 0 if the key cannot be read back, or -1 on any error. It never
        ' commits or rolls back; that is left to the caller's transaction. Callers pass
        ' DataCreazione as a yyyyMMdd string, which VB converts implicitly to Integer.
        Try

            Dim stmt As String = "INSERT INTO dt_rich (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,PRODOTTO,UM,QUANTITA,TIPORICHIESTA,CHIAVEDETTAGLIORIGACOMMESSA,CODICECOMMESSA,PRODOTTOINCOMMESSA,CHIAVEORDINE,CHIAVERIGAORDINE,CODICEELEMENTO,AVANZAMENTOORDINE,QUANTITAINORDINE,DATAARRIVOEFFETTIVO,AVANZAMENTOBOLLETTAZIONE,QUANTITARICEVUTA,UTENTECREAZIONE,DATACREAZIONE,QUANTITAINORDINEINTRANSITO,AVANZAMENTOFATTURAZIONE,QUANTITAEVASA,LINEAPRODUZIONE,DATAEVASIONE,ANNOEVASIONE,SETTIMANAEVASIONE)"
            stmt = stmt & " VALUES(0,?,'',"
            ' PWDATA comes from the database server clock. DATACREAZIONE, passed in by callers,
            ' comes from Date.Now on the client, so the two can differ.
            stmt = stmt & "CURRENT_TIMESTAMP,?,?,"
            stmt = stmt & "?,'',"
            ' The new key is the highest CHIAVE in dt_rich plus one, worked out by the database
            ' inside this same INSERT. On an empty table COALESCE makes it 1.
            stmt = stmt & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_rich AS NEWK),"
            stmt = stmt & "?,"
            stmt = stmt & "?,"
            stmt = stmt & "?,"
            ' Each Select Case here appends exactly one quoted code and its comma. A value with no
            ' matching case appends nothing, so VALUES comes up one column short and the INSERT
            ' fails with -1. Every TipoRichiesta value that can reach this method needs a case.
            Select Case TipoRichiesta
                Case FunzioniRichieste.TipoRichiesta.PerCommessa
                    stmt += "'C',"
                Case FunzioniRichieste.TipoRichiesta.PerVendita
                    stmt += "'V',"
                Case FunzioniRichieste.TipoRichiesta.PerProduzione
                    stmt += "'P',"
                Case FunzioniRichieste.TipoRichiesta.PerContoLavoro
                    stmt += "'T',"
            End Select
            stmt = stmt & "?,"
            stmt = stmt & "?,"
            stmt = stmt & "?,"
            stmt = stmt & "?,"
            stmt = stmt & "?,"
            stmt = stmt & "?,"
            ' AvanzamentoOrdine has four codes here. As above, a value outside these cases leaves
            ' VALUES short by one and the insert fails.
            Select Case AvanzamentoOrdine
                Case FunzioniRichieste.AvanzamentoOrdine.Completata
                    stmt += "'C',"
                Case FunzioniRichieste.AvanzamentoOrdine.Parziale
                    stmt += "'P',"
                Case FunzioniRichieste.AvanzamentoOrdine.NonIniziata
                    stmt += "'N',"
                Case FunzioniRichieste.AvanzamentoOrdine.RigheInTransito
                    stmt += "'T',"
            End Select
            stmt = stmt & "?,"
            stmt = stmt & "?,"
            ' Only Completata, Parziale and NonIniziata of AvanzamentoDDTFornitore produce a code.
            ' Any other value leaves VALUES short and makes the insert fail.
            Select Case AvanzamentoBollettazione
                Case FunzioniDDTFornitore.AvanzamentoDDTFornitore.Completata
                    stmt += "'C',"
                Case FunzioniDDTFornitore.AvanzamentoDDTFornitore.Parziale
                    stmt += "'P',"
                Case FunzioniDDTFornitore.AvanzamentoDDTFornitore.NonIniziata
                    stmt += "'N',"
            End Select
            stmt = stmt & "?,"
            stmt = stmt & "?,"
            stmt = stmt & "?,"
            stmt = stmt & "?,"
            ' Same rule for AvanzamentoFatturaFornitore: only the three listed values produce a
            ' code.
            Select Case AvanzamentoFatturazione
                Case FunzioniFattureFornitore.AvanzamentoFatturaFornitore.Completata
                    stmt += "'C',"
                Case FunzioniFattureFornitore.AvanzamentoFatturaFornitore.Parziale
                    stmt += "'P',"
                Case FunzioniFattureFornitore.AvanzamentoFatturaFornitore.NonIniziata
                    stmt += "'N',"
            End Select
            stmt = stmt & "?,"
            stmt = stmt & "?,"
            stmt = stmt & "?,"
            stmt = stmt & "?,"
            stmt = stmt & "?)"


            Dim cmd As New OdbcCommand(stmt, DBData, DBDataTran)
            ' ODBC binds "?" placeholders by position, not by name. These 24 values must stay in
            ' exactly the order of the "?" marks in the VALUES list. The four progress columns are
            ' written as literals and take no parameter, so adding or moving a column means
            ' checking both lists together.
            cmd.Parameters.AddWithValue("?", Login.SessionID)
            cmd.Parameters.AddWithValue("?", Login.Utente)
            cmd.Parameters.AddWithValue("?", Login.ApplicazioneDelTab)
            cmd.Parameters.AddWithValue("?", Login.Azienda)
            cmd.Parameters.AddWithValue("?", Prodotto)
            cmd.Parameters.AddWithValue("?", UnitaMisura)
            ' Quantities are stored rounded to four decimals, e.g. 2.71828 becomes 2.7183.
            ' Math.Round without a mode sends exact midpoints to the even digit.
            cmd.Parameters.AddWithValue("?", Math.Round(Quantita, 4))
            cmd.Parameters.AddWithValue("?", ChiaveDettaglioRigaCommessa)
            cmd.Parameters.AddWithValue("?", CodiceCommessa)
            cmd.Parameters.AddWithValue("?", ProdottoInCommessa)
            cmd.Parameters.AddWithValue("?", ChiaveOrdine)
            cmd.Parameters.AddWithValue("?", ChiaveRigaOrdine)
            cmd.Parameters.AddWithValue("?", CodiceElemento)
            cmd.Parameters.AddWithValue("?", Math.Round(QuantitaInOrdine, 4))
            cmd.Parameters.AddWithValue("?", DataArrivoEffettivo)
            cmd.Parameters.AddWithValue("?", Math.Round(QuantitaRicevuta, 4))
            ' A Nothing UtenteCreazione is stored as an empty string.
            cmd.Parameters.AddWithValue("?", If(UtenteCreazione Is Nothing, "", UtenteCreazione))
            cmd.Parameters.AddWithValue("?", DataCreazione)
            cmd.Parameters.AddWithValue("?", Math.Round(QuantitaInOrdineInTransito, 4))
            cmd.Parameters.AddWithValue("?", Math.Round(QuantitaEvasa, 4))
            cmd.Parameters.AddWithValue("?", LineaProduzione)
            cmd.Parameters.AddWithValue("?", DataEvasione)
            ' ANNOEVASIONE is the first four digits of DataEvasione, which is expected in yyyyMMdd
            ' form. A DataEvasione with fewer than four digits, such as 0, makes Substring throw,
            ' and the method then returns -1.
            cmd.Parameters.AddWithValue("?", Integer.Parse(DataEvasione.ToString.Substring(0, 4)))
            ' SETTIMANAEVASIONE is derived from the same DataEvasione, so the due date, its year
            ' and its week are always written together.
            cmd.Parameters.AddWithValue("?", Utility.WeekOfYear(DataEvasione))
            ' Exactly one row must be inserted; any other count is a failure.
            If cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciRichiesta_Dati")
            End If

            Dim ChiaveRichiestaNuova As Integer = 0
            ' The key just written is read back as the highest CHIAVE whose USERINUSE equals this
            ' session's SessionID. That is the value bound to USERINUSE as the first parameter of
            ' the INSERT above, so both statements must keep using the same value.
            stmt = "SELECT MAX(CHIAVE) FROM dt_rich WHERE USERINUSE = ?"
            cmd = New OdbcCommand(stmt, DBData, DBDataTran)
            cmd.Parameters.AddWithValue("?", Login.SessionID)
            Dim risultatoChiave As String
            ' Appending "" turns a Nothing or DBNull result into an empty string. When no row
            ' matches, the key stays 0, and every caller treats 0 as a failure because it only
            ' accepts keys above 0.
            risultatoChiave = cmd.ExecuteScalar() & ""
            If risultatoChiave <> "" Then
                ChiaveRichiestaNuova = Integer.Parse(risultatoChiave)
            End If

            Return ChiaveRichiestaNuova

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Modifica una richiesta
    ''' </summary>
    ''' <param name="Chiave">Chiave della richiesta</param>
    ''' <param name="UnitaMisura">Unita di misura della richiesta</param>
    ''' <param name="Quantita">Quantita richiesta</param>
    ''' <param name="Nota">La nota che descrive la richiesta</param>
    ''' <param name="LineaProduzione"></param>
    ''' <param name="DataEvasione"></param>
    Public Function ModificaRichiesta(ByVal Chiave As Integer, ByVal UnitaMisura As String, ByVal Quantita As Double, ByVal Nota As String, ByVal LineaProduzione As String, ByVal DataEvasione As Integer) As Boolean


        ' Update and note change are committed together only when the inner overload returns True;
        ' any failure rolls both back and returns False.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not ModificaRichiesta(DBData, DBDataTran, Chiave, UnitaMisura, Quantita, Nota, LineaProduzione, DataEvasione) Then
                Throw New Exception("er_ModificaRichiesta_" & Chiave)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Modifica una richiesta
    ''' </summary>
    ''' <param name="DBData">Connessione al database</param>
    ''' <param name="DBDataTran">Transazione database nella quale si stà lavorando</param>
    ''' <param name="Chiave">Chiave della richiesta</param>
    ''' <param name="UnitaMisura">Unita di misura della richiesta</param>
    ''' <param name="Quantita">Quantita richiesta</param>
    ''' <param name="Nota">La nota che descrive la richiesta</param>
    ''' <param name="LineaProduzione"></param>
    ''' <param name="DataEvasione"></param>
    ''' <returns></returns>
    Public Function ModificaRichiesta(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal UnitaMisura As String, ByVal Quantita As Double, Optional ByVal Nota As String = Nothing, Optional ByVal LineaProduzione As String = "", Optional ByVal DataEvasione As Integer = 0) As Boolean

        Try

            ' The existing request is loaded first, so a missing key fails before anything is
            ' written and the key of its first note is known. A Chiave of 0 or below in the result
            ' counts as not found.
            Dim RichiestaEsistente As FunzioniRichieste.Richiesta = RecuperaRichiesta(DBData, DBDataTran, Chiave, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If RichiestaEsistente.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRichiesta")
            End If

            ' Only unit, quantity, production line and due date, with its year and week, change
            ' here. Product, type, order links and progress states stay as they are.
            Dim stmt As String = "UPDATE dt_rich"
            stmt &= " SET PWDATA=CURRENT_TIMESTAMP,"
            stmt &= " PWUTENTE=?,"
            stmt &= " PWPROGRAMMA=?,"
            stmt &= " UM=?,"
            stmt &= " QUANTITA=?,"
            stmt &= " LINEAPRODUZIONE=?,"
            stmt &= " DATAEVASIONE =?,"
            stmt &= " ANNOEVASIONE = ?,"
            stmt &= " SETTIMANAEVASIONE = ?"
            stmt &= " WHERE CHIAVE=?"

            Dim cmd As New OdbcCommand(stmt, DBData, DBDataTran)
            cmd.Parameters.AddWithValue("?", Login.Utente)
            cmd.Parameters.AddWithValue("?", Login.ApplicazioneDelTab)
            cmd.Parameters.AddWithValue("?", UnitaMisura)
            cmd.Parameters.AddWithValue("?", Math.Round(Quantita, 4))
            cmd.Parameters.AddWithValue("?", LineaProduzione)
            cmd.Parameters.AddWithValue("?", DataEvasione)
            ' Same year rule as on insert: a DataEvasione with fewer than four digits throws, and
            ' the method returns False.
            cmd.Parameters.AddWithValue("?", Integer.Parse(DataEvasione.ToString.Substring(0, 4)))
            cmd.Parameters.AddWithValue("?", Utility.WeekOfYear(DataEvasione))
            cmd.Parameters.AddWithValue("?", Chiave)
            ' Exactly one row must match CHIAVE; 0 or more than one is a failure.
            If cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaRigaDDTTrasporto")
            End If

            ' A non-blank Nota rewrites the first note. A Nothing or blank Nota deletes the first
            ' note if one exists. Notes after the first are never touched here.
            If (Nota Is Nothing) = False AndAlso Nota.Trim <> "" Then
                If RichiestaEsistente.ListaNote.Count > 0 Then
                    If Not ModificaNotaRichiesta(DBData, DBDataTran, CInt(RichiestaEsistente.ListaNote(0).Chiave), Nota) Then
                        Throw New Exception("er_ModificaNotaRichiesta")
                    End If
                Else
                    If Not InserisciNotaRichiesta(DBData, DBDataTran, Chiave, Nota) Then
                        Throw New Exception("er_InserisciNotaRigaDDT")
                    End If
                End If
            Else
                If RichiestaEsistente.ListaNote.Count > 0 Then
                    If Not EliminaNotaRichiesta(DBData, DBDataTran, CInt(RichiestaEsistente.ListaNote(0).Chiave)) Then
                        Throw New Exception("er_EliminaNotaRigaDDT")
                    End If
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Elimina una richiesta
    ''' </summary>
    ''' <param name="Chiave">Chiave della richiesta</param>
    Public Function EliminaRichiesta(ByVal Chiave As Integer, Optional ByVal AggiornaQtaCommesse As Boolean = True) As Boolean

        ' The links and the request row are deleted in one transaction. A failure at any step
        ' rolls back everything already removed and returns False.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not EliminaRichiesta(DBData, DBDataTran, Chiave, AggiornaQtaCommesse) Then
                Throw New Exception("er_EliminaRichiesta_" & Chiave)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Elimina una richiesta
    ''' </summary>
    ''' <param name="DBData">Connessione al database</param>
    ''' <param name="DBDataTran">Transazione database nella quale si stà lavorando</param>
    ''' <param name="Chiave">Chiave della richiesta</param>
    Public Function EliminaRichiesta(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, Optional ByVal AggiornaQtaCommesse As Boolean = True) As Boolean

        Try
            ' Every order link of the request is removed before the request row. The first link
            ' that fails stops the loop before dt_rich is touched. AggiornaQtaCommesse is passed
            ' unchanged to each link removal.
            Dim RichiesteCollegate As ArrayList = RecuperaRichiestaRigaOrdineLegameDaChiaveRichiesta(DBData, DBDataTran, Chiave)

            For Each record As RichiestaRigaOrdineLegame In RichiesteCollegate
                If Not EliminaRichiestaRigaOrdineLegame(DBData, DBDataTran, record.ChiaveRichiesta, record.ChiaveRigaOrdine, record.ChiaveOrdine, record.TipoOrdine, record.Competenza, AggiornaQtaCommesse) Then
                    Throw New Exception("er_EliminaRichiestaRigaOrdineLegame")
                End If
            Next

            Dim Filtro As System.Collections.Specialized.StringCollection = New System.Collections.Specialized.StringCollection
            ' Chiave is an Integer, so the filter text holds only digits and an optional minus
            ' sign.
            Filtro.Add("CHIAVE=" & Chiave)

            ' Exactly one dt_rich row must be deleted. An unknown key gives 0 and counts as a
            ' failure, even after its links, if any, were removed; the caller's rollback then
            ' restores them.
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_rich", Filtro, True) <> 1 Then
                Throw New Exception("er_DeleteRecord")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

End Class
