' Handles changes to the packaging components attached to production orders: modifying a
' component, deleting components one at a time, by order or by packaging group, updating the used
' quantity, settling and reopening. Most operations come in pairs or triples of overloads: one
' opens its own connection and transaction and commits or rolls back, one joins a caller's
' transaction and loads the component by key, and one works on an already loaded ImballoOrdine
' object. Each step returns False after logging the exception, and every caller turns that False
' into a thrown exception, so one failure anywhere rolls back the whole outer transaction. Stock
' commitments kept through FunzioniMagazzino are adjusted in the same transaction as the
' dt_ordprz_imb rows, so row data and commitments change together or not at all.
Imports System.Data.Odbc

Partial Public Class FunzioniOrdiniProduzione

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Modifica un componente assegnato dell'imballo dell'ordine, aggiornando eventuali dati collegati; se il componente è collegato ad un gruppo imballi, gli scarichi automatici in cascata vengono applicati solo ad un componente
    ''' </summary>
    ''' <param name="DBdata">OdbcConnection al database</param>
    ''' <param name="DBdataTran">Transazione al database</param>
    ''' <param name="ChiaveComponenteImballo">Chiave del componente imballo dell'ordine</param>
    ''' <param name="Magazzino">Codice del magazzino in cui scorta il componente imballo</param>
    ''' <param name="QuantitaImballi">Quantità di imballi da caricare</param>
    ''' <param name="ScaricoComponente">Modalità di scarico</param>
    ''' <param name="TipoComponente">Tipo componente</param>
    ''' <param name="MultiploArrotondamento">Imposta multiplo di arrotondamento</param>
    ''' -----------------------------------------------------------------------------
    Public Function ModificaComponenteImballoOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveComponenteImballo As Integer, ByVal Magazzino As String, ByVal QuantitaImballi As Decimal, ByVal ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi, ByVal TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi, ByVal MultiploArrotondamento As Decimal) As Boolean
        Try
            ' The component must be found. The test is on ChiaveImballo, the packaging it belongs
            ' to, rather than on its own Chiave.
            Dim ComponenteImbOrigine As ImballoOrdine = RecuperaComponenteImballoOrdine(DBdata, DBdataTran, ChiaveComponenteImballo)
            If ComponenteImbOrigine.ChiaveImballo <= 0 Then Throw New Exception("er_RecuperaComponenteImballoOrdine")
            ' Starts at one but is always overwritten by one of the two branches below before it
            ' is used.
            Dim CapacitaImballo As Decimal = Decimal.One
            ' A component that has both a component code and a packaging group code belongs to a
            ' group. Its capacity comes from the group row of the same packaging rather than from
            ' the production order line.
            If If(ComponenteImbOrigine.CodiceComponente, "").Trim <> "" AndAlso _
               If(ComponenteImbOrigine.CodiceGruppoImballi, "").Trim <> "" Then
                Dim ComponenteImbGruppoImb As New ImballoOrdine
                ' Searches the components of the same packaging (ChiaveImballo) for the first one
                ' with an empty component code, which the code treats as the group row. The fresh
                ' instance above serves as the not-found marker.
                For Each KImballo As ImballoOrdine In RecuperaListaComponentiImballoOrdine(DBdata, DBdataTran, ComponenteImbOrigine.ChiaveImballo)
                    If ComponenteImbGruppoImb.Chiave <= 0 AndAlso _
                       If(KImballo.CodiceComponente, "").Trim = "" Then
                        ComponenteImbGruppoImb = KImballo
                        Exit For
                    End If
                Next
                ' Chiave <= 0 after the loop means no component without a code was found.
                If ComponenteImbGruppoImb.Chiave <= 0 Then Throw New Exception("er_ComponenteGruppoImb")
                ' For example, a group row with QuantitaAssegnata 120 and QuantitaImballi 50 gives
                ' 2.4. A QuantitaImballi of zero makes the Decimal division throw, which is logged
                ' and makes the function return False.
                CapacitaImballo = ComponenteImbGruppoImb.QuantitaAssegnata / QuantitaImballi
            Else
                ' Without a group, the capacity is the order line quantity per package. For
                ' example, Quantita 250 with QuantitaImballi 100 gives 2.5.
                Dim Riga As OrdineProduzione = RecuperaRigaOrdineProduzione(DBdata, DBdataTran, ComponenteImbOrigine.ChiaveOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                If Riga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione_" & ComponenteImbOrigine.ChiaveOrdine)
                CapacitaImballo = Riga.Quantita / QuantitaImballi
            End If
            ' Capacity is rounded to a whole number. A positive multiple rounds halves away from
            ' zero, otherwise to the nearest even: 2.5 becomes 3 in the first case and 2 in the
            ' second, while 3.5 becomes 4 either way.
            If MultiploArrotondamento > 0 Then
                CapacitaImballo = Math.Round(CapacitaImballo, 0, MidpointRounding.AwayFromZero)
            Else
                CapacitaImballo = Math.Round(CapacitaImballo, 0, MidpointRounding.ToEven)
            End If
            ' ComponenteImbOrigine still holds the values read before any update. The overload
            ' below needs them to reverse the old stock commitment.
            If Not ModificaComponenteImballoOrdine(DBdata, DBdataTran, ComponenteImbOrigine, Magazzino, QuantitaImballi, CapacitaImballo, ScaricoComponente, TipoComponente, MultiploArrotondamento) Then Throw New Exception("er_ModificaComponenteImballoOrdine")
            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rewrites the row and then moves the stock commitment from the old mode, quantity and
    ''' warehouse to the new ones. ComponenteImbOrigine must be the state loaded before this call,
    ''' because the reversal uses its Magazzino, QuantitaImballi and ScaricoComponente. Passing an
    ''' object reloaded after the update would reverse the new values instead of the old ones.
    ''' </summary>
    Private Function ModificaComponenteImballoOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ComponenteImbOrigine As ImballoOrdine, ByVal Magazzino As String, ByVal QuantitaImballi As Decimal, ByVal CapacitaImballo As Decimal, ByVal ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi, ByVal TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi, ByVal MultiploArrotondamento As Decimal) As Boolean
        Try
            ' The row is updated first. If this fails, no stock movement is attempted, and the
            ' caller's transaction undoes nothing else.
            If Not ModificaComponenteImballoOrdine_Dati(DBdata, DBdataTran, ComponenteImbOrigine.Chiave, Magazzino, QuantitaImballi, CapacitaImballo, ScaricoComponente, TipoComponente, MultiploArrotondamento) Then Throw New Exception("er_ModificaComponenteImballoOrdine_Dati")
            If If(ComponenteImbOrigine.CodiceComponente, "").Trim <> "" Then
                Dim MngMag As New FunzioniMagazzino(Login)
                ' Reverses the previous commitment, but only for components with a code. A
                ' Versamento component had reserved its old quantity as committed for production
                ' in the old warehouse. A Spedizione component is reversed here only when it is
                ' switching to Versamento. A Spedizione component that stays Spedizione keeps its
                ' customer order commitment untouched.
                If ComponenteImbOrigine.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento Then
                    If Not MngMag.AggiornaGiacenzaProdotto(DBdata, DBdataTran, ComponenteImbOrigine.Magazzino, ComponenteImbOrigine.CodiceComponente, Decimal.Negate(ComponenteImbOrigine.QuantitaImballi), FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerProduzione, False, 0) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                ElseIf ComponenteImbOrigine.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Spedizione AndAlso _
                       ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento Then
                    ' Spedizione to Versamento: the old quantity leaves the customer-order
                    ' commitment, and the block below then books it as committed for production.
                    If Not MngMag.AggiornaGiacenzaProdotto(DBdata, DBdataTran, ComponenteImbOrigine.Magazzino, ComponenteImbOrigine.CodiceComponente, Decimal.Negate(ComponenteImbOrigine.QuantitaImballi), FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerOrdineCliente, False, 0) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If

                ' Books the new commitment in the possibly new warehouse. For example, an old
                ' Versamento of 10 in warehouse A changed to Versamento 12 in warehouse B gives
                ' −10 on A and +12 on B. Changing from Versamento to NonGestito only releases the
                ' 10.
                If ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento Then
                    If Not MngMag.AggiornaGiacenzaProdotto(DBdata, DBdataTran, Magazzino, ComponenteImbOrigine.CodiceComponente, QuantitaImballi, FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerProduzione, False, 0) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If
            End If
            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds one UPDATE on dt_ordprz_imb by key, setting the audit fields, the warehouse, the
    ''' three quantities and the two enum codes. It succeeds only when exactly one row changes.
    ''' </summary>
    Private Function ModificaComponenteImballoOrdine_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveComponenteImballo As Integer, ByVal Magazzino As String, ByVal QuantitaImballi As Decimal, ByVal CapacitaImballo As Decimal, ByVal ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi, ByVal TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi, ByVal MultiploArrotondamento As Decimal) As Boolean
        Try
            Dim SQLStringa As String = "UPDATE dt_ordprz_imb"
            SQLStringa &= " SET PWDATA=CURRENT_TIMESTAMP,"
            ' OdbcCommand binds parameters by position, not by name. The AddWithValue calls below
            ' must stay in the same order as the ? placeholders: user first, then program.
            SQLStringa &= " PWUTENTE=?,"
            SQLStringa &= " PWPROGRAMMA=?,"
            SQLStringa &= " MAGAZZINO='" & Utility.ValidateString(Magazzino, TelnoVan.TelnoVan.MatchType.BoundValue) & "',"
            ' Numbers are written as SQL literals at four decimals. ToString follows the current
            ' culture, so a comma decimal separator is turned into a dot. For example, 12,5
            ' becomes 12.5.
            SQLStringa &= " QUANTITAIMBALLI=" & Math.Round(QuantitaImballi, 4).ToString.Replace(",", ".") & ","
            SQLStringa &= " CAPACITAIMBALLO=" & Math.Round(CapacitaImballo, 4).ToString.Replace(",", ".") & ","
            SQLStringa &= " MULTIPLOARROTONDAMENTO=" & Math.Round(MultiploArrotondamento, 4).ToString.Replace(",", ".") & ","
            ' Each handled download mode is stored as one letter: N, V or S. The fragment ends
            ' with a comma because TIPOCOMPONENTE follows.
            Select Case ScaricoComponente
                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito
                    SQLStringa &= " SCARICOCOMPONENTE='N',"
                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento
                    SQLStringa &= " SCARICOCOMPONENTE='V',"
                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Spedizione
                    SQLStringa &= " SCARICOCOMPONENTE='S',"
            End Select
            ' The type is stored as N, E or I. This is the last SET item, so it has no trailing
            ' comma before WHERE.
            Select Case TipoComponente
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito
                    SQLStringa &= " TIPOCOMPONENTE='N'"
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno
                    SQLStringa &= " TIPOCOMPONENTE='E'"
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.Interno
                    SQLStringa &= " TIPOCOMPONENTE='I'"
            End Select
            SQLStringa &= " WHERE CHIAVE=" & ChiaveComponenteImballo
            Dim MyCommand As New OdbcCommand(SQLStringa, DBdata, DBdataTran)
            ' Null user or application names are stored as empty strings rather than passed as
            ' Nothing.
            MyCommand.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            MyCommand.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Zero rows means the key no longer exists; more than one would mean the key isn't
            ' unique. Both are treated as failure.
            If MyCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaRigaOrdineVendita")
            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Elimina le righe imballo di un ordine
    ''' </summary>
    ''' <param name="KOrdine">Chiave dell'ordine produzione</param>
    ''' -----------------------------------------------------------------------------
    Public Function EliminaImballiDaKOrdine(ByVal KOrdine As Integer) As Boolean
        ' Owns its connection and transaction: opens, begins, delegates, commits. On any failure
        ' it rolls back. The connection is closed explicitly on success, and the Finally block
        ' closes it only if it is still open.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not EliminaImballiDaKOrdine(DBdata, DBdataTran, KOrdine) Then Throw New Exception("er_EliminaImballiDaKOrdine_" & KOrdine)
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, so Rollback is
            ' attempted only once a transaction exists.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Joins the caller's transaction and deletes every packaging row of the order, stopping at the
    ''' first failure so the caller can roll back everything.
    ''' </summary>
    Public Function EliminaImballiDaKOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KOrdine As Integer) As Boolean
        Try
            Dim ListaImballiDaEliminare As Collections.ArrayList = RecuperaImballiOrdine(DBdata, DBdataTran, KOrdine, "")
            ' A Nothing or empty list counts as success: there is nothing to delete.
            If ListaImballiDaEliminare IsNot Nothing AndAlso ListaImballiDaEliminare.Count > 0 Then
                ' Uses the object overload directly, so each row is not read again. Its commitment
                ' release relies on the values returned by RecuperaImballiOrdine.
                For Each ImballoOrdine As ImballoOrdine In ListaImballiDaEliminare
                    If Not EliminaComponenteImballoOrdine(DBdata, DBdataTran, ImballoOrdine) Then Throw New Exception("er_EliminaComponenteImballoOrdine_" & ImballoOrdine.Chiave)
                Next
            End If
            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Ricalcola gli impegni di magazzino dei singoli componenti dell'imballo dell'ordine
    ''' </summary>
    ''' <param name="DBdata">OdbcConnection al database</param>
    ''' <param name="DBdataTran">Transazione al database</param>
    ''' -----------------------------------------------------------------------------
    Public Function RicalcolaImpegniImballoOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KOrdine As Integer) As Boolean
        Try
            Dim ListaImballiOrdine As Collections.ArrayList = RecuperaImballiOrdine(DBdata, DBdataTran, KOrdine, "")
            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Elimina un gruppo imballi dell'ordine
    ''' </summary>
    ''' <param name="ChiaveGruppoImballi">Chiave del gruppo imballi</param>
    ''' -----------------------------------------------------------------------------
    Public Function EliminaGruppoImballiOrdine(ByVal ChiaveGruppoImballi As Integer) As Boolean
        ' Same connection and transaction ownership as the other parameterless wrappers: commit on
        ' success, rollback and False on failure.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not EliminaGruppoImballiOrdine(DBdata, DBdataTran, ChiaveGruppoImballi) Then Throw New Exception("er_EliminaGruppoImballiOrdine")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Elimina un gruppo imballi dell'ordine ed i suoi componenti dall'ordine produzione
    ''' </summary>
    ''' <param name="DBdata">OdbcConnection al database</param>
    ''' <param name="DBdataTran">Transazione al database</param>
    ''' <param name="ChiaveGruppoImballi">Chiave del gruppo imballi</param>
    ''' -----------------------------------------------------------------------------
    Public Function EliminaGruppoImballiOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveGruppoImballi As Integer) As Boolean
        Try
            'Eliminazione componenti del gruppo imballi dell'ordine
            Dim ListaComponentiGruppoImballiOrdine As Collections.ArrayList = RecuperaListaComponentiImballoOrdine(DBdata, DBdataTran, ChiaveGruppoImballi)
            ' There is no Nothing check here, unlike EliminaImballiDaKOrdine. A Nothing list makes
            ' For Each throw, which is caught, so the function returns False. Each component is
            ' deleted by key, which reloads it inside the transaction before deleting.
            For Each ImballoOrdine As ImballoOrdine In ListaComponentiGruppoImballiOrdine
                If Not EliminaComponenteImballoOrdine(DBdata, DBdataTran, ImballoOrdine.Chiave) Then Throw New Exception("er_EliminaComponenteImballoOrdine")
            Next

            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Elimina un componente imballo dall'ordine.
    ''' </summary>
    ''' <param name="ChiaveComponenteImballo">Chiave componente imballo dell'ordine</param>
    ''' -----------------------------------------------------------------------------
    Public Function EliminaComponenteImballoOrdine(ByVal ChiaveComponenteImballo As Integer) As Boolean
        ' Wrapper that owns the transaction, so a single component deletion and its stock release
        ' are committed together.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not EliminaComponenteImballoOrdine(DBdata, DBdataTran, ChiaveComponenteImballo) Then Throw New Exception("er_EliminaComponenteImballoOrdine")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Elimina un componente imballo dall'ordine
    ''' </summary>
    ''' <param name="DBdata">OdbcConnection al database</param>
    ''' <param name="DBdataTran">Transazione al database</param>
    ''' <param name="ChiaveComponenteImballo">Chiave componente imballo dell'ordine</param>
    ''' -----------------------------------------------------------------------------
    Public Function EliminaComponenteImballoOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveComponenteImballo As Integer) As Boolean
        Try
            Dim ComponenteImbOrigine As ImballoOrdine = RecuperaComponenteImballoOrdine(DBdata, DBdataTran, ChiaveComponenteImballo)
            ' As in the modify path, existence is checked through ChiaveImballo, not the
            ' component's own Chiave.
            If ComponenteImbOrigine.ChiaveImballo <= 0 Then Throw New Exception("er_RecuperaComponenteImballoOrdine")

            If Not EliminaComponenteImballoOrdine(DBdata, DBdataTran, ComponenteImbOrigine) Then Throw New Exception("er_EliminaComponenteImballoOrdine_" & ChiaveComponenteImballo)
            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the row first and then releases its commitment. If the delete does not remove
    ''' exactly one row, no stock is touched.
    ''' </summary>
    Public Function EliminaComponenteImballoOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ComponenteImbOrigine As ImballoOrdine) As Boolean
        Try
            'Eliminazione record
            Dim PkTable As Collections.Specialized.StringCollection = New Collections.Specialized.StringCollection
            PkTable.Add("CHIAVE=" & ComponenteImbOrigine.Chiave)
            ' DeleteRecord must report exactly one deleted row; any other count aborts with an
            ' exception.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordprz_imb", PkTable, True) <> 1 Then Throw New Exception("er_EliminaComponenteImballoOrdine")

            ' Only components with a code in Versamento mode had reserved production stock, so
            ' only those give back their full QuantitaImballi. Spedizione and NonGestito rows are
            ' deleted without any stock movement.
            If If(ComponenteImbOrigine.CodiceComponente, "").Trim <> "" Then
                If ComponenteImbOrigine.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento Then
                    Dim MngMag As New FunzioniMagazzino(Login)
                    If Not MngMag.AggiornaGiacenzaProdotto(DBdata, DBdataTran, ComponenteImbOrigine.Magazzino, _
                                                           ComponenteImbOrigine.CodiceComponente, _
                                                           Decimal.Negate(ComponenteImbOrigine.QuantitaImballi), _
                                                           FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerProduzione, False, 0) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If
            End If
            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Aggiorna la quantità utilizzata di un componente di un imballo dell'ordine
    ''' </summary>
    ''' <param name="ChiaveComponenteImballo">Chiave del componente dell'imballo dell'ordine </param>
    ''' -----------------------------------------------------------------------------
    Public Function AggiornaQuantitaUtilizzataComponenteImballoOrdine(ByVal ChiaveComponenteImballo As Integer, ByVal QuantitaDaSommare As Decimal) As Boolean
        ' Opens its own transaction around the key-based overload, so the read and the update of
        ' the used quantity happen together.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not AggiornaQuantitaUtilizzataComponenteImballoOrdine(DBdata, DBdataTran, ChiaveComponenteImballo, QuantitaDaSommare) Then Throw New Exception("er_AggiornaQuantitaUtilizzataComponenteImballoOrdine")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function AggiornaQuantitaUtilizzataComponenteImballoOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveComponenteImballo As Integer, ByVal QuantitaDaSommare As Decimal) As Boolean
        Try
            Dim ComponenteImbOrigine As ImballoOrdine = RecuperaComponenteImballoOrdine(DBdata, DBdataTran, ChiaveComponenteImballo)
            ' Unlike the delete and modify paths, this checks the component's own Chiave.
            If ComponenteImbOrigine.Chiave <= 0 Then Throw New Exception("er_RecuperaComponenteImballoOrdine")

            If Not AggiornaQuantitaUtilizzataComponenteImballoOrdine(DBdata, DBdataTran, ComponenteImbOrigine, QuantitaDaSommare) Then Throw New Exception("er_AggiornaQuantitaUtilizzataComponenteImballoOrdine_" & ChiaveComponenteImballo)

            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The new total is derived from QuantitaUtilizzata as held in the passed object, not re-read
    ''' from the database. The object must be current, or an earlier increment in the same
    ''' transaction would be lost.
    ''' </summary>
    Public Function AggiornaQuantitaUtilizzataComponenteImballoOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ComponenteImbOrigine As ImballoOrdine, ByVal QuantitaDaSommare As Decimal) As Boolean
        Try
            ' QuantitaDaSommare may be negative to take back usage. The total is clamped at zero:
            ' with 5 used and −8 added, the result is −3, which is stored as 0.
            Dim QTotUtilizzata As Decimal = ComponenteImbOrigine.QuantitaUtilizzata + QuantitaDaSommare
            If QTotUtilizzata < 0 Then QTotUtilizzata = 0
            Dim SQLString As String = "UPDATE dt_ordprz_imb"
            SQLString &= " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLString &= " PWUTENTE=?,"
            SQLString &= " PWPROGRAMMA=?,"
            ' The total is written as an absolute value, not as QUANTITAUTILIZZATA + delta in SQL,
            ' so the database value is replaced by the value computed here.
            SQLString &= " QUANTITAUTILIZZATA=" & Math.Round(QTotUtilizzata, 4).ToString.Replace(",", ".")
            SQLString &= " WHERE CHIAVE=" & ComponenteImbOrigine.Chiave
            Dim MyCommand As OdbcCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            MyCommand.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            MyCommand.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Exactly one row must change. Zero rows, because the component has vanished since it
            ' was loaded, counts as failure.
            If MyCommand.ExecuteNonQuery() <> 1 Then Throw New Exception("er_AggiornaQuantitaUtilizzataComponenteImballoOrdine")
            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Salda un componente di un imballo di un ordine
    ''' </summary>
    ''' <param name="ChiaveComponenteImballo">Chiave componente imballo di un ordine</param>
    ''' -----------------------------------------------------------------------------
    Public Function SaldaComponenteImballoOrdine(ByVal ChiaveComponenteImballo As Integer) As Boolean
        ' Wrapper that owns the transaction, so the stock release and the SALDATO flag are
        ' committed or rolled back together.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not SaldaComponenteImballoOrdine(DBdata, DBdataTran, ChiaveComponenteImballo) Then Throw New Exception("er_SaldaComponenteImballoOrdine")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function SaldaComponenteImballoOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveComponenteImballo As Integer) As Boolean
        Try
            Dim ComponenteImballo As ImballoOrdine = RecuperaComponenteImballoOrdine(DBdata, DBdataTran, ChiaveComponenteImballo)
            ' A component that isn't found aborts the settlement before any stock is touched.
            If ComponenteImballo.Chiave <= 0 Then Throw New Exception("er_ComponenteImballo")

            If Not SaldaComponenteImballoOrdine(DBdata, DBdataTran, ComponenteImballo) Then Throw New Exception("er_SaldaComponenteImballoOrdine")

            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    Public Function SaldaComponenteImballoOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ComponenteImballo As ImballoOrdine) As Boolean
        Try
            ' Settling only releases stock for components with a code in Versamento mode, which
            ' are the ones that reserved production stock.
            If If(ComponenteImballo.CodiceComponente, "").Trim <> "" AndAlso ComponenteImballo.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento Then
                ' Only an unused remainder is released. If the used quantity equals or exceeds the
                ' packages, nothing is released, and the row is still marked settled.
                If ComponenteImballo.QuantitaImballi > ComponenteImballo.QuantitaUtilizzata Then
                    Dim MngMag As New FunzioniMagazzino(Login)
                    ' For example, 10 packages with 7 used gives a residual of 3, booked as −3 on
                    ' the production commitment in the component's own warehouse.
                    Dim QSaldo As Decimal = ComponenteImballo.QuantitaImballi - ComponenteImballo.QuantitaUtilizzata
                    If Not MngMag.AggiornaGiacenzaProdotto(DBdata, DBdataTran, ComponenteImballo.Magazzino, _
                                                           ComponenteImballo.CodiceComponente, _
                                                           Decimal.Negate(QSaldo), _
                                                           FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerProduzione, False, 0) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If

            End If
            ' The flag is set after any stock release and regardless of mode or remaining
            ' quantity. A failure here throws, so the caller's rollback also undoes the release.
            Dim SQLString As String = "UPDATE dt_ordprz_imb"
            SQLString &= " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLString &= " PWUTENTE=?,"
            SQLString &= " PWPROGRAMMA=?,"
            SQLString &= " SALDATO='true'"
            SQLString &= " WHERE CHIAVE=" & ComponenteImballo.Chiave
            Dim MyCommand As OdbcCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' Positional ODBC parameters: user then program, matching the two ? placeholders in
            ' order.
            MyCommand.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            MyCommand.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Exactly one row must be flagged; any other count fails the settlement.
            If MyCommand.ExecuteNonQuery() <> 1 Then Throw New Exception("er_SaldaComponenteImballoOrdine")
            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Riapre un componente dell'ordine
    ''' </summary>
    ''' <param name="ChiaveComponenteImballo">Chiave componente dell'ordine</param>
    ''' -----------------------------------------------------------------------------
    Public Function RiapriComponenteImballoOrdine(ByVal ChiaveComponenteImballo As Integer) As Boolean
        ' Wrapper that owns the transaction around reopening one component by key.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not RiapriComponenteImballoOrdine(DBdata, DBdataTran, ChiaveComponenteImballo) Then Throw New Exception("er_RiapriComponenteImballoOrdine")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function RiapriComponenteImballoOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveComponenteImballo As Integer) As Boolean
        Try
            Dim ComponenteImballo As ImballoOrdine = RecuperaComponenteImballoOrdine(DBdata, DBdataTran, ChiaveComponenteImballo)
            ' Stops before reopening when the key doesn't match a component.
            If ComponenteImballo.Chiave <= 0 Then Throw New Exception("er_ComponenteImballo")

            ' Delegates to the overload that takes the loaded ImballoOrdine, passing the object
            ' read just above within the same transaction.
            If Not RiapriComponenteImballoOrdine(DBdata, DBdataTran, ComponenteImballo) Then Throw New Exception("er_RiapriComponenteImballoOrdine")

            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
