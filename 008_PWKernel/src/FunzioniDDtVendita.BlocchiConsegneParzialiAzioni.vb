' Runs partial-delivery block checks for sales DDT rows against the sales order rows they draw
' from, and gives ModificaPreparazioneDDtVendita an overload that runs in its own transaction.
' Each check reads the financial parameters of the DDT's element and does nothing unless
' BlkCnsParRow or BlkCnsParOrd is set. It then records ResultBlk entries into three hashtables
' that the caller keeps in HashControlli under TipoBloccoMov keys. Row-level entries use the key
' "CR_" plus the order row key, and order-level entries use "CO_" plus the order key, so repeated
' calls on the same HashControlli skip anything already recorded. The caller must have all three
' tables in HashControlli beforehand. On any exception HashControlli is replaced by a table
' holding only a generic error.
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports TelnoVan.FileSystem

Partial Public Class FunzioniDDTVendita

    ''' <summary>
    ''' Checks every in-transit DDT row for this element, causale, magazzino and valuta. First, for
    ''' each transit row, it checks whether the row would leave its order row only partly delivered.
    ''' Then, unless a closed row block was found, it checks whether the orders touched would keep
    ''' rows of type 1 or 5 that no transit row covers.
    ''' </summary>
    Public Sub ControllaBlocchi_ConsegneParziali(ByRef DBData As OdbcConnection, _
                                                     ByRef DBDataTran As OdbcTransaction, _
                                                     ByRef HashControlli As Hashtable, _
                                                     ByVal Elemento As String, _
                                                     ByVal Causale As String, _
                                                     ByVal Magazzino As String, _
                                                     ByVal Valuta As String)
        Try
            Dim FunzionePegW As New FunzioniPegasoWeb(Login)
            Dim FunzioniOrdV As New FunzioniOrdiniVendita(Login)

            ' Hashtable is a reference type, so these locals are the same objects held in
            ' HashControlli and each Add below lands directly in the caller's tables. If an entry
            ' is missing the local is Nothing, and the first ContainsKey call throws into the
            ' Catch.
            Dim HashErroriOrd As Hashtable = HashControlli(TipoBloccoMov.ConsegneParzialiOrd)
            Dim HashErroriNewRow As Hashtable = HashControlli(TipoBloccoMov.ConsegneParzialiRow)
            Dim HashWrnOrd As Hashtable = HashControlli(TipoBloccoMov.WarningConsegneParzialiOrd)

            ' One scratch ResultBlk is refilled before every entry, and each table receives
            ' rb.Clone rather than rb itself.
            Dim rb As New TelnoVan.TelnoVan.ResultBlk
            ' With an empty element no check runs, and the three tables are written back as they
            ' came in.
            If Elemento <> "" Then
                Dim FunzioniElem As New FunzioniElementi(Login)
                Dim ParametriFinanziari As FunzioniElementi.ParametriFinanziari = _
                    FunzioniElem.PrelevaAnagraficaParametriFinanziariDaElemento(DBData, DBDataTran, Elemento)
                ' Row-level and order-level checks are both skipped unless at least one of the two
                ' block settings differs from NessunBlocco.
                If ParametriFinanziari.BlkCnsParRow <> TipoBloccoMov.NessunBlocco OrElse _
                                    ParametriFinanziari.BlkCnsParOrd <> TipoBloccoMov.NessunBlocco Then
                    ' The leading comma lets keys be stored as ",key," so that Contains matches
                    ' whole keys only. For example, after orders 12 and 7 the string is ",12,7,",
                    ' and a search for ",2," finds nothing.
                    Dim StrCodiceOrdini As String = ","  ' Virgola perchè la prima cosa è una virgola, e così evito false positive
                    Dim RigheInTransito As ArrayList
                    Dim RigheScaricate As New ArrayList

                    ' The list holds the DDT rows still in transit. Their Quantita and
                    ' ChiaveRigaOrdine fields drive both checks below.
                    RigheInTransito = Me.RecuperaRigheDDTVenditaInTransito(DBData, DBDataTran, Elemento, Causale, Magazzino, Valuta, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")
                    ' Set when a closed row block is found. It ends the row loop early and also
                    ' suppresses the order-level step.
                    Dim trovatoblk As Boolean = False
                    For Each Riga As RigaDDTInTransito In RigheInTransito
                        ' Transit rows with no linked order row cannot be partial deliveries and
                        ' are ignored.
                        If Riga.ChiaveRigaOrdine > 0 Then
                            Dim RigaOrdine As FunzioniOrdiniVendita.RigaOrdine
                            RigaOrdine = FunzioniOrdV.RecuperaRigaOrdineVendita(DBData, DBDataTran, Riga.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                            ' A key of zero or less means the order row was not found. The
                            ' exception ends in the Catch, which discards the tables and reports
                            ' er_controllablocchi.
                            If RigaOrdine.Chiave <= 0 Then
                                Throw New Exception("Er_RecuperaRIgaOrdineVendita_" & Riga.ChiaveRigaOrdine)
                            End If

                            ' Each order key is appended once, building the list that feeds the IN
                            ' clause of the order-level query.
                            If Not StrCodiceOrdini.Contains("," & RigaOrdine.ChiaveOrdine & ",") Then
                                StrCodiceOrdini = StrCodiceOrdini & RigaOrdine.ChiaveOrdine & ","
                            End If
                            ' Order rows already covered by a transit row are remembered so that
                            ' the order-level step does not report them a second time.
                            If Not RigheScaricate.Contains(RigaOrdine.Chiave) Then
                                RigheScaricate.Add(RigaOrdine.Chiave)
                            End If

                            ' The residual is ordered quantity minus QuantitaBollettazione. For
                            ' example, with 10 ordered and 4 already billed the residual is 6: a
                            ' transit quantity of 5 is flagged and 6 is not. The three ContainsKey
                            ' tests record each order row at most once, and they also keep
                            ' Hashtable.Add from throwing on a duplicate key.
                            If Riga.Quantita < (RigaOrdine.Quantita - RigaOrdine.QuantitaBollettazione) AndAlso _
                                    Not HashErroriOrd.ContainsKey("CR_" & RigaOrdine.Chiave) AndAlso _
                                    Not HashWrnOrd.ContainsKey("CR_" & RigaOrdine.Chiave) AndAlso
                                    Not HashErroriNewRow.ContainsKey("CR_" & RigaOrdine.Chiave) Then
                                ' The entry carries the order number, the row ordering and the
                                ' block note from the element's parameters.
                                rb.Parametri = RigaOrdine.NumeroOrdine
                                rb.Parametri2 = RigaOrdine.Ordinamento
                                rb.Nota = ParametriFinanziari.NotaBlk
                                rb.Messaggi = ""
                                ' A closed row block goes to the ConsegneParzialiRow table and
                                ' stops the check. An open one goes to the warning table to ask
                                ' for confirmation. Any other value, reached here only because the
                                ' order block is set, goes to ConsegneParzialiOrd.
                                If ParametriFinanziari.BlkCnsParRow = TipoBloccoMov.BloccoChiuso Then
                                    rb.Messaggi = "be_cnsparrow"
                                    HashErroriNewRow.Add("CR_" & RigaOrdine.Chiave, rb.Clone)
                                    trovatoblk = True
                                    ' The remaining transit rows are not checked once a closed
                                    ' block is recorded.
                                    Exit For
                                ElseIf ParametriFinanziari.BlkCnsParRow = TipoBloccoMov.BloccoAperto Then
                                    rb.Messaggi = "ba_cnsparrow"
                                    HashWrnOrd.Add("CR_" & RigaOrdine.Chiave, rb.Clone)
                                Else
                                    ' HashOK
                                    HashErroriOrd.Add("CR_" & RigaOrdine.Chiave, rb.Clone)
                                End If
                            End If
                        End If
                    Next

                    ' Drops the trailing comma. With ",12,7," this leaves ",12,7", and the query
                    ' later also trims the leading comma to give "12,7". With no linked rows the
                    ' string is just ",", which becomes empty and skips the query.
                    If StrCodiceOrdini.Trim.EndsWith(",") Then
                        StrCodiceOrdini = StrCodiceOrdini.Trim.TrimEnd(",")
                    End If

                    ' The order-level step runs only when the order block is set and no closed row
                    ' block stopped the loop.
                    If Not trovatoblk AndAlso ParametriFinanziari.BlkCnsParOrd <> TipoBloccoMov.NessunBlocco Then
                        If StrCodiceOrdini.Trim <> "" Then
                            ' Reads every row of type 1 or 5 of the touched orders. The two
                            ' constants concatenate to "IN (1,5)".
                            Dim sSQL As String = "SELECT CHIAVEORDINE,CHIAVE,NUMEROORDINE,ORDINAMENTO FROM dt_ordven_rows WHERE " & _
                            "CHIAVEORDINE IN (" & StrCodiceOrdini.TrimStart(",").TrimEnd(",") & ") AND TIPORIGA IN (" & _
                            1 & "," & 5 & ")"
                            Dim myCommand As New OdbcCommand(sSQL, DBData, DBDataTran)
                            Dim MyReader As OdbcDataReader = myCommand.ExecuteReader

                            ' Because of the CO_ key test, at most one entry is recorded per
                            ' order: once an order is added, its remaining rows are skipped.
                            While MyReader.Read
                                ' Se hash contiene chiaveordine, già trattata
                                If Not HashWrnOrd.ContainsKey("CO_" & MyReader("CHIAVEORDINE")) AndAlso _
                                        Not HashErroriOrd.ContainsKey("CO_" & MyReader("CHIAVEORDINE")) AndAlso _
                                        Not HashErroriNewRow.ContainsKey("CO_" & MyReader("CHIAVEORDINE")) Then
                                    ' Se la chiave è già stata scaricata nelle consegne in transito, non la controllo, perchè la controllo con la riga precedente
                                    If Not RigheScaricate.Contains(MyReader("CHIAVE")) Then

                                        rb.Parametri = MyReader("NUMEROORDINE")
                                        rb.Nota = ParametriFinanziari.NotaBlk
                                        rb.Messaggi = ""
                                        ' These are the same three outcomes as the row step, using
                                        ' BlkCnsParOrd and the cnsparord messages.
                                        If ParametriFinanziari.BlkCnsParOrd = TipoBloccoMov.BloccoChiuso Then
                                            rb.Messaggi = "be_cnsparord"
                                            'Blocco valore chiuso. Non posso continuare
                                            HashErroriNewRow.Add("CO_" & MyReader("CHIAVEORDINE"), rb.Clone)
                                            ' A closed order block ends the reading of rows, and
                                            ' the reader is closed just after the loop.
                                            Exit While
                                        ElseIf ParametriFinanziari.BlkCnsParOrd = TipoBloccoMov.BloccoAperto Then
                                            rb.Messaggi = "ba_cnsparord"
                                            'Chiedo conferma
                                            HashWrnOrd.Add("CO_" & MyReader("CHIAVEORDINE"), rb.Clone)
                                        Else
                                            ' Hash ok
                                            HashErroriOrd.Add("CO_" & MyReader("CHIAVEORDINE"), rb.Clone)
                                        End If
                                    End If
                                End If
                            End While
                            MyReader.Close()
                        End If
                    End If
                End If
            End If
            ' Writes the tables back under their TipoBloccoMov keys. They are the same objects
            ' that were read at the start.
            HashControlli.Item(TipoBloccoMov.ConsegneParzialiOrd) = HashErroriOrd
            HashControlli.Item(TipoBloccoMov.WarningConsegneParzialiOrd) = HashWrnOrd
            HashControlli.Item(TipoBloccoMov.ConsegneParzialiRow) = HashErroriNewRow
        Catch ex As Exception
            ' HashControlli is ByRef, so the caller receives the new table holding only
            ' ErroreGenerico, with an ArrayList of one ResultBlk. The three partial-delivery
            ' tables are no longer reachable from it.
            Utility.LogRecord(ex, Login.Utente)
            HashControlli = New Hashtable
            Dim CoreRb As New TelnoVan.TelnoVan.ResultBlk
            CoreRb.Messaggi = "er_controllablocchi"
            Dim ArrErrore As New ArrayList
            ArrErrore.Add(CoreRb)
            HashControlli.Item(TipoBloccoMov.ErroreGenerico) = ArrErrore
        End Try
    End Sub

    ''' <summary>
    ''' Checks the insertion of one new row of Quantita into DDT ChiaveDDT, linked to order row
    ''' ChiaveRigaOrdine. The element comes from the DDT header's IntestatarioOriginale rather than
    ''' from a parameter.
    ''' </summary>
    Public Sub ControllaBlocchi_ConsegneParziali_Inserisci(ByRef DBData As OdbcConnection, _
                                                     ByRef DBDataTran As OdbcTransaction, _
                                                     ByRef HashControlli As Hashtable, _
                                                     ByVal ChiaveDDT As Integer, _
                                                     ByVal ChiaveRigaOrdine As Integer, _
                                                     ByVal Quantita As Decimal)
        Try
            Dim FunzionePegW As New FunzioniPegasoWeb(Login)
            Dim FunzioniOrdV As New FunzioniOrdiniVendita(Login)

            Dim HashErroriOrd As Hashtable = HashControlli(TipoBloccoMov.ConsegneParzialiOrd)
            Dim HashErroriNewRow As Hashtable = HashControlli(TipoBloccoMov.ConsegneParzialiRow)
            Dim HashWrnOrd As Hashtable = HashControlli(TipoBloccoMov.WarningConsegneParzialiOrd)

            Dim rb As New TelnoVan.TelnoVan.ResultBlk

            ' A header key of zero or less means the DDT was not found, and the check ends in the
            ' Catch.
            Dim TestataDoc As TestataDDTVendita = RecuperaTestataDDTVendita(DBData, DBDataTran, ChiaveDDT)
            If TestataDoc.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataDDTVendita_" & ChiaveDDT)
            End If

            Dim ElementoAdd As String = TestataDoc.IntestatarioOriginale
            If ElementoAdd <> "" Then
                Dim FunzioniElem As New FunzioniElementi(Login)
                Dim ParametriFinanziari As FunzioniElementi.ParametriFinanziari = _
                    FunzioniElem.PrelevaAnagraficaParametriFinanziariDaElemento(DBData, DBDataTran, ElementoAdd)
                If ParametriFinanziari.BlkCnsParRow <> TipoBloccoMov.NessunBlocco OrElse _
                                    ParametriFinanziari.BlkCnsParOrd <> TipoBloccoMov.NessunBlocco Then

                    Dim RigaOrdine As FunzioniOrdiniVendita.RigaOrdine
                    ' Unlike the transit check, the order row key is required here. A missing
                    ' order row raises an exception.
                    RigaOrdine = FunzioniOrdV.RecuperaRigaOrdineVendita(DBData, DBDataTran, ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    If RigaOrdine.Chiave <= 0 Then
                        Throw New Exception("Er_RecuperaRIgaOrdineVendita_" & ChiaveRigaOrdine)
                    End If

                    Dim Bloccato As Boolean = False
                    ' Uses the same residual test as the transit check, applied to the quantity
                    ' being inserted. For example, with 10 ordered and 7 billed, inserting 2 is
                    ' flagged and 3 is not.
                    If Quantita < (RigaOrdine.Quantita - RigaOrdine.QuantitaBollettazione) AndAlso _
                            Not HashErroriOrd.ContainsKey("CR_" & RigaOrdine.Chiave) AndAlso _
                            Not HashWrnOrd.ContainsKey("CR_" & RigaOrdine.Chiave) AndAlso _
                            Not HashErroriNewRow.ContainsKey("CR_" & RigaOrdine.Chiave) Then
                        rb.Parametri = RigaOrdine.NumeroOrdine
                        rb.Parametri2 = RigaOrdine.Ordinamento
                        rb.Nota = ParametriFinanziari.NotaBlk
                        rb.Messaggi = ""
                        If ParametriFinanziari.BlkCnsParRow = TipoBloccoMov.BloccoChiuso Then
                            rb.Messaggi = "be_cnsparrow"
                            HashErroriNewRow.Add("CR_" & RigaOrdine.Chiave, rb.Clone)
                            ' Records the closed row block so that the order-level step below is
                            ' skipped. There is no loop to leave because only one row is checked.
                            Bloccato = True
                        ElseIf ParametriFinanziari.BlkCnsParRow = TipoBloccoMov.BloccoAperto Then
                            rb.Messaggi = "ba_cnsparrow"
                            HashWrnOrd.Add("CR_" & RigaOrdine.Chiave, rb.Clone)
                        Else
                            ' HashOK
                            HashErroriOrd.Add("CR_" & RigaOrdine.Chiave, rb.Clone)
                        End If
                    End If

                    If Not Bloccato AndAlso ParametriFinanziari.BlkCnsParOrd <> TipoBloccoMov.NessunBlocco Then
                        Dim sSQL As String
                        ' Collects the order rows of the same order that this DDT already draws
                        ' from. Together with the row being inserted, these are the rows that the
                        ' new delivery covers.
                        sSQL = "SELECT DISTINCT CHIAVERIGAORDINE FROM dt_ddtven_rows WHERE CHIAVEDDT=" & ChiaveDDT & " AND CHIAVEORDINE=" & RigaOrdine.ChiaveOrdine
                        Dim myCommand As New OdbcCommand(sSQL, DBData, DBDataTran)
                        Dim MyReader As OdbcDataReader = myCommand.ExecuteReader
                        Dim RigheScaricate As New ArrayList
                        ' The row being inserted is not yet in the DDT table, so it is added by
                        ' hand to the covered set.
                        RigheScaricate.Add(ChiaveRigaOrdine)

                        While MyReader.Read
                            RigheScaricate.Add(MyReader("CHIAVERIGAORDINE"))
                        End While
                        MyReader.Close()

                        ' Lists every row of type 1 or 5 of this single order. Any row missing
                        ' from the covered set makes the delivery of the order partial.
                        sSQL = "SELECT CHIAVEORDINE,CHIAVE,NUMEROORDINE,ORDINAMENTO FROM dt_ordven_rows WHERE CHIAVEORDINE=" & _
                            RigaOrdine.ChiaveOrdine & " AND TIPORIGA IN (" & _
                            1 & "," & 5 & ")"
                        myCommand = New OdbcCommand(sSQL, DBData, DBDataTran)
                        MyReader = myCommand.ExecuteReader

                        While MyReader.Read
                            ' Se hash contiene chiaveordine, già trattata
                            If Not HashWrnOrd.ContainsKey("CO_" & MyReader("CHIAVEORDINE")) AndAlso _
                                    Not HashErroriOrd.ContainsKey("CO_" & MyReader("CHIAVEORDINE")) AndAlso _
                                    Not HashErroriNewRow.ContainsKey("CO_" & MyReader("CHIAVEORDINE")) Then
                                ' Se la chiave è già stata scaricata nelle consegne in transito, non la controllo, perchè la controllo con la riga precedente
                                If Not RigheScaricate.Contains(MyReader("CHIAVE")) Then

                                    rb.Parametri = MyReader("NUMEROORDINE")
                                    rb.Nota = ParametriFinanziari.NotaBlk
                                    rb.Messaggi = ""
                                    ' In this method a closed order block is recorded in the
                                    ' warning table with the ba_cnsparord_domanda message, and not
                                    ' in the ConsegneParzialiRow table. It then stops reading
                                    ' rows.
                                    If ParametriFinanziari.BlkCnsParOrd = TipoBloccoMov.BloccoChiuso Then
                                        rb.Messaggi = "ba_cnsparord_domanda"
                                        'Blocco valore chiuso. Non posso continuare
                                        HashWrnOrd.Add("CO_" & MyReader("CHIAVEORDINE"), rb.Clone)
                                        Exit While
                                    ElseIf ParametriFinanziari.BlkCnsParOrd = TipoBloccoMov.BloccoAperto Then
                                        ' An open order block records a confirmation warning and
                                        ' keeps reading, but the CO_ key test admits no further
                                        ' entry for the same order.
                                        rb.Messaggi = "ba_cnsparord"
                                        'Chiedo conferma
                                        HashWrnOrd.Add("CO_" & MyReader("CHIAVEORDINE"), rb.Clone)
                                    Else
                                        ' Hash ok
                                        HashErroriOrd.Add("CO_" & MyReader("CHIAVEORDINE"), rb.Clone)
                                    End If
                                End If
                            End If
                        End While
                        MyReader.Close()
                    End If
                End If
            End If
            HashControlli.Item(TipoBloccoMov.ConsegneParzialiOrd) = HashErroriOrd
            HashControlli.Item(TipoBloccoMov.WarningConsegneParzialiOrd) = HashWrnOrd
            HashControlli.Item(TipoBloccoMov.ConsegneParzialiRow) = HashErroriNewRow
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            HashControlli = New Hashtable
            Dim CoreRb As New TelnoVan.TelnoVan.ResultBlk
            CoreRb.Messaggi = "er_controllablocchi"
            Dim ArrErrore As New ArrayList
            ArrErrore.Add(CoreRb)
            HashControlli.Item(TipoBloccoMov.ErroreGenerico) = ArrErrore
        End Try
    End Sub

    ''' <summary>
    ''' Checks a change of an existing DDT row's quantity to Quantita. Only the row-level test runs
    ''' here; BlkCnsParOrd only makes the method proceed past the first filter.
    ''' </summary>
    Public Sub ControllaBlocchi_ConsegneParziali_Modifica(ByRef DBData As OdbcConnection, _
                                                     ByRef DBDataTran As OdbcTransaction, _
                                                     ByRef HashControlli As Hashtable, _
                                                     ByVal ChiaveDDT As Integer, _
                                                     ByVal ChiaveRigaDDT As Integer, _
                                                     ByVal Quantita As Decimal)
        Try
            Dim FunzionePegW As New FunzioniPegasoWeb(Login)
            Dim FunzioniOrdV As New FunzioniOrdiniVendita(Login)

            Dim HashErroriOrd As Hashtable = HashControlli(TipoBloccoMov.ConsegneParzialiOrd)
            Dim HashErroriNewRow As Hashtable = HashControlli(TipoBloccoMov.ConsegneParzialiRow)
            Dim HashWrnOrd As Hashtable = HashControlli(TipoBloccoMov.WarningConsegneParzialiOrd)

            Dim rb As New TelnoVan.TelnoVan.ResultBlk

            Dim TestataDoc As TestataDDTVendita = RecuperaTestataDDTVendita(DBData, DBDataTran, ChiaveDDT)
            If TestataDoc.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataDDTVendita_" & ChiaveDDT)
            End If

            Dim ElementoAdd As String = TestataDoc.IntestatarioOriginale
            If ElementoAdd <> "" Then
                Dim FunzioniElem As New FunzioniElementi(Login)
                Dim ParametriFinanziari As FunzioniElementi.ParametriFinanziari = _
                    FunzioniElem.PrelevaAnagraficaParametriFinanziariDaElemento(DBData, DBDataTran, ElementoAdd)
                If ParametriFinanziari.BlkCnsParRow <> TipoBloccoMov.NessunBlocco OrElse _
                                    ParametriFinanziari.BlkCnsParOrd <> TipoBloccoMov.NessunBlocco Then
                    Dim RigaDDT As FunzioniDDTVendita.RigaDDT
                    ' A row key of zero or less means the DDT row was not found, and the check
                    ' ends in the Catch.
                    RigaDDT = RecuperaRigaDDTVendita(DBData, DBDataTran, ChiaveRigaDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    If RigaDDT.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRigaDDTVendita_" & ChiaveRigaDDT)
                    End If

                    ' A DDT row with no linked order row has no residual to compare against, so
                    ' nothing is checked.
                    If RigaDDT.ChiaveRigaOrdine > 0 Then
                        Dim RigaOrdine As FunzioniOrdiniVendita.RigaOrdine
                        RigaOrdine = FunzioniOrdV.RecuperaRigaOrdineVendita(DBData, DBDataTran, RigaDDT.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                        If RigaOrdine.Chiave <= 0 Then
                            Throw New Exception("Er_RecuperaRIgaOrdineVendita_" & RigaDDT.ChiaveRigaOrdine)
                        End If

                        ' Adds the row's current quantity to the residual, so the new quantity is
                        ' compared against what the row itself already takes. For example, with 10
                        ' ordered, 8 billed and the row currently at 3, the limit is 5: a new
                        ' quantity of 4 is flagged and 5 is not.
                        If Quantita < ((RigaOrdine.Quantita - RigaOrdine.QuantitaBollettazione) + RigaDDT.Quantita) AndAlso _
                                Not HashErroriOrd.ContainsKey("CR_" & RigaOrdine.Chiave) AndAlso _
                                Not HashWrnOrd.ContainsKey("CR_" & RigaOrdine.Chiave) AndAlso _
                                Not HashErroriNewRow.ContainsKey("CR_" & RigaOrdine.Chiave) Then
                            rb.Parametri = RigaOrdine.NumeroOrdine
                            rb.Parametri2 = RigaOrdine.Ordinamento
                            rb.Nota = ParametriFinanziari.NotaBlk
                            rb.Messaggi = ""
                            ' The outcomes match the other row checks, but no stop flag is needed
                            ' because nothing follows.
                            If ParametriFinanziari.BlkCnsParRow = TipoBloccoMov.BloccoChiuso Then
                                rb.Messaggi = "be_cnsparrow"
                                HashErroriNewRow.Add("CR_" & RigaOrdine.Chiave, rb.Clone)
                            ElseIf ParametriFinanziari.BlkCnsParRow = TipoBloccoMov.BloccoAperto Then
                                rb.Messaggi = "ba_cnsparrow"
                                HashWrnOrd.Add("CR_" & RigaOrdine.Chiave, rb.Clone)
                            Else
                                ' HashOK
                                HashErroriOrd.Add("CR_" & RigaOrdine.Chiave, rb.Clone)
                            End If
                        End If

                    End If
                End If
            End If
            HashControlli.Item(TipoBloccoMov.ConsegneParzialiOrd) = HashErroriOrd
            HashControlli.Item(TipoBloccoMov.WarningConsegneParzialiOrd) = HashWrnOrd
            HashControlli.Item(TipoBloccoMov.ConsegneParzialiRow) = HashErroriNewRow
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            HashControlli = New Hashtable
            Dim CoreRb As New TelnoVan.TelnoVan.ResultBlk
            CoreRb.Messaggi = "er_controllablocchi"
            Dim ArrErrore As New ArrayList
            ArrErrore.Add(CoreRb)
            HashControlli.Item(TipoBloccoMov.ErroreGenerico) = ArrErrore
        End Try
    End Sub

    ''' <summary>
    ''' Checks the deletion of DDT row ChiaveRigaDDT. There is no quantity test; it only asks
    ''' whether removing the row leaves the DDT with a partial delivery of the row's order.
    ''' </summary>
    Public Sub ControllaBlocchi_ConsegneParziali_Elimina(ByRef DBData As OdbcConnection, _
                                                     ByRef DBDataTran As OdbcTransaction, _
                                                     ByRef HashControlli As Hashtable, _
                                                     ByVal ChiaveDDT As Integer, _
                                                     ByVal ChiaveRigaDDT As Integer)
        Try
            Dim FunzionePegW As New FunzioniPegasoWeb(Login)
            Dim FunzioniOrdV As New FunzioniOrdiniVendita(Login)

            Dim HashErroriOrd As Hashtable = HashControlli(TipoBloccoMov.ConsegneParzialiOrd)
            Dim HashErroriNewRow As Hashtable = HashControlli(TipoBloccoMov.ConsegneParzialiRow)
            Dim HashWrnOrd As Hashtable = HashControlli(TipoBloccoMov.WarningConsegneParzialiOrd)

            Dim rb As New TelnoVan.TelnoVan.ResultBlk

            Dim TestataDoc As TestataDDTVendita = RecuperaTestataDDTVendita(DBData, DBDataTran, ChiaveDDT)
            If TestataDoc.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataDDTVendita_" & ChiaveDDT)
            End If

            Dim ElementoAdd As String = TestataDoc.IntestatarioOriginale
            If ElementoAdd <> "" Then
                Dim FunzioniElem As New FunzioniElementi(Login)
                Dim ParametriFinanziari As FunzioniElementi.ParametriFinanziari = _
                    FunzioniElem.PrelevaAnagraficaParametriFinanziariDaElemento(DBData, DBDataTran, ElementoAdd)
                If ParametriFinanziari.BlkCnsParRow <> TipoBloccoMov.NessunBlocco OrElse _
                                    ParametriFinanziari.BlkCnsParOrd <> TipoBloccoMov.NessunBlocco Then
                    Dim RigaDDT As FunzioniDDTVendita.RigaDDT
                    ' A row key of zero or less means the DDT row was not found, and the check
                    ' ends in the Catch.
                    RigaDDT = RecuperaRigaDDTVendita(DBData, DBDataTran, ChiaveRigaDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    If RigaDDT.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRigaDDTVendita_" & ChiaveRigaDDT)
                    End If

                    ' Deleting a row that is not linked to an order cannot change any order
                    ' delivery, so nothing is checked.
                    If RigaDDT.ChiaveRigaOrdine > 0 Then
                        Dim RigaOrdine As FunzioniOrdiniVendita.RigaOrdine
                        RigaOrdine = FunzioniOrdV.RecuperaRigaOrdineVendita(DBData, DBDataTran, RigaDDT.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                        If RigaOrdine.Chiave <= 0 Then
                            Throw New Exception("Er_RecuperaRIgaOrdineVendita_" & RigaDDT.ChiaveRigaOrdine)
                        End If

                        ' Only the order-level block matters for a deletion. A row-level block
                        ' alone produces no entry.
                        If ParametriFinanziari.BlkCnsParOrd <> TipoBloccoMov.NessunBlocco Then
                            Dim sSQL As String
                            ' Collects the order rows of the same order that other rows of this
                            ' DDT draw from, leaving out the order row of the row being deleted.
                            sSQL = "SELECT DISTINCT CHIAVERIGAORDINE FROM dt_ddtven_rows WHERE CHIAVEDDT=" & ChiaveDDT & " AND CHIAVEORDINE=" & RigaOrdine.ChiaveOrdine
                            Dim myCommand As New OdbcCommand(sSQL, DBData, DBDataTran)
                            Dim MyReader As OdbcDataReader = myCommand.ExecuteReader
                            Dim RigheScaricate As New ArrayList

                            While MyReader.Read
                                If MyReader("CHIAVERIGAORDINE") <> RigaOrdine.Chiave Then
                                    RigheScaricate.Add(MyReader("CHIAVERIGAORDINE"))
                                End If
                            End While
                            MyReader.Close()

                            ' If no other row of this DDT draws from the order, deleting the row
                            ' removes the order from the DDT entirely, and no partial delivery is
                            ' reported.
                            If RigheScaricate.Count > 0 Then
                                sSQL = "SELECT CHIAVEORDINE,CHIAVE,NUMEROORDINE,ORDINAMENTO FROM dt_ordven_rows WHERE CHIAVEORDINE=" & _
                                    RigaOrdine.ChiaveOrdine & " AND TIPORIGA IN (" & _
                                    1 & "," & 5 & ")"
                                myCommand = New OdbcCommand(sSQL, DBData, DBDataTran)
                                MyReader = myCommand.ExecuteReader

                                ' Each row of type 1 or 5 of the order that the remaining DDT rows
                                ' do not cover means the order would stay partly delivered after
                                ' the deletion.
                                While MyReader.Read
                                    ' Se hash contiene chiaveordine, già trattata
                                    If Not HashWrnOrd.ContainsKey("CO_" & MyReader("CHIAVEORDINE")) AndAlso _
                                            Not HashErroriOrd.ContainsKey("CO_" & MyReader("CHIAVEORDINE")) AndAlso _
                                            Not HashErroriNewRow.ContainsKey("CO_" & MyReader("CHIAVEORDINE")) Then
                                        ' Se la chiave è già stata scaricata nelle consegne in transito, non la controllo, perchè la controllo con la riga precedente
                                        If Not RigheScaricate.Contains(MyReader("CHIAVE")) Then

                                            rb.Parametri = MyReader("NUMEROORDINE")
                                            rb.Nota = ParametriFinanziari.NotaBlk
                                            rb.Messaggi = ""
                                            ' For a deletion, closed and open order blocks are
                                            ' treated alike: both ask for confirmation with
                                            ' ba_cnsparord, and reading continues.
                                            If ParametriFinanziari.BlkCnsParOrd = TipoBloccoMov.BloccoChiuso OrElse ParametriFinanziari.BlkCnsParOrd = TipoBloccoMov.BloccoAperto Then
                                                rb.Messaggi = "ba_cnsparord"
                                                'Chiedo conferma
                                                HashWrnOrd.Add("CO_" & MyReader("CHIAVEORDINE"), rb.Clone)
                                            Else
                                                ' Hash ok
                                                HashErroriOrd.Add("CO_" & MyReader("CHIAVEORDINE"), rb.Clone)
                                            End If
                                        End If
                                    End If
                                End While
                                MyReader.Close()
                            End If
                        End If
                    End If
                End If

            End If
            HashControlli.Item(TipoBloccoMov.ConsegneParzialiOrd) = HashErroriOrd
            HashControlli.Item(TipoBloccoMov.WarningConsegneParzialiOrd) = HashWrnOrd
            HashControlli.Item(TipoBloccoMov.ConsegneParzialiRow) = HashErroriNewRow
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            HashControlli = New Hashtable
            Dim CoreRb As New TelnoVan.TelnoVan.ResultBlk
            CoreRb.Messaggi = "er_controllablocchi"
            Dim ArrErrore As New ArrayList
            ArrErrore.Add(CoreRb)
            HashControlli.Item(TipoBloccoMov.ErroreGenerico) = ArrErrore
        End Try
    End Sub

    ''' <summary>
    ''' Runs the overload that takes a connection and a transaction inside its own connection and
    ''' transaction. It returns True only after a commit; any failure is rolled back, logged, and
    ''' reported as False.
    ''' </summary>
    Public Function ModificaPreparazioneDDtVendita(ByVal KDdt As Integer, ByVal Utente As String, ByVal Data As Integer) As Boolean
        Dim DBData As New odbc.OdbcConnection
        Dim dbDataTran As odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The transaction is opened before the inner call so that all of that call's work
            ' commits or rolls back as one unit.
            dbDataTran = DBData.BeginTransaction

            ' A False result is turned into an exception so that it follows the same rollback path
            ' as a thrown error.
            If Not ModificaPreparazioneDDtVendita(DBData, dbDataTran, KDdt, Utente, Data) Then
                Throw New Exception("er_ModificaPreparazioneDDtVendita_" & KDdt)
            End If

            ' The commit happens before the close, so on success nothing is left pending on the
            ' connection.
            dbDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' dbDataTran is still Nothing when Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If Not dbDataTran Is Nothing Then
                dbDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' The Finally block closes the connection on the failure paths. On success it was
            ' already closed, so the State check skips a second Close.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

End Class
