Imports System.Data.Odbc

Partial Public Class FunzioniOrdiniVendita

#Region "ImballoRigaOrdine - Metodi pubblici"

    ''' <summary>
    ''' Metodo che modifica una componente di un imballo di riga ordine
    ''' </summary>
    ''' <param name="DBdata">Connessione database</param>
    ''' <param name="DBdataTran">Transazione su database</param>
    ''' <param name="ChiaveComponenteImballo">Chiave della componente da modificare</param>
    ''' <param name="Magazzino">Magazzino della componente da modificare</param>
    ''' <param name="QuantitaImballi">Quantità degli imballi della componente da modificare</param>
    ''' <param name="ScaricoComponente">Modalita scarico della componente da modificare</param>
    ''' <param name="TipoComponente">Tipo della componente da modificare</param>
    ''' <returns>True: operazione completata con successo, False: errore</returns>
    Public Function ModificaComponenteImballoRigaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                        ByVal ChiaveComponenteImballo As Integer, ByVal Magazzino As String, _
                                                        ByVal QuantitaImballi As Decimal, _
                                                        ByVal ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi, _
                                                        ByVal TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi) As Boolean

        Try

            'Recupero l'imballo da modificare
            Dim objComponenteImbOriginale As ImballoRigaOrdine = Me.RecuperaComponenteImballoRigaOrdine(DBdata, DBdataTran, ChiaveComponenteImballo)
            ' The component must belong to a group, because the group key is used below to read
            ' its sibling list.
            If objComponenteImbOriginale.ChiaveImballo <= 0 Then Throw New Exception("er_RecuperaComponenteImballoRigaOrdine")

            'Recupero la riga ordine origine
            Dim objRowOrdVenOrig As RigaOrdine = Me.RecuperaRigaOrdineVendita(DBdata, DBdataTran, objComponenteImbOriginale.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A key of zero or less means the order row was not found.
            If objRowOrdVenOrig.Chiave <= 0 Then Throw New Exception("er_objRowOrdVenOrig_" & objComponenteImbOriginale.ChiaveRigaOrdine)

            'Recupero la causale della riga ordine principale
            Dim myFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim objCausaleVen As FunzioniAnagrafiche.CausaleVendita = myFunzioniAnagrafiche.RecuperaCausaleVendita(DBdata, DBdataTran, objRowOrdVenOrig.CausaleVendita)
            ' An empty causale code means the causale was not found. The causale decides which
            ' commitment bucket is used.
            If If(objCausaleVen.Codice, "").Trim = "" Then Throw New Exception("er_objCausaleVen_" & objRowOrdVenOrig.CausaleVendita)

            'Verifico che la quantita impegnata degli altri componenti non superi il nuova quantita degli imballi = QuantitaImballi
            'Dato che siamo nella componente, significa che i calcoli sugli imballi li dobbiamo fare sugli imballi dei componenti, non sugli imballi del gruppo!
            Dim objComponente As ImballoRigaOrdine = Nothing
            ' The list is read by group key, so it holds the group entry along with its
            ' components.
            Dim ListaComponenti As ArrayList = Me.RecuperaListaComponentiImballoRigaOrdine(DBdata, DBdataTran, objComponenteImbOriginale.ChiaveImballo)
            For Each Componente As ImballoRigaOrdine In ListaComponenti
                'Quando trovo il componente del gruppo, che deve essere il primo dell'array, lo salvo in memoria
                If objComponente.Chiave <= 0 AndAlso If(Componente.CodiceComponente, "").Trim = "" Then
                    objComponente = Componente
                    Exit For
                End If
            Next
            If objComponente.Chiave <= 0 Then Throw New Exception("er_ComponenteGruppoImb")

            'Calcolo la capacita dell'imballo UNITARIO da modificare
            'Notare che essendo sulla componte, le quantita della componente sono coerenti con la capacita
            Dim CapacitaImballo As Decimal = objComponente.QuantitaAssegnata / QuantitaImballi 'QuantitaAssegnata della componente / QuantitaImballi, che possono variare

            ' An empty warehouse keeps the component's current one.
            If If(Magazzino, "").Trim = "" Then Magazzino = objComponenteImbOriginale.Magazzino

            ' The order row's DataXAppr is stored as the component's requirement date.
            If Not Me.ModificaComponenteImballoRigaOrdine(DBdata, DBdataTran, objComponenteImbOriginale, Magazzino, QuantitaImballi, CapacitaImballo, ScaricoComponente, TipoComponente, objCausaleVen, objRowOrdVenOrig.DataXAppr) Then Throw New Exception("er_ModificaComponenteImballoRigaOrdine_" & objComponenteImbOriginale.Chiave)

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Metodo che modifica una componente di imballo di riga ordine (Dati + Giacenze)
    ''' </summary>
    ''' <param name="DBdata">Connessione database</param>
    ''' <param name="DBdataTran">Transazione su database</param>
    ''' <param name="ComponenteImbOrigine">Componente dell'imballo da modificare (originale)</param>
    ''' <param name="Magazzino">Magazzino della componente da modificare</param>
    ''' <param name="QuantitaImballi">Quantità degli imballi della componente di imballo Nuova (salvo variazioni in corso da effettuare)</param>
    ''' <param name="CapacitaImballo">Capacita dell'imballo 1:1 Nuova (salvo variazioni in corso da effettuare)</param>
    ''' <param name="ScaricoComponente">Modalita scarico della componente da modificare</param>
    ''' <param name="TipoComponente">Tipo della componente da modificare</param>
    ''' <param name="objCausaleVen">Causale cliente</param>
    ''' <returns>True: operazione completata con successo, False: errore</returns>
    Private Function ModificaComponenteImballoRigaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                         ByVal ComponenteImbOrigine As ImballoRigaOrdine, ByVal Magazzino As String, _
                                                         ByVal QuantitaImballi As Decimal, _
                                                         ByVal CapacitaImballo As Decimal, _
                                                         ByVal ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi, _
                                                         ByVal TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi, _
                                                         ByVal objCausaleVen As FunzioniAnagrafiche.CausaleVendita, _
                                                         ByVal dataFabbisogno As Integer) As Boolean
        ' This overload runs inside the caller's transaction and never rolls back. If it returns
        ' False after the data UPDATE has already run, the caller must roll back to undo that
        ' update.
        Try

            'Modifico i dati
            If Not Me.ModificaComponenteImballoRigaOrdine_Dati(DBdata, DBdataTran, ComponenteImbOrigine.Chiave, Magazzino, QuantitaImballi, CapacitaImballo, ScaricoComponente, TipoComponente, dataFabbisogno) Then Throw New Exception("er_ModificaComponenteImballoRigaOrdine_Dati")
            'Modifico le giacenze/impegni
            If If(ComponenteImbOrigine.CodiceComponente, "").Trim <> "" AndAlso Not ComponenteImbOrigine.Saldato Then
                Dim myFunzioniMagazzino As New FunzioniMagazzino(Login)
                'Ristabilisco l'impegno della vecchia componente: decremento
                If ComponenteImbOrigine.ScaricoComponente <> FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito Then
                    ' A ProgrammaVendite causale commits to ImpegnataPerProgOrdClie and any other
                    ' causale to ImpegnataPerOrdineCliente. The decrement and the increment must
                    ' hit the same bucket or the commitment drifts.
                    If objCausaleVen.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.ProgrammaVendite Then
                        If Not myFunzioniMagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, ComponenteImbOrigine.Magazzino, ComponenteImbOrigine.CodiceComponente, Decimal.Negate(ComponenteImbOrigine.QuantitaImballi), FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerProgOrdClie, False, 0) Then
                            Throw New Exception("er_AggiornaGiacenzaProdotto")
                        End If
                    Else
                        If Not myFunzioniMagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, ComponenteImbOrigine.Magazzino, ComponenteImbOrigine.CodiceComponente, Decimal.Negate(ComponenteImbOrigine.QuantitaImballi), FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerOrdineCliente, False, 0) Then
                            Throw New Exception("er_AggiornaGiacenzaProdotto")
                        End If
                    End If
                End If
                'Aggiorno l'impegno della nuova componente: incremento
                If ScaricoComponente <> FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito Then
                    If objCausaleVen.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.ProgrammaVendite Then
                        If Not myFunzioniMagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, Magazzino, ComponenteImbOrigine.CodiceComponente, QuantitaImballi, FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerProgOrdClie, False, 0) Then
                            Throw New Exception("er_AggiornaGiacenzaProdotto")
                        End If
                    Else
                        If Not myFunzioniMagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, Magazzino, ComponenteImbOrigine.CodiceComponente, QuantitaImballi, FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerOrdineCliente, False, 0) Then
                            Throw New Exception("er_AggiornaGiacenzaProdotto")
                        End If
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
    ''' Metodo di modifica dati permette di modificare una componente di imballo di riga ordine
    ''' </summary>
    ''' <param name="DBdata">Connessione database</param>
    ''' <param name="DBdataTran">Transazione su database</param>
    ''' <param name="ChiaveComponenteImballo">Chiave della componente da modificare</param>
    ''' <param name="Magazzino">Magazzino della componente da modificare</param>
    ''' <param name="QuantitaImballi">Quantità degli imballi della componente da modificare</param>
    ''' <param name="CapacitaImballo">Capacita dell'imballo della componente da modificare</param>
    ''' <param name="ScaricoComponente">Modalita scarico della componente da modificare</param>
    ''' <param name="TipoComponente">Tipo della componente da modificare</param>
    ''' <returns>True: operazione completata con successo, False: errore</returns>
    Private Function ModificaComponenteImballoRigaOrdine_Dati(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                              ByVal ChiaveComponenteImballo As Integer, ByVal Magazzino As String, _
                                                              ByVal QuantitaImballi As Decimal, _
                                                              ByVal CapacitaImballo As Decimal, _
                                                              ByVal ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi, _
                                                              ByVal TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi, _
                                                              ByVal dataFabbisogno As Integer) As Boolean
        Try

            ' PWUTENTE and PWPROGRAMMA use "?" placeholders. ODBC binds parameters by position,
            ' not by name, so the AddWithValue calls below must stay in the same order as these
            ' placeholders.
            Dim sSQL As String = "UPDATE dt_ordven_rows_imb"
            sSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            sSQL &= " PWUTENTE=?,"
            sSQL &= " PWPROGRAMMA=?,"
            sSQL &= " MAGAZZINO='" & Utility.ValidateString(Magazzino, TelnoVan.TelnoVan.MatchType.Articolo) & "',"
            ' Math.Round keeps 4 decimals, for example 1.23456 becomes 1.2346. Decimal.ToString
            ' follows the current culture, so a comma decimal separator is replaced to give a SQL
            ' literal with a dot, for example "12,5" becomes "12.5".
            sSQL &= " QUANTITAIMBALLI=" & Math.Round(QuantitaImballi, 4).ToString.Replace(",", ".") & ","
            sSQL &= " CAPACITAIMBALLO=" & Math.Round(CapacitaImballo, 4).ToString.Replace(",", ".") & ","
            sSQL &= " DATAFABBISOGNO=" & dataFabbisogno & ","
            'Scarico componente
            Select Case ScaricoComponente
                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito
                    sSQL &= " SCARICOCOMPONENTE='N',"
                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento
                    sSQL &= " SCARICOCOMPONENTE='V',"
                Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Spedizione
                    sSQL &= " SCARICOCOMPONENTE='S',"
            End Select
            'Tipo componente
            Select Case TipoComponente
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito
                    sSQL &= " TIPOCOMPONENTE='N'"
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno
                    sSQL &= " TIPOCOMPONENTE='E'"
                Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.Interno
                    sSQL &= " TIPOCOMPONENTE='I'"
            End Select
            sSQL &= " WHERE CHIAVE=" & ChiaveComponenteImballo

            ' The command joins the caller's transaction so it commits or rolls back together with
            ' the stock updates.
            Dim myCommand As New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            myCommand.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            myCommand.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Exactly one row must change. Zero rows means the key was not found, and the method
            ' returns False.
            If myCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaRigaOrdineVendita")

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Metodo che elimina un gruppo imballi da una riga ordine, eliminando anche le varie componenti
    ''' </summary>
    ''' <param name="ChiaveGruppoImballi">Chiave del gruppo imballo da cancellare</param>
    ''' <returns>True: operazione completata con successo, False: errore</returns>
    Public Function EliminaGruppoImballiRigaOrdine(ByVal ChiaveGruppoImballi As Integer) As Boolean

        ' This overload owns its own connection and transaction. It commits only when the whole
        ' deletion succeeds, otherwise it rolls back.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not Me.EliminaGruppoImballiRigaOrdine(DBdata, DBdataTran, ChiaveGruppoImballi) Then Throw New Exception("er_EliminaGruppoImballiRigaOrdine")
            DBdataTran.Commit()
            ' The connection is closed on success. The Finally block checks the state so it does
            ' not close it twice.
            DBdata.Close()
            Return True

        Catch ex As Exception

            ' The transaction is Nothing if opening the connection or starting the transaction
            ' failed, so there is nothing to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally

            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

    End Function

    ''' <summary>
    ''' Metodo che elimina un gruppo imballi da una riga ordine, eliminando anche le varie componenti
    ''' </summary>
    ''' <param name="DBdata">Connessione database</param>
    ''' <param name="DBdataTran">Transazione su database</param>
    ''' <param name="ChiaveGruppoImballi">Chiave del gruppo imballo da cancellare</param>
    ''' <returns>True: operazione completata con successo, False: errore</returns>
    Public Function EliminaGruppoImballiRigaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                   ByVal ChiaveGruppoImballi As Integer) As Boolean
        Try

            ' Every row under the group is deleted one by one, and each deletion releases its own
            ' commitment. An empty list deletes nothing and still returns True. The first failure
            ' stops the loop, and the remaining deletions are left to the caller's rollback.
            Dim ListaComponenti As ArrayList = Me.RecuperaListaComponentiImballoRigaOrdine(DBdata, DBdataTran, ChiaveGruppoImballi)

            For Each Componente As ImballoRigaOrdine In ListaComponenti

                If Not Me.EliminaComponenteImballoRigaOrdine(DBdata, DBdataTran, Componente.Chiave) Then Throw New Exception("er_EliminaComponenteImballoRigaOrdine")

            Next

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Metodo che elimina una componente imballo di riga ordine (Dati + Giacenze)
    ''' </summary>
    ''' <param name="ChiaveComponenteImballo">Chiave della componente da cancellare</param>
    ''' <returns>True: operazione completata con successo, False: errore</returns>
    Public Function EliminaComponenteImballoRigaOrdine(ByVal ChiaveComponenteImballo As Integer) As Boolean

        ' This overload owns its connection and transaction, so a single component deletion is
        ' all-or-nothing.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not Me.EliminaComponenteImballoRigaOrdine(DBdata, DBdataTran, ChiaveComponenteImballo) Then Throw New Exception("er_EliminaComponenteImballoRigaOrdine")
            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception

            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally

            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

    End Function

    ''' <summary>
    ''' Metodo che elimina una componente imballo di riga ordine (Dati + Giacenze)
    ''' </summary>
    ''' <param name="DBdata">Connessione database</param>
    ''' <param name="DBdataTran">Transazione su database</param>
    ''' <param name="ChiaveComponenteImballo">Chiave della componente da cancellare</param>
    ''' <returns>True: operazione completata con successo, False: errore</returns>
    Public Function EliminaComponenteImballoRigaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                       ByVal ChiaveComponenteImballo As Integer) As Boolean
        Try

            'Recupero la componente dell'imballo DI RIGA ordine da eliminare
            Dim objComponenteImbOrigine As ImballoRigaOrdine = Me.RecuperaComponenteImballoRigaOrdine(DBdata, DBdataTran, ChiaveComponenteImballo)
            ' The component is reread from the database, so the quantity and warehouse used below
            ' are the stored ones.
            If objComponenteImbOrigine.Chiave <= 0 Then Throw New Exception("er_objComponenteImbOrigine_" & ChiaveComponenteImballo)

            'Recupero la riga ordine origine
            Dim objRowOrdVen As RigaOrdine = Me.RecuperaRigaOrdineVendita(DBdata, DBdataTran, objComponenteImbOrigine.ChiaveRigaOrdine, False)
            If objRowOrdVen.Chiave <= 0 Then Throw New Exception("er_objRigaOrdVen_" & objComponenteImbOrigine.ChiaveRigaOrdine)

            'Recupero la causale della riga ordine principale
            Dim myFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim objCausaleVen As FunzioniAnagrafiche.CausaleVendita = myFunzioniAnagrafiche.RecuperaCausaleVendita(DBdata, DBdataTran, objRowOrdVen.CausaleVendita)
            If If(objCausaleVen.Codice, "").Trim = "" Then Throw New Exception("er_objCausaleVen_" & objRowOrdVen.CausaleVendita)

            'Elimino la componente dell'imballo e tutte le sue cose
            If Not Me.EliminaComponenteImballoRigaOrdine(DBdata, DBdataTran, objComponenteImbOrigine, objCausaleVen) Then Throw New Exception("er_EliminaComponenteImballoRigaOrdine_" & ChiaveComponenteImballo)

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Metodo che elimina una componente imballo di riga ordine (Dati + Giacenze)
    ''' </summary>
    ''' <param name="DBdata">Connessione database</param>
    ''' <param name="DBdataTran">Transazione su database</param>
    ''' <param name="objComponenteImbOrigine">Componente dell'imballo da eliminare</param>
    ''' <param name="objCausaliVen">Causale ordine cliente</param>
    ''' <returns>True: operazione completata con successo, False: errore</returns>
    Public Function EliminaComponenteImballoRigaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                       ByVal objComponenteImbOrigine As ImballoRigaOrdine, _
                                                       ByVal objCausaliVen As FunzioniAnagrafiche.CausaleVendita) As Boolean

        Try

            'Creo l'array dei campi per la condizione
            Dim ArrayWhere As New Specialized.StringCollection
            ArrayWhere.Add("CHIAVE=" & objComponenteImbOrigine.Chiave)

            'Elimino la componente dell'imballo
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordven_rows_imb", ArrayWhere, True) <> 1 Then Throw New Exception("er_EliminaImballoRigaOrdine")

            'Verifico se bisogna deimpegnare il magazzino per la componenete!
            If If(objComponenteImbOrigine.CodiceComponente, "").Trim <> "" AndAlso Not objComponenteImbOrigine.Saldato AndAlso objComponenteImbOrigine.ScaricoComponente <> FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito Then 'Se vuoto non gestisco i magazzini

                'Allora elimnio l'impegno della componente/riga
                Dim myFunzioniMagazzino As New FunzioniMagazzino(Login)
                If objCausaliVen.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.ProgrammaVendite Then
                    ' The component's own stored warehouse and package quantity are used, matching
                    ' what was committed for it.
                    If Not myFunzioniMagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, objComponenteImbOrigine.Magazzino, objComponenteImbOrigine.CodiceComponente, Decimal.Negate(objComponenteImbOrigine.QuantitaImballi), FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerProgOrdClie, False, 0) Then
                        Throw New Exception("er_AggiornaGiacenzaProdotto")
                    End If
                Else
                    If Not myFunzioniMagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, objComponenteImbOrigine.Magazzino, objComponenteImbOrigine.CodiceComponente, Decimal.Negate(objComponenteImbOrigine.QuantitaImballi), FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerOrdineCliente, False, 0) Then
                        Throw New Exception("er_AggiornaGiacenzaProdotto")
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
    ''' Metodo che aggiorna la quantità utilizzata delle componenti dell'imballo di riga ordine
    ''' </summary>
    ''' <param name="ChiaveComponenteImballo">Chiave della componente da modificare</param>
    ''' <param name="QuantitaDaSommare">Quantità da sommare alla quantita utilizzata delle componenti</param>
    ''' <returns>True: operazione completata con successo, False: errore</returns>
    Public Function AggiornaQuantitaUtilizzataComponenteImballoRigaOrdine(ByVal ChiaveComponenteImballo As Integer, ByVal QuantitaDaSommare As Decimal) As Boolean

        ' This overload owns its connection and transaction and commits only on success.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not Me.AggiornaQuantitaUtilizzataComponenteImballoRigaOrdine(DBdata, DBdataTran, ChiaveComponenteImballo, QuantitaDaSommare) Then Throw New Exception("er_AggiornaQuantitaUtilizzataComponenteImballoRigaOrdine")
            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception

            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally

            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

    End Function

    ''' <summary>
    ''' Metodo che aggiorna la quantità utilizzata delle componenti dell'imballo di riga ordine
    ''' </summary>
    ''' <param name="DBdata">Connessione database</param>
    ''' <param name="DBdataTran">Transazione su database</param>
    ''' <param name="ChiaveComponenteImballo">Chiave della componente da modificare</param>
    ''' <param name="QuantitaDaSommare">Quantità da sommare alla quantita utilizzata delle componenti</param>
    ''' <returns>True: operazione completata con successo, False: errore</returns>
    Public Function AggiornaQuantitaUtilizzataComponenteImballoRigaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                                          ByVal ChiaveComponenteImballo As Integer, ByVal QuantitaDaSommare As Decimal) As Boolean

        Try

            Dim ComponenteImballo As ImballoRigaOrdine = Me.RecuperaComponenteImballoRigaOrdine(DBdata, DBdataTran, ChiaveComponenteImballo)
            ' A missing component stops the update before any SQL runs.
            If ComponenteImballo.Chiave <= 0 Then Throw New Exception("er_RecuperaComponenteImballoRigaOrdine")
            If Not Me.AggiornaQuantitaUtilizzataComponenteImballoRigaOrdine(DBdata, DBdataTran, ComponenteImballo, QuantitaDaSommare) Then Throw New Exception("er_AggiornaQuantitaUtilizzataComponenteImballoRigaOrdine")
            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Metodo che aggiorna la quantità utilizzata delle componenti dell'imballo di riga ordine
    ''' </summary>
    ''' <param name="DBdata">Connessione database</param>
    ''' <param name="DBdataTran">Transazione su database</param>
    ''' <param name="ComponenteImbOrigine">Componente dell'imballo esistente a database da cui parto</param>
    ''' <param name="QuantitaDaSommare">Quantità da sommare alla quantita utilizzata della componente</param>
    ''' <returns>True: operazione completata con successo, False: errore</returns>
    Public Function AggiornaQuantitaUtilizzataComponenteImballoRigaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                                         ByVal ComponenteImbOrigine As ImballoRigaOrdine, ByVal QuantitaDaSommare As Decimal) As Boolean
        Try

            'Calcolo la nuova quantita utilizzata
            Dim nQUTIL As Decimal = ComponenteImbOrigine.QuantitaUtilizzata + QuantitaDaSommare
            ' The used quantity never goes below zero. Example: 3 used plus -5 gives -2, which is
            ' stored as 0. A negative QuantitaDaSommare lowers the value.
            If nQUTIL < 0 Then nQUTIL = 0

            Dim sSQL As String = "UPDATE dt_ordven_rows_imb"
            sSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            sSQL &= " PWUTENTE=?,"
            sSQL &= " PWPROGRAMMA=?,"
            ' Only the stored used quantity changes. No stock or commitment is moved here.
            sSQL &= " QUANTITAUTILIZZATA=" & Math.Round(nQUTIL, 4).ToString.Replace(",", ".")
            sSQL &= " WHERE CHIAVE=" & ComponenteImbOrigine.Chiave

            Dim Command As New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            Command.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            Command.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            If Command.ExecuteNonQuery <> 1 Then Throw New Exception("er_AggiornaQuantitaUtilizzataComponenteImballoRigaOrdine")

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Metodo che salda una componente di imballo di riga ordine, effettuando anche il riallineamento del magazzino (Giacenze)
    ''' </summary>
    ''' <param name="ChiaveComponenteImballo">Chiave della componente da saldare</param>
    ''' <returns>True: operazione completata con successo, False: errore</returns>
    Public Function SaldaComponenteImballoRigaOrdine(ByVal ChiaveComponenteImballo As Integer) As Boolean

        ' This overload owns its connection and transaction, so the stock realignment and the
        ' closed flag commit together.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not Me.SaldaComponenteImballoRigaOrdine(DBdata, DBdataTran, ChiaveComponenteImballo) Then Throw New Exception("er_SaldaComponenteImballoRigaOrdine_" & ChiaveComponenteImballo)
            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception

            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally

            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

    End Function

    ''' <summary>
    ''' Metodo che salda una componente di imballo di riga ordine, effettuando anche il riallineamento del magazzino (Giacenze)
    ''' </summary>
    ''' <param name="DBdata">Connessione database</param>
    ''' <param name="DBdataTran">Transazione su database</param>
    ''' <param name="ChiaveComponenteImballo">Chiave della componente da saldare</param>
    ''' <returns>True: operazione completata con successo, False: errore</returns>
    Public Function SaldaComponenteImballoRigaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                     ByVal ChiaveComponenteImballo As Integer) As Boolean
        Try

            Dim ComponenteImballo As ImballoRigaOrdine = Me.RecuperaComponenteImballoRigaOrdine(DBdata, DBdataTran, ChiaveComponenteImballo)
            If ComponenteImballo.Chiave <= 0 Then Throw New Exception("er_RecuperaComponenteImballoRigaOrdine")

            'Recupero la riga ordine origine
            Dim objRowOrd As RigaOrdine = Me.RecuperaRigaOrdineVendita(DBdata, DBdataTran, ComponenteImballo.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' The order row must exist for the component to be closed.
            If objRowOrd.Chiave <= 0 Then Throw New Exception("er_objRigaOrd_" & ComponenteImballo.ChiaveRigaOrdine)

            'Salda la componente dell'imballo e effettua il riallineamento del magazzino Giacenze/impegni
            If Not Me.SaldaComponenteImballoRigaOrdine(DBdata, DBdataTran, ComponenteImballo) Then Throw New Exception("er_SaldaComponenteImballoOrdine_" & ChiaveComponenteImballo)

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Metodo che salda una componente di imballo di riga ordine
    ''' </summary>
    ''' <param name="DBdata">Connessione database</param>
    ''' <param name="DBdataTran">Transazione su database</param>
    ''' <param name="ComponenteImballo">Componente di imballo che si vuole saldare</param>
    ''' <returns>True: operazione completata con successo, False: errore</returns>
    Public Function SaldaComponenteImballoRigaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                    ByVal ComponenteImballo As ImballoRigaOrdine) As Boolean

        Try

            'Effettuo il riallineamento della giacenza dovuto a sbilancionamenti per questa componente imballo
            If If(ComponenteImballo.CodiceComponente, "").Trim <> "" AndAlso Not ComponenteImballo.Saldato AndAlso ComponenteImballo.ScaricoComponente <> FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito Then 'Se entrambi vuoti non gestisco i magazzini e i componenti
                ' Realignment runs only when fewer packages were used than requested. Full or
                ' excess use leaves stock as it is.
                If ComponenteImballo.QuantitaImballi > ComponenteImballo.QuantitaUtilizzata Then

                    'CASO B) L'ordine è stato allineato a COMPONENTE MANCANTE (utilizzata < richiesta)
                    'Il magazzino (nella fattispecie la giacenza disponibile) VA RIALLINEATA in base alla quantità richiesta
                    'quindi prendo in considerazione l'impegno precedentemnte aggiornato e lo correggo in base alla reale allocazione,
                    'storno cioè la maggior allocazione effettuata. 
                    Dim myFunzioniMagazzino As New FunzioniMagazzino(Login)
                    ' The recalculation works on the whole article and warehouse pair, not only on
                    ' this component.
                    If Not myFunzioniMagazzino.RicalcolaProgrGiacenze_ImpegniMaga_OrdVen(DBdata, DBdataTran, ComponenteImballo.CodiceComponente, ComponenteImballo.Magazzino) Then Throw New Exception("er_RicalcolaProgrGiacenze_ImpegniMaga_OrdVen_" & ComponenteImballo.CodiceComponente & "_" & ComponenteImballo.Magazzino)

                End If
            End If

            Dim sSQL As String = "UPDATE dt_ordven_rows_imb"
            sSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            sSQL &= " PWUTENTE=?,"
            sSQL &= " PWPROGRAMMA=?,"
            ' An already closed component skips the realignment above but is still updated, so
            ' closing it again returns True.
            sSQL &= " SALDATO='true'"
            sSQL &= " WHERE CHIAVE=" & ComponenteImballo.Chiave

            Dim Command As New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            Command.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            Command.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            If Command.ExecuteNonQuery <> 1 Then Throw New Exception("er_SaldaComponenteImballoRigaOrdine_" & ComponenteImballo.Chiave)

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Metodo che riapre una componente di imballo di riga ordine, riallineando le giacenze
    ''' </summary>
    ''' <param name="ChiaveComponenteImballo">Chiave della componente da modificare</param>
    ''' <returns>True: operazione completata con successo, False: errore</returns>
    Public Function RiapriComponenteImballoRigaOrdine(ByVal ChiaveComponenteImballo As Integer) As Boolean

        ' This overload owns its connection and transaction and commits only on success.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not Me.RiapriComponenteImballoRigaOrdine(DBdata, DBdataTran, ChiaveComponenteImballo) Then Throw New Exception("er_RiapriComponenteImballoRigaOrdine")
            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception

            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally

            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

    End Function

    ''' <summary>
    ''' Metodo che riapre una componente di imballo di riga ordine, riallineando le giacenze
    ''' </summary>
    ''' <param name="DBdata">Connessione database</param>
    ''' <param name="DBdataTran">Transazione su database</param>
    ''' <param name="ChiaveComponenteImballo">Chiave della componente da modificare</param>
    ''' <returns>True: operazione completata con successo, False: errore</returns>
    Public Function RiapriComponenteImballoRigaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                      ByVal ChiaveComponenteImballo As Integer) As Boolean
        Try

            Dim ComponenteImballo As ImballoRigaOrdine = Me.RecuperaComponenteImballoRigaOrdine(DBdata, DBdataTran, ChiaveComponenteImballo)
            ' A missing component returns False before the reopen runs.
            If ComponenteImballo.Chiave <= 0 Then Throw New Exception("er_ImballorigaOrdine")
            If Not Me.RiapriComponenteImballoRigaOrdine(DBdata, DBdataTran, ComponenteImballo) Then Throw New Exception("er_RiapriComponenteImballoOrdine")
            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

#End Region

End Class
