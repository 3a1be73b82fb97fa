' Computes quantities for the detail lines of a job order: the shortfall still to be covered, the
' residual already covered by stock and open orders, and how much of an incoming order movement to
' load into the job. Most entry points come in three overloads. One opens its own ODBC connection
' from the company connection string, one takes a connection, and one takes a connection plus an
' optional transaction; each loads the detail record with RecuperaDettaglioRigaCommessa and then
' calls a pure calculation over a DettaglioRigaCommessa object or a DataRow enumerator. Load mode
' and warehouse pick mode are read from the GestioneCommessa parameter set, and detail lines with
' a reserved quantity can be counted or listed. Failures are logged and reported by sentinels
' (Decimal.MinValue for quantities, stErrore for the check, Nothing for lists), which the
' self-connecting overloads turn into an exception so the failure is logged again at that level.
Partial Public Class FunzioniCommessa

    ''' <summary>
    ''' Reads the row at RigheDati.Current, so the caller must already have called MoveNext on the
    ''' enumerator. The result is the quantity still missing, and a negative value means the line is
    ''' over-covered. Example without the parameter, not a station: QUANTITA 10, QUANTITAINCOMMESSA
    ''' 3, QTAEREDITATA 1, QTAEREDITATAACQ 0, QUANTITAINALLESTIMENTO 2 gives 4. QTAPRENOTATA 1 then
    ''' brings it to 3.
    ''' </summary>
    Public Function CalcolaQtaMancanteSuDettaglioRigaCommessa(ByVal RigheDati As IEnumerator(Of DataRow), Optional ByVal IncludiPrenotata As Boolean = True) As Decimal
        Try
            'Se attivo il parametro COMMESSE_CYVINOR il controllo si calcola sottraendo al quantità ordinata la quantità in commessa e tutte le quantità impegnate sugli ordini di acquisto e di lavoro
            'altrimenti si controllano solo le quantità in commessa e le quantità prenotate.
            Dim QtaOrdinata As Decimal, QtaInCommessa As Decimal
            QtaOrdinata = 0

            'In questo codice compilazione condizionale non funziona, devo usare il parametro in VB per verificarlo
            If Login.ParametriAziendali.ContainsKey("COMMESSE_CYVINOR") AndAlso (Login.ParametriAziendali("COMMESSE_CYVINOR") & "").Trim <> "" AndAlso Boolean.Parse((Login.ParametriAziendali("COMMESSE_CYVINOR") & "").Trim) Then
                ' Only with COMMESSE_CYVINOR on are quantities on purchase, subcontract and
                ' production orders counted as cover. Otherwise QtaOrdinata stays 0.
                QtaOrdinata = Double.Parse(RigheDati.Current("QUANTITAINORDINEACQUISTO")) + Double.Parse(RigheDati.Current("QUANTITAINORDINECONTOLAVORO")) + Double.Parse(RigheDati.Current("QUANTITAINLAVORAZIONE")) + Double.Parse(RigheDati.Current("QUANTITAINORDINECONTOLAVOROINTRANSITO")) + Double.Parse(RigheDati.Current("QUANTITAINORDINEACQUISTOINTRANSITO"))
            End If

            QtaInCommessa = 0
            ' STAZIONE lines subtract only the quantity used. Ordered, inherited and in-setup
            ' quantities are ignored for them, even with COMMESSE_CYVINOR on.
            If CBool(RigheDati.Current("STAZIONE")) Then
                QtaInCommessa = Double.Parse(RigheDati.Current("QUANTITA")) - (Double.Parse(RigheDati.Current("QUANTITAINCOMMESSA")) + Double.Parse(RigheDati.Current("QUANTITAUTILIZZATA")))
            Else
                ' With the parameter on, the ordered sum is subtracted too. In the example above,
                ' 5 units on open orders would turn a shortfall of 4 into -1.
                QtaInCommessa = Double.Parse(RigheDati.Current("QUANTITA")) - (Double.Parse(RigheDati.Current("QUANTITAINCOMMESSA")) + QtaOrdinata + Double.Parse(RigheDati.Current("QTAEREDITATA")) + Double.Parse(RigheDati.Current("QTAEREDITATAACQ")) + Double.Parse(RigheDati.Current("QUANTITAINALLESTIMENTO")))
            End If
            ' Reserved and inherited reserved quantities are subtracted for station and
            ' non-station lines alike. Pass False to get the shortfall before reservations.
            If IncludiPrenotata = True Then QtaInCommessa = QtaInCommessa - Double.Parse(RigheDati.Current("QTAPRENOTATA")) - Double.Parse(RigheDati.Current("QTAPRENOTATAEREDITATA"))
            Return QtaInCommessa
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        ' Decimal.MinValue is the failure sentinel; callers compare against it instead of catching
        ' exceptions.
        Return Decimal.MinValue
    End Function

    ''' <summary>
    ''' Works on a connection it opens and owns. The Finally block closes the connection on every
    ''' path, including when the sentinel check throws.
    ''' </summary>
    Public Function CalcolaQtaMancanteSuDettaglioRigaCommessaNoOrdini(ByVal ChiaveDettaglio As Integer) As Decimal
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            'Funzione che controlla la disponibilità dell'articolo di fabbisogno, usata al salva per pulire le eccedeneze di fabbisogno dalle commesse
            Dim Qta As Decimal = CalcolaQtaMancanteSuDettaglioRigaCommessaNoOrdini(DBData, Nothing, ChiaveDettaglio)
            ' The thrown exception is caught just below, so the error is logged here after the
            ' inner overload has already logged it, and the method still returns Decimal.MinValue.
            If Qta = Decimal.MinValue Then Throw New Exception("er_CalcolaQtaMancanteSuDettaglioRigaCommessaNoOrdini_" & ChiaveDettaglio)
            DBData.Close()
            Return Qta
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
        Return Decimal.MinValue
    End Function

    ''' <summary>
    ''' Same as the transactional overload with no transaction; the caller keeps ownership of the
    ''' open connection.
    ''' </summary>
    Public Function CalcolaQtaMancanteSuDettaglioRigaCommessaNoOrdini(ByRef DBData As Odbc.OdbcConnection, ByVal ChiaveDettaglio As Integer, Optional ByVal IncludiPrenotata As Boolean = True) As Decimal
        Try
            Return CalcolaQtaMancanteSuDettaglioRigaCommessaNoOrdini(DBData, Nothing, ChiaveDettaglio, IncludiPrenotata)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return Decimal.MinValue
    End Function

    ''' <summary>
    ''' Runs inside the caller's transaction when one is given, so uncommitted changes to the detail
    ''' line are seen.
    ''' </summary>
    Public Function CalcolaQtaMancanteSuDettaglioRigaCommessaNoOrdini(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveDettaglio As Integer, Optional ByVal IncludiPrenotata As Boolean = True) As Decimal
        Try
            'Funzione che controlla la disponibilità dell'articolo di fabbisogno, usata al salva per pulire le eccedeneze di fabbisogno dalle commesse
            Dim ObjDett As DettaglioRigaCommessa = RecuperaDettaglioRigaCommessa(DBData, DBDataTran, ChiaveDettaglio)
            ' A Chiave of zero or below is taken as "record not found" and reported through the
            ' sentinel.
            If ObjDett.Chiave <= 0 Then Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & ChiaveDettaglio)
            Return CalcolaQtaMancanteSuDettaglioRigaCommessaNoOrdini(ObjDett, IncludiPrenotata)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return Decimal.MinValue
    End Function

    ''' <summary>
    ''' Same formula as the row-based overload with COMMESSE_CYVINOR off. Order quantities are never
    ''' subtracted here, whatever the parameter says.
    ''' </summary>
    Public Function CalcolaQtaMancanteSuDettaglioRigaCommessaNoOrdini(ByVal ObjDett As DettaglioRigaCommessa, Optional ByVal IncludiPrenotata As Boolean = True) As Decimal
        Try
            'Funzione che controlla la disponibilità dell'articolo di fabbisogno, va usare funzioni specifiche nel caso di richiesta specifica
            Dim QtaInCommessa As Decimal = 0
            ' Example for a station line: Quantita 10, QuantitaInCommessa 4, QuantitaUtilizzata 2
            ' gives 4 before reservations. Inherited and in-setup quantities count only for
            ' non-station lines.
            If ObjDett.Stazione = True Then
                QtaInCommessa = ObjDett.Quantita - ObjDett.QuantitaInCommessa - ObjDett.QuantitaUtilizzata
            Else
                QtaInCommessa = ObjDett.Quantita - ObjDett.QuantitaInCommessa - ObjDett.QtaEreditata - ObjDett.QtaEreditataAcq - ObjDett.QuantitaInAllestimento
            End If
            If IncludiPrenotata = True Then QtaInCommessa = QtaInCommessa - ObjDett.QtaPrenotata - ObjDett.QtaPrenotataEreditata
            Return QtaInCommessa
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return Decimal.MinValue
    End Function

    ''' <summary>
    ''' Row-based variant of the formula above. Reserved quantities are subtracted when
    ''' IncludiPrenotata is True.
    ''' </summary>
    Public Function CalcolaQtaMancanteSuDettaglioRigaCommessaNoOrdini(ByVal RigheDati As IEnumerator(Of DataRow), Optional ByVal IncludiPrenotata As Boolean = True) As Decimal
        Try
            Dim QtaInCommessa As Decimal = 0
            ' Same field set and order as the first row-based method with QtaOrdinata fixed at 0.
            ' The company parameter is not read here.
            If CBool(RigheDati.Current("STAZIONE")) Then
                QtaInCommessa = Double.Parse(RigheDati.Current("QUANTITA")) - (Double.Parse(RigheDati.Current("QUANTITAINCOMMESSA")) + Double.Parse(RigheDati.Current("QUANTITAUTILIZZATA")))
            Else
                QtaInCommessa = Double.Parse(RigheDati.Current("QUANTITA")) - (Double.Parse(RigheDati.Current("QUANTITAINCOMMESSA")) + Double.Parse(RigheDati.Current("QTAEREDITATA")) + Double.Parse(RigheDati.Current("QTAEREDITATAACQ")) + Double.Parse(RigheDati.Current("QUANTITAINALLESTIMENTO")))
            End If
            If IncludiPrenotata = True Then QtaInCommessa = QtaInCommessa - Double.Parse(RigheDati.Current("QTAPRENOTATA")) - Double.Parse(RigheDati.Current("QTAPRENOTATAEREDITATA"))
            Return QtaInCommessa
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return Decimal.MinValue
    End Function

    ''' <summary>
    ''' Opens and closes its own connection, and converts the sentinel into a logged exception like
    ''' the other self-connecting wrappers.
    ''' </summary>
    Public Function CalcolaQtaResidueSuDettaglioRigaCommessa(ByVal ChiaveDettaglio As Integer) As Decimal
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Qta As Decimal = CalcolaQtaResidueSuDettaglioRigaCommessa(DBData, Nothing, ChiaveDettaglio)
            If Qta = Decimal.MinValue Then Throw New Exception("er_CalcolaQtaResidueSuDettaglioRigaCommessa_" & ChiaveDettaglio)
            DBData.Close()
            Return Qta
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
        Return Decimal.MinValue
    End Function

    ''' <summary>
    ''' No transaction is used. The connection is the caller's and stays open.
    ''' </summary>
    Public Function CalcolaQtaResidueSuDettaglioRigaCommessa(ByRef DBData As Odbc.OdbcConnection, ByVal ChiaveDettaglio As Integer) As Decimal
        Try
            Return CalcolaQtaResidueSuDettaglioRigaCommessa(DBData, Nothing, ChiaveDettaglio)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return Decimal.MinValue
    End Function

    ''' <summary>
    ''' Unlike the shortfall, this figure adds open purchase and subcontract order quantities to
    ''' what is already in the job order.
    ''' </summary>
    Public Function CalcolaQtaResidueSuDettaglioRigaCommessa(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveDettaglio As Integer) As Decimal
        Try
            'Calcola la quantità anche degli ordini di acquisto.
            Dim ObjDett As DettaglioRigaCommessa = RecuperaDettaglioRigaCommessa(DBData, DBDataTran, ChiaveDettaglio)
            ' The record is treated as missing when its key is not positive.
            If ObjDett.Chiave <= 0 Then Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & ChiaveDettaglio)
            Return CalcolaQtaResidueSuDettaglioRigaCommessa(ObjDett)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return Decimal.MinValue
    End Function

    ''' <summary>
    ''' Residual is the covered total rather than a shortfall, for example 3 in job + 2 purchase + 1
    ''' purchase in transit + 4 subcontract + 0 subcontract in transit = 10. The in-production
    ''' quantity that the parameter-driven ordered sum uses is not part of this total.
    ''' </summary>
    Public Function CalcolaQtaResidueSuDettaglioRigaCommessa(ByVal ObjDett As DettaglioRigaCommessa) As Decimal
        Try
            Return ObjDett.QuantitaInCommessa + ObjDett.QuantitaInOrdineAcquisto + ObjDett.QuantitaInOrdineAcquistoInTransito + ObjDett.QuantitaInOrdineContoLavoro + ObjDett.QuantitaInOrdineContoLavoroInTransito
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return Decimal.MinValue
    End Function

    ''' <summary>
    ''' PrenotaQta is passed by reference through every overload, so the caller learns whether the
    ''' loaded quantity must be reserved.
    ''' </summary>
    Public Function CalcolaQtaDaCaricareInCommessa(ByVal ChiaveDettaglio As Integer, ByVal QtaMovimento As Decimal, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByRef PrenotaQta As Boolean, Optional ByVal ForzaCaricamento As Boolean = False) As Decimal
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            'Funzione che controlla la disponibilità dell'articolo di fabbisogno, usata al salva per pulire le eccedeneze di fabbisogno dalle commesse
            Dim Qta As Decimal = CalcolaQtaDaCaricareInCommessa(DBData, Nothing, ChiaveDettaglio, QtaMovimento, TipoOrdine, PrenotaQta, ForzaCaricamento)
            If Qta = Decimal.MinValue Then Throw New Exception("er_CalcolaQtaDaCaricareInCommessa_" & ChiaveDettaglio)
            DBData.Close()
            Return Qta
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
        Return Decimal.MinValue
    End Function

    Public Function CalcolaQtaDaCaricareInCommessa(ByRef DBData As Odbc.OdbcConnection, ByVal ChiaveDettaglio As Integer, ByVal QtaMovimento As Decimal, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByRef PrenotaQta As Boolean, Optional ByVal ForzaCaricamento As Boolean = False) As Decimal
        Try
            Return CalcolaQtaDaCaricareInCommessa(DBData, Nothing, ChiaveDettaglio, QtaMovimento, TipoOrdine, PrenotaQta, ForzaCaricamento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return Decimal.MinValue
    End Function

    Public Function CalcolaQtaDaCaricareInCommessa(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveDettaglio As Integer, ByVal QtaMovimento As Decimal, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByRef PrenotaQta As Boolean, Optional ByVal ForzaCaricamento As Boolean = False) As Decimal
        Try
            ' The mode depends on the order type through the per-type parameter keys resolved
            ' below.
            Dim ModalitaCarico As ModalitaCaricoInCommessa = CalcolaModalitaCaricamentoQtaInCommessa(TipoOrdine)
            ' The two reserving modes either set PrenotaQta or, when loading is forced, become
            ' their matching load-only mode. PrenotaQta is only ever set to True here, so the
            ' caller must initialise it.
            If ModalitaCarico = ModalitaCaricoInCommessa.PrenotaOrdinato OrElse ModalitaCarico = ModalitaCaricoInCommessa.PrenotaResiduo Then
                If ForzaCaricamento = True Then
                    'Forzo il carico del materiale in commessa senza prenotare
                    Select Case ModalitaCarico
                        Case ModalitaCaricoInCommessa.PrenotaOrdinato
                            ModalitaCarico = ModalitaCaricoInCommessa.CaricaOrdinato
                        Case ModalitaCaricoInCommessa.PrenotaResiduo
                            ModalitaCarico = ModalitaCaricoInCommessa.CaricaResiduo
                    End Select
                Else
                    PrenotaQta = True
                End If
            End If

            ' NonCaricare loads nothing, the ordered modes load the whole movement, and the
            ' residual modes cap the movement at the current shortfall.
            Select Case ModalitaCarico
                Case ModalitaCaricoInCommessa.NonCaricare
                    Return 0
                Case ModalitaCaricoInCommessa.PrenotaOrdinato, ModalitaCaricoInCommessa.CaricaOrdinato
                    Return QtaMovimento
                Case ModalitaCaricoInCommessa.PrenotaResiduo, ModalitaCaricoInCommessa.CaricaResiduo
                    'Funzione che controlla la disponibilità dell'articolo di fabbisogno, usata al salva per pulire le eccedeneze di fabbisogno dalle commesse
                    Dim QtaMancante As Decimal = CalcolaQtaMancanteSuDettaglioRigaCommessaNoOrdini(DBData, DBDataTran, ChiaveDettaglio, True)
                    If QtaMancante = Decimal.MinValue Then Throw New Exception("er_CalcolaQtaMancanteSuDettaglioRigaCommessa_" & ChiaveDettaglio)
                    ' Example: movement 10 and shortfall 4 load 4; movement 3 and shortfall 4 load
                    ' 3. When the line is already over-covered, the shortfall is negative and so
                    ' is the returned value.
                    Return Math.Min(QtaMovimento, QtaMancante)
            End Select
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Decimal.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Mode lookup: a per-order-type key (CARICOQTAORDINE with suffix _ODA, _ODT or _ODP) wins when
    ''' it holds a non-blank value. Otherwise the generic CARICOQTAORDINE key is used, and
    ''' NonCaricare is the default when neither is set.
    ''' </summary>
    Public Function CalcolaModalitaCaricamentoQtaInCommessa(Optional ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Nessuno) As ModalitaCaricoInCommessa
        Try
            Dim ParametriBolle As Dictionary(Of String, String) = Utility.GetParameters("GestioneCommessa", "", True)
            Dim Valore As ModalitaCaricoInCommessa = ModalitaCaricoInCommessa.NonCaricare
            Dim KeyNameParam As String = "CARICOQTAORDINE"
            Dim KeyNameSuffissoParamTipoOrd As String = ""
            ' Order types other than the three listed, including the default Nessuno, keep an
            ' empty suffix key and fall through to the generic key.
            Select Case TipoOrdine
                Case TelnoVan.TelnoVan.TipoOrdine.ORDINEACQUISTO
                    KeyNameSuffissoParamTipoOrd = KeyNameParam & "_ODA"
                Case TelnoVan.TelnoVan.TipoOrdine.ORDINECONTOLAVORO
                    KeyNameSuffissoParamTipoOrd = KeyNameParam & "_ODT"
                Case TelnoVan.TelnoVan.TipoOrdine.ODL
                    KeyNameSuffissoParamTipoOrd = KeyNameParam & "_ODP"
            End Select
            'Se c'è il parametro assegno il fabbisogno
            If (KeyNameSuffissoParamTipoOrd & "").Trim <> "" AndAlso ParametriBolle.ContainsKey(KeyNameSuffissoParamTipoOrd.ToUpper) AndAlso (ParametriBolle(KeyNameSuffissoParamTipoOrd.ToUpper) & "").Trim <> "" Then
                ' CType converts the trimmed text to the enum, so the stored value must be a
                ' numeric string. Other text throws, and the method logs it and returns
                ' NonCaricare.
                Valore = CType((ParametriBolle(KeyNameSuffissoParamTipoOrd.ToUpper) & "").Trim, ModalitaCaricoInCommessa)
            ElseIf ParametriBolle.ContainsKey(KeyNameParam) AndAlso (ParametriBolle(KeyNameParam) & "").Trim <> "" Then
                Valore = CType((ParametriBolle(KeyNameParam) & "").Trim, ModalitaCaricoInCommessa)
            End If
            Return Valore
        Catch ex As Exception
            'Configurazione parametri non inizializzata
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return ModalitaCaricoInCommessa.NonCaricare
    End Function

    ''' <summary>
    ''' The pick mode comes from MODALITAPRELIEVOMAGAZZINO as an integer. A missing, blank or
    ''' non-integer value yields CaricaInCommessa.
    ''' </summary>
    Public Function CalcolaModalitaPrelievoMagazzino() As ModalitaPrelievoMagazzino
        Try
            Dim Valore As ModalitaPrelievoMagazzino = ModalitaPrelievoMagazzino.CaricaInCommessa
            Dim ParametriBolle As Dictionary(Of String, String) = Utility.GetParameters("GestioneCommessa", "", True)
            If ParametriBolle.ContainsKey("MODALITAPRELIEVOMAGAZZINO") AndAlso (ParametriBolle("MODALITAPRELIEVOMAGAZZINO") & "").Trim <> "" Then
                Valore = Int32.Parse((ParametriBolle("MODALITAPRELIEVOMAGAZZINO") & "").Trim)
            End If
            Return Valore
        Catch ex As Exception
            'Configurazione parametri non inizializzata
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return ModalitaPrelievoMagazzino.CaricaInCommessa
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '  FUNZIONE CONTROLLA PRESENZA DI DETTAGLI PRENOTATI
    '   DESCRIZIONE: Controlla se sono presenti dettagli prenotati
    '               
    '  RESTITUISCE: TelnoVan.TelnoVan.stResult      
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function ControllaPresenzaDettagliPrenotati(ByVal CodiceCommessa As String) As TelnoVan.TelnoVan.stResult
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Stato As TelnoVan.TelnoVan.stResult
            Stato = ControllaPresenzaDettagliPrenotati(DBData, Nothing, CodiceCommessa)
            ' Only stErrore is turned into an exception, so stNO passes through as a normal
            ' answer.
            If Stato = TelnoVan.TelnoVan.stResult.stErrore Then Throw New Exception("er_ControllaPresenzaDettagliPrenotati_" & CodiceCommessa)
            DBData.Close()
            Return Stato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
        Return TelnoVan.TelnoVan.stResult.stErrore
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '  FUNZIONE CONTROLLA PRESENZA DI DETTAGLI PRENOTATI
    '   DESCRIZIONE: Controlla se sono presenti dettagli prenotati
    '               
    '  RESTITUISCE: TelnoVan.TelnoVan.stResult      
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function ControllaPresenzaDettagliPrenotati(ByRef DBData As Odbc.OdbcConnection, ByVal CodiceCommessa As String) As TelnoVan.TelnoVan.stResult
        Try
            Return ControllaPresenzaDettagliPrenotati(DBData, Nothing, CodiceCommessa)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return TelnoVan.TelnoVan.stResult.stErrore
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '  FUNZIONE CONTROLLA PRESENZA DI DETTAGLI PRENOTATI
    '   DESCRIZIONE: Controlla se sono presenti dettagli prenotati
    '               
    '  RESTITUISCE: TelnoVan.TelnoVan.stResult      
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function ControllaPresenzaDettagliPrenotati(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal CodiceCommessa As String) As TelnoVan.TelnoVan.stResult
        Try
            Dim strSQL As String
            Dim OdbcCmd As Odbc.OdbcCommand

            ' Counts active lines only: rows whose company is blank or matches the current one,
            ' with an empty status, not obsolete, and with a positive reserved quantity.
            strSQL = "SELECT COUNT(*) FROM dt_commes_detail " & _
                    "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) " & _
                    "AND (STATO IS NULL OR STATO = '') "

            ' OBSOLETO is compared with the text 'false', so the column must hold that exact
            ' string for a row to count.
            strSQL = strSQL & " AND CODICECOMMESSA = ? AND OBSOLETO = 'false' AND QTAPRENOTATA > 0"

            OdbcCmd = Nothing
            If DBDataTran Is Nothing Then
                OdbcCmd = New Odbc.OdbcCommand(strSQL, DBData)
            Else
                OdbcCmd = New Odbc.OdbcCommand(strSQL, DBData, DBDataTran)
            End If
            ' ODBC binds the question-mark placeholders by position, not by name, so the company
            ' parameter must be added before the job order code.
            OdbcCmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            OdbcCmd.Parameters.AddWithValue("@CODICECOMMESSA", (CodiceCommessa & "").Trim)

            ' ExecuteScalar returns the count as an Object, and any count above zero means at
            ' least one reserved line exists.
            If (OdbcCmd.ExecuteScalar > 0) Then
                Return TelnoVan.TelnoVan.stResult.stOK
            Else
                Return TelnoVan.TelnoVan.stResult.stNO
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return TelnoVan.TelnoVan.stResult.stErrore
    End Function

    ''' <summary>
    ''' An empty list is a normal result (no reserved lines), while Nothing signals a failure and is
    ''' turned into a logged exception.
    ''' </summary>
    Public Function RecuperaListaDettagliCommessaPrenotati(ByVal CodiceCommessa As String) As List(Of DettaglioRigaCommessa)
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ListaDett As List(Of DettaglioRigaCommessa)
            ListaDett = RecuperaListaDettagliCommessaPrenotati(DBData, Nothing, CodiceCommessa)
            If ListaDett Is Nothing Then Throw New Exception("er_RecuperaListaDettagliCommessaPrenotati_" & CodiceCommessa)
            DBData.Close()
            Return ListaDett
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' No transaction is used, and the caller keeps the connection.
    ''' </summary>
    Public Function RecuperaListaDettagliCommessaPrenotati(ByRef DBData As Odbc.OdbcConnection, ByVal CodiceCommessa As String) As List(Of DettaglioRigaCommessa)
        Try
            Return RecuperaListaDettagliCommessaPrenotati(DBData, Nothing, CodiceCommessa)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return Nothing
    End Function

    Public Function RecuperaListaDettagliCommessaPrenotati(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal CodiceCommessa As String) As List(Of DettaglioRigaCommessa)
        Try
            Dim strSQL As String
            ' Same filter as the count check, so the list holds exactly the lines that make the
            ' check return stOK.
            strSQL = "SELECT * FROM dt_commes_detail " & _
                    "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) " & _
                    "AND (STATO IS NULL OR STATO = '') "

            strSQL = strSQL & " AND CODICECOMMESSA = ? AND OBSOLETO = 'false' AND QTAPRENOTATA > 0"

            ' Sorting by CODICECOMPLETO gives the caller a stable order for the returned details.
            strSQL = strSQL & " ORDER BY CODICECOMPLETO"

            Dim OdbcCmd As Odbc.OdbcCommand
            If DBDataTran Is Nothing Then
                OdbcCmd = New Odbc.OdbcCommand(strSQL, DBData)
            Else
                OdbcCmd = New Odbc.OdbcCommand(strSQL, DBData, DBDataTran)
            End If
            OdbcCmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            OdbcCmd.Parameters.AddWithValue("@CODICECOMMESSA", (CodiceCommessa & "").Trim)

            Dim Tabella As New DataTable
            Using Adapter As New Odbc.OdbcDataAdapter(OdbcCmd)
                Adapter.Fill(Tabella)
            End Using
            ' The rows are copied into a List so that an IEnumerator(Of DataRow) can be handed to
            ' RiempiStrutturaDettaglioRigaCommessa, which reads the current row in the same way as
            ' the row-based calculations above.
            Dim Righe As New List(Of DataRow)
            For Each Riga As DataRow In Tabella.Rows
                Righe.Add(Riga)
            Next

            Dim IEnum As IEnumerator(Of DataRow) = Righe.GetEnumerator()
            If IEnum Is Nothing Then Throw New Exception("er_GetIEnumerator " & strSQL)

            Dim ListaDett As New List(Of DettaglioRigaCommessa)
            Dim Dett As DettaglioRigaCommessa
            ' MoveNext is called before each fill, so every row is read once in query order and an
            ' empty table yields an empty list.
            While (IEnum.MoveNext())
                Dett = RiempiStrutturaDettaglioRigaCommessa(IEnum)
                ListaDett.Add(Dett)
            End While
            Return ListaDett
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return Nothing
    End Function

End Class
