' Reads and writes the packaging component rows of sales order lines, which are stored in table
' dt_ordven_rows_imb, and assigns a packaging group to an order line. Most operations come in
' three overloads. One opens its own connection from Login.DBAziendaString. One takes an open
' connection and passes Nothing as the transaction. The last takes a connection plus an optional
' transaction and does the actual work, so callers can chain several steps inside one transaction.
' Read methods fill a DataTable and map each row to an ImballoRigaOrdine through
' RiempiStrutturaImballoRigaOrdine. Write methods own a transaction when they open the connection
' themselves, committing only on success. Failures are logged through Utility.LogRecord and
' reported as Nothing, an empty structure or False rather than rethrown.
Imports System.Data.Odbc

Imports Ionic.Zip

Imports System.Collections.Generic

Imports System.Math
Imports System.Web.UI
Imports System.Web
Partial Public Class FunzioniOrdiniVendita

#Region "GRUPPO IMBALLI"

    ''' <summary>
    ''' riempie una struttura di tipo ImballoRigaOrdine con gli elementi passati
    '''</summary>
    ''' <param name="RigheDati">struttura dati risultato dell'interrogazione su db</param>
    Private Function RiempiStrutturaImballoRigaOrdine(ByVal RigheDati As System.Collections.IEnumerator) As ImballoRigaOrdine
        ' Expects the enumerator to be already positioned on a row by MoveNext, and reads Current
        ' as a DataRow indexed by column name. Any conversion failure is caught and yields
        ' Nothing, for example a null numeric column, since CInt and CDec reject DBNull. Callers
        ' that add the result to a list can therefore hold Nothing entries.
        Try
            Dim objImb As New ImballoRigaOrdine

            objImb.Chiave = CInt(RigheDati.Current("CHIAVE"))
            objImb.ChiaveRigaOrdine = CInt(RigheDati.Current("CHIAVERIGAORDINE"))
            objImb.ChiaveOrdine = CInt(RigheDati.Current("CHIAVEORDINE"))
            objImb.ChiaveImballo = CInt(RigheDati.Current("CHIAVEIMBALLO"))
            objImb.CodiceGruppoImballi = CStr(RigheDati.Current("CODICEGRUPPOIMBALLI"))
            objImb.CodiceComponente = CStr(RigheDati.Current("CODICECOMPONENTE"))
            objImb.Magazzino = CStr(RigheDati.Current("MAGAZZINO"))
            objImb.UM = CStr(RigheDati.Current("UM"))
            objImb.QuantitaImballi = CDec(RigheDati.Current("QUANTITAIMBALLI"))
            objImb.CapacitaImballo = CDec(RigheDati.Current("CAPACITAIMBALLO"))
            objImb.QuantitaAssegnata = CDec(RigheDati.Current("QUANTITAASSEGNATA"))
            ' Appending an empty string turns a null field into "" before Trim, so a null or
            ' unknown code falls to Case Else. Example: " S " trims to "S" and maps to Spedizione,
            ' while "X" or a blank value maps to NonGestito.
            Select Case (RigheDati.Current("SCARICOCOMPONENTE") & "").trim
                Case "V"
                    objImb.ScaricoComponente = PWKernel.FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento
                Case "S"
                    objImb.ScaricoComponente = PWKernel.FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Spedizione
                Case "N"
                    objImb.ScaricoComponente = PWKernel.FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito
                Case Else
                    objImb.ScaricoComponente = PWKernel.FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito
            End Select
            ' CInt rounds a fractional stored value to the nearest integer rather than truncating
            ' it, and a null value throws, which makes the whole row return Nothing.
            objImb.MultiploArrotondamento = CInt(RigheDati.Current("MULTIPLOARROTONDAMENTO"))

            Select Case (RigheDati.Current("TIPOCOMPONENTE") & "").trim
                Case "E"
                    objImb.TipoComponente = PWKernel.FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno
                Case "I"
                    objImb.TipoComponente = PWKernel.FunzioniAnagrafiche.TipoComponenteGruppoImballi.Interno
                Case "N"
                    objImb.TipoComponente = PWKernel.FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito
                Case Else
                    objImb.TipoComponente = PWKernel.FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito
            End Select
            objImb.QuantitaUtilizzata = CDec(RigheDati.Current("QUANTITAUTILIZZATA"))
            ' Saldato is set only when the column holds non-blank text; a null or blank value
            ' leaves the structure's default. Boolean.Parse accepts only True or False (any case,
            ' surrounding spaces allowed), so a value such as 1 or S throws and the whole row
            ' comes back as Nothing.
            If ((RigheDati.Current("SALDATO") & "").trim <> "") Then
                objImb.Saldato = Boolean.Parse(RigheDati.Current("SALDATO"))
            End If
            ' Unlike the two mappings above, this one has no Case Else: a blank or unrecognised
            ' code leaves ModalitaUtilizzo at the value a new ImballoRigaOrdine starts with.
            Select Case (RigheDati.Current("MODALITAUTILIZZO") & "").TRIM
                Case "V"
                    objImb.ModalitaUtilizzo = PWKernel.FunzioniProdotti.ModalitaUtilizzoImballo.PerVendita
                Case "P"
                    objImb.ModalitaUtilizzo = PWKernel.FunzioniProdotti.ModalitaUtilizzoImballo.PerProduzione
                Case "T"
                    objImb.ModalitaUtilizzo = PWKernel.FunzioniProdotti.ModalitaUtilizzoImballo.PerContoLavoro
                Case "F"
                    objImb.ModalitaUtilizzo = PWKernel.FunzioniProdotti.ModalitaUtilizzoImballo.PerFornitura
                Case "Z"
                    objImb.ModalitaUtilizzo = PWKernel.FunzioniProdotti.ModalitaUtilizzoImballo.PerVenditaProduz
                Case "C"
                    objImb.ModalitaUtilizzo = PWKernel.FunzioniProdotti.ModalitaUtilizzoImballo.PerContoLavoroProduz
                Case "A"
                    objImb.ModalitaUtilizzo = PWKernel.FunzioniProdotti.ModalitaUtilizzoImballo.PerAll
            End Select
            ' The requirement date is stored and converted as an integer, not a Date, so the
            ' column must hold a value CInt can convert.
            objImb.DataFabbisogno = CInt(RigheDati.Current("DATAFABBISOGNO"))

            Return objImb
        Catch ex As Exception
            'non gestita eccezione
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' recupera la struttura degli imballi di una riga ordine
    ''' </summary>
    ''' <param name="ChiaveRiga">chiave riga ordine</param>
    ''' <returns>lista degli imballi</returns> 
    Public Function RecuperaImballiRigaOrdine(ByVal ChiaveRiga As Integer) As System.Collections.ArrayList
        'apertura db
        Dim DBdata As New OdbcConnection
        ' Opens a dedicated connection, delegates with no transaction and closes it. The Finally
        ' block closes the connection when Open or the delegated call threw before the explicit
        ' Close was reached.
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'chiamata alla funzione
            Dim Dati As System.Collections.ArrayList = RecuperaImballiRigaOrdine(DBdata, Nothing, ChiaveRiga)

            DBdata.Close()

            Return Dati
        Catch ex As Exception
            'non gestita eccezione
            Utility.LogRecord(ex, Login.Utente)
            ' On failure this returns Nothing, so callers must tell Nothing (an error) apart from
            ' an empty list (a line with no packaging rows).
            Return Nothing
        Finally
            If Not (DBdata.State = ConnectionState.Closed) Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' recupera la struttura degli imballi di una riga ordine
    ''' </summary>
    ''' <param name="ChiaveRiga">chiave riga ordine</param>
    ''' <returns>lista degli imballi</returns> 
    Public Function RecuperaImballiRigaOrdine(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer) As System.Collections.ArrayList
        ' Delegates to the transactional overload with Nothing as the transaction, so the query
        ' runs on the caller's connection outside any transaction.
        Try

            Return RecuperaImballiRigaOrdine(DBdata, Nothing, ChiaveRiga)
        Catch ex As Exception
            'non gestita eccezione
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' recupera la struttura degli imballi di una riga ordine
    ''' </summary>
    ''' <param name="ChiaveRiga">chiave riga ordine</param>
    ''' <returns>lista degli imballi</returns> 
    Public Function RecuperaImballiRigaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer) As System.Collections.ArrayList
        Try

            Dim result As New ArrayList

            Dim sql As String
            ' The key is concatenated into the SQL as an integer. Rows are ordered by packaging
            ' key and then by row key, so all components of one packaging come out together, in
            ' key order.
            sql = "SELECT * FROM dt_ordven_rows_imb WHERE CHIAVERIGAORDINE=" & ChiaveRiga
            sql &= " ORDER BY CHIAVEIMBALLO,CHIAVE"

            Dim dbCmd As OdbcCommand = Nothing
            ' A command on a connection with a pending local transaction must be enlisted in that
            ' transaction, so the transaction is attached only when one was supplied.
            If (DBdataTran Is Nothing) Then
                dbCmd = New OdbcCommand(sql, DBdata)
            Else
                dbCmd = New OdbcCommand(sql, DBdata, DBdataTran)
            End If
            Dim dbDataAdapter As New OdbcDataAdapter(dbCmd)
            Dim dbDataTable As New DataTable
            Dim RigheDati As IEnumerator

            ' Fill loads the whole result into memory before any conversion, so no data reader
            ' stays open on the shared connection while rows are mapped.
            dbDataAdapter.Fill(dbDataTable)
            RigheDati = dbDataTable.Rows.GetEnumerator

            ' Produces one structure per row in query order; a line with no rows gives an empty
            ' list.
            While RigheDati.MoveNext
                result.Add(RiempiStrutturaImballoRigaOrdine(RigheDati))
            End While

            Return result
        Catch ex As Exception
            'non gestita eccezione
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' recupera l'imballo con chiave indicata su db
    ''' </summary>
    ''' <param name="ChiaveImballo">chiave riga imballi da recuperare</param>
    ''' <returns>struttura riga imballi</returns> 
    Public Function RecuperaComponenteImballoRigaOrdine(ByVal ChiaveImballo As Integer) As ImballoRigaOrdine
        'apertura db
        Dim DBdata As New OdbcConnection
        ' On failure this overload returns a new default ImballoRigaOrdine instead of Nothing. A
        ' null check alone therefore does not reveal an error; callers must inspect the returned
        ' fields.
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'chiamata alla funzione
            Dim Dati As ImballoRigaOrdine = RecuperaComponenteImballoRigaOrdine(DBdata, Nothing, ChiaveImballo)

            DBdata.Close()

            Return Dati
        Catch ex As Exception
            'non gestita eccezione
            Utility.LogRecord(ex, Login.Utente)
            Return New ImballoRigaOrdine
        Finally
            If Not (DBdata.State = ConnectionState.Closed) Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' recupera l'imballo con chiave indicata su db
    ''' </summary>
    ''' <param name="ChiaveImballo">chiave riga imballi da recuperare</param>
    ''' <returns>struttura riga imballi</returns> 
    Public Function RecuperaComponenteImballoRigaOrdine(ByRef DBdata As OdbcConnection, ByVal ChiaveImballo As Integer) As ImballoRigaOrdine
        Try

            ' Runs the lookup on the caller's connection without a transaction and keeps the same
            ' empty-structure result on failure.
            Return RecuperaComponenteImballoRigaOrdine(DBdata, Nothing, ChiaveImballo)
        Catch ex As Exception
            'non gestita eccezione
            Utility.LogRecord(ex, Login.Utente)
            Return New ImballoRigaOrdine
        End Try
    End Function

    ''' <summary>
    ''' recupera l'imballo con chiave indicata su db
    ''' </summary>
    ''' <param name="ChiaveImballo">chiave riga imballi da recuperare</param>
    ''' <returns>struttura riga imballi</returns> 
    Public Function RecuperaComponenteImballoRigaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveImballo As Integer) As ImballoRigaOrdine
        Try
            ' Starts as a default instance, so a key that matches no row returns it unchanged
            ' rather than Nothing.
            Dim result As New ImballoRigaOrdine

            Dim sql As String
            ' CHIAVE identifies a single component row, so at most one match is expected.
            sql = "SELECT * FROM dt_ordven_rows_imb WHERE CHIAVE=" & ChiaveImballo

            Dim dbCmd As OdbcCommand = Nothing
            If (DBdataTran Is Nothing) Then
                dbCmd = New OdbcCommand(sql, DBdata)
            Else
                dbCmd = New OdbcCommand(sql, DBdata, DBdataTran)
            End If
            Dim dbDataAdapter As New OdbcDataAdapter(dbCmd)
            Dim dbDataTable As New DataTable
            Dim RigheDati As IEnumerator

            dbDataAdapter.Fill(dbDataTable)
            RigheDati = dbDataTable.Rows.GetEnumerator

            ' Each row overwrites result, so if several rows matched, the last one wins. If the
            ' mapping fails, result becomes Nothing and that is what gets returned.
            While RigheDati.MoveNext
                result = RiempiStrutturaImballoRigaOrdine(RigheDati)
            End While

            Return result
        Catch ex As Exception
            'non gestita eccezione
            Utility.LogRecord(ex, Login.Utente)
            Return New ImballoRigaOrdine
        End Try
    End Function

    ''' <summary>
    ''' recupera la lista dei componenti di un imballo
    ''' </summary>
    ''' <param name="ChiaveImballo">chiave imballo</param>
    ''' <returns>lista componenti</returns> 
    Public Function RecuperaListaComponentiImballoRigaOrdine(ByVal ChiaveImballo As Integer) As System.Collections.ArrayList
        'apertura db
        Dim DBdata As New OdbcConnection
        ' Same open, delegate and close pattern as the other self-connecting readers; the Finally
        ' block releases the connection on every path.
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'chiamata alla funzione
            Dim Dati As System.Collections.ArrayList = RecuperaListaComponentiImballoRigaOrdine(DBdata, Nothing, ChiaveImballo)

            DBdata.Close()

            Return Dati
        Catch ex As Exception
            'non gestita eccezione
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not (DBdata.State = ConnectionState.Closed) Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' recupera la lista dei componenti di un imballo
    ''' </summary>
    ''' <param name="ChiaveImballo">chiave imballo</param>
    ''' <returns>lista componenti</returns> 
    Public Function RecuperaListaComponentiImballoRigaOrdine(ByRef DBdata As OdbcConnection, ByVal ChiaveImballo As Integer) As System.Collections.ArrayList
        Try

            ' Uses the caller's connection with no transaction and passes on the Nothing result on
            ' failure.
            Return RecuperaListaComponentiImballoRigaOrdine(DBdata, Nothing, ChiaveImballo)
        Catch ex As Exception
            'non gestita eccezione
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' recupera la lista dei componenti di un imballo
    ''' </summary>
    ''' <param name="ChiaveImballo">chiave imballo</param>
    ''' <returns>lista componenti</returns> 
    Public Function RecuperaListaComponentiImballoRigaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveImballo As Integer) As System.Collections.ArrayList
        Try
            Dim result As New ArrayList

            Dim sql As String
            ' Filters by packaging key, so every component row of that packaging is returned
            ' whatever order line it belongs to. Within this filter CHIAVEIMBALLO is constant, so
            ' CHIAVE alone decides the sequence.
            sql = "SELECT * FROM dt_ordven_rows_imb WHERE CHIAVEIMBALLO=" & ChiaveImballo
            sql &= " ORDER BY CHIAVEIMBALLO,CHIAVE"

            Dim dbCmd As OdbcCommand = Nothing
            If (DBdataTran Is Nothing) Then
                dbCmd = New OdbcCommand(sql, DBdata)
            Else
                dbCmd = New OdbcCommand(sql, DBdata, DBdataTran)
            End If
            Dim dbDataAdapter As New OdbcDataAdapter(dbCmd)
            Dim dbDataTable As New DataTable
            Dim RigheDati As IEnumerator

            dbDataAdapter.Fill(dbDataTable)
            RigheDati = dbDataTable.Rows.GetEnumerator

            While RigheDati.MoveNext
                ' A row that fails to map adds a Nothing entry instead of stopping the loop.
                result.Add(RiempiStrutturaImballoRigaOrdine(RigheDati))
            End While

            Return result
        Catch ex As Exception
            'non gestita eccezione
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' ricalcola il gruppo imballi della riga ordine
    ''' </summary>
    ''' <returns>TRUE or FALSE</returns>
    ''' <param name="ChiaveRigaOrdine">chiave riga ordine</param>
    Public Function RicalcolaGruppoImballiRigaOrdine(ByVal ChiaveRigaOrdine As Integer) As Boolean
        ' apertura db
        Dim DBdata As New OdbcConnection
        ' Declared outside Try so the Catch block can roll back. It stays Nothing if the failure
        ' happens before BeginTransaction, and in that case no rollback is attempted.
        Dim Transazione As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The recalculation runs inside one transaction. Because the inner overload reports
            ' failure as False instead of throwing, that result is turned into an exception so
            ' control reaches the rollback path.
            Transazione = DBdata.BeginTransaction

            ' chiamata alla funzione
            If (Not RicalcolaGruppoImballiRigaOrdine(DBdata, Transazione, ChiaveRigaOrdine)) Then Throw New Exception("er_RicalcolaGruppoImballiRigaOrdine")

            ' commit
            Transazione.Commit()

            ' Closed explicitly after the commit; the Finally block covers the paths that skip
            ' this line.
            DBdata.Close()

            Return True
        Catch ex As Exception
            ' rollback
            If (Not Transazione Is Nothing) Then Transazione.Rollback()

            'non gestita eccezione
            Utility.LogRecord(ex, Login.Utente)
            ' By this point any started transaction has been rolled back, so False means no change
            ' from the recalculation was kept.
            Return False
        Finally
            If Not (DBdata.State = ConnectionState.Closed) Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' ricalcola il gruppo imballi della riga ordine
    ''' </summary>
    ''' <returns>TRUE or FALSE</returns>
    ''' <param name="ChiaveRigaOrdine">chiave riga ordine</param>
    Public Function RicalcolaGruppoImballiRigaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaOrdine As Integer) As Boolean
        ' Picks the first packaging rule for the line's product and customer whose mode is
        ' PerNonDefinito, PerVendita, PerVenditaProduz or PerAll and whose group code is non-blank, then
        ' inserts that group for the full line quantity.
        Try
            ' Product packaging rules are read with the same connection and transaction, so the
            ' lookup runs inside the caller's transaction.
            Dim objFunzioniProdotti As New FunzioniProdotti(Login)

            Dim objRigaOrdine As RigaOrdine
            ' recupera riga ordine
            objRigaOrdine = RecuperaRigaOrdineVendita(DBdata, DBdataTran, ChiaveRigaOrdine, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A line key of zero or below is taken as a failed lookup. The exception is logged and
            ' the method returns False, which the single-argument overload turns into a rollback.
            If objRigaOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVendita_" & ChiaveRigaOrdine)

            Dim objFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim objCausaleVen As PWKernel.FunzioniAnagrafiche.CausaleVendita
            objCausaleVen = objFunzioniAnagrafiche.RecuperaCausaleVendita(DBdata, DBdataTran, objRigaOrdine.CausaleVendita)
            ' The line's sales reason must resolve to a record with a non-blank code. That record
            ' is passed to the insert together with the loaded line.
            If If(objCausaleVen.Codice, "").Trim = "" Then Throw New Exception("er_objCausaleVen_" & objRigaOrdine.CausaleVendita)

            ' The whole line quantity becomes the assigned quantity of the group. The forced group
            ' quantity is passed as 0.
            Dim QtaGruppoImballi As Decimal = objRigaOrdine.Quantita
            Dim Calcolato As Boolean = False

            Dim objListaImballi As ArrayList = objFunzioniProdotti.RecuperaImballiProdotto(DBdata, DBdataTran, objRigaOrdine.Prodotto, objRigaOrdine.CodiceCliente, False)
            Dim objP As FunzioniProdotti.ImballoProdotto
            For Each objP In objListaImballi
                ' Example: take the rules, in list order, PerProduzione with group G1, PerVendita
                ' with a blank group, and PerAll with group G2. The first fails the mode test and
                ' the second fails the blank-group test, so G2 is inserted with mode PerAll and
                ' the loop stops.
                If (objP.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerNonDefinito OrElse objP.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerVendita OrElse objP.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerVenditaProduz OrElse objP.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerAll) AndAlso If(objP.GruppoImballo, "").Trim <> "" Then
                    ' trovato gruppo imballi by rule prodotto/cliente/ragruppamento
                    If (Not InserisciGruppoImballiRigaOrdine(DBdata, DBdataTran, objRigaOrdine, objP.GruppoImballo, QtaGruppoImballi, 0, objP.ModalitaUtilizzo, objCausaleVen)) Then Throw New Exception("er_InserisciGruppoImballiRigaOrdine")
                    Calcolato = True
                    Exit For
                End If
            Next

            ' True is returned whether or not a rule matched. A line with no eligible rule
            ' therefore gets no group but still reports success, and only a failed lookup or
            ' insert gives False.
            Return True
        Catch ex As Exception
            'non gestita eccezione
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' inserisce il gruppo imballi per la riga ordine specificata
    ''' </summary>
    ''' <returns>TRUE or FALSE</returns>
    ''' <param name="ChiaveOrdine">chiave ordine</param>
    ''' <param name="ChiaveRigaOrdine">chiave riga ordine</param>
    ''' <param name="CodiceGruppoImballi">codice gruppo imballi da inserire</param>
    ''' <param name="ModalitaUtilizzo">modalita utilizzo imballo</param>
    Public Function InserisciGruppoImballiRigaOrdine(ByVal ChiaveRigaOrdine As Integer, _
                                                     ByVal ChiaveOrdine As Integer, _
                                                     ByVal CodiceGruppoImballi As String, _
                                                     ByVal QuantitaAssegnata As Decimal, _
                                                     ByVal ForzaQuantitaGruppoImballi As Decimal, _
                                                     ByVal ModalitaUtilizzo As PWKernel.FunzioniProdotti.ModalitaUtilizzoImballo) As Boolean
        'apertura db
        Dim DBdata As New OdbcConnection
        ' Kept outside Try so the Catch block can roll back a transaction that was started before
        ' the failure.
        Dim Transazione As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' Same transaction pattern as the recalculation: commit only when the inner overload
            ' returns True; otherwise throw, roll back and return False.
            Transazione = DBdata.BeginTransaction

            'chiamata alla funzione
            If (Not InserisciGruppoImballiRigaOrdine(DBdata, Transazione, ChiaveRigaOrdine, ChiaveOrdine, CodiceGruppoImballi, QuantitaAssegnata, ForzaQuantitaGruppoImballi, ModalitaUtilizzo)) Then Throw New Exception("er_InserisciGruppoImballiRigaOrdine")

            'commit
            Transazione.Commit()

            ' Closed after the commit; the Finally block closes the connection when an exception
            ' skipped this line.
            DBdata.Close()

            Return True
        Catch ex As Exception
            'rollback
            If Not (Transazione Is Nothing) Then Transazione.Rollback()
            'non gestita eccezione
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not (DBdata.State = ConnectionState.Closed) Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' inserisce il gruppo imballi per la riga ordine specificata
    ''' </summary>
    ''' <returns>TRUE or FALSE</returns>
    ''' <param name="ChiaveRigaOrdine">chiave riga ordine</param>
    ''' <param name="ChiaveOrdine">chiave ordine</param>
    ''' <param name="CodiceGruppoImballi">codice gruppo imballi da inserire</param>
    ''' <param name="ModalitaUtilizzo">modalita utilizzo imballo</param>
    Public Function InserisciGruppoImballiRigaOrdine(ByRef DBdata As OdbcConnection, _
                                                     ByRef DBdataTran As OdbcTransaction, _
                                                     ByVal ChiaveRigaOrdine As Integer, _
                                                     ByVal ChiaveOrdine As Integer, _
                                                     ByVal CodiceGruppoImballi As String, _
                                                     ByVal QuantitaAssegnata As Decimal, _
                                                     ByVal ForzaQuantitaGruppoImballi As Decimal, _
                                                     ByVal ModalitaUtilizzo As PWKernel.FunzioniProdotti.ModalitaUtilizzoImballo) As Boolean
        ' Loads the order line by ChiaveRigaOrdine and its sales reason on the caller's connection
        ' and transaction, then delegates to the overload that takes the loaded objects.
        Try
            Dim objFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim objRigaOrdine As RigaOrdine
            ' recupera riga ordine
            objRigaOrdine = RecuperaRigaOrdineVendita(DBdata, DBdataTran, ChiaveRigaOrdine, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' Applies the same guards as the recalculation: a missing line or a sales reason with
            ' a blank code ends in a logged False, and nothing is inserted.
            If objRigaOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVendita_" & ChiaveRigaOrdine)

            Dim objCausaleVen As PWKernel.FunzioniAnagrafiche.CausaleVendita
            objCausaleVen = objFunzioniAnagrafiche.RecuperaCausaleVendita(DBdata, DBdataTran, objRigaOrdine.CausaleVendita)
            If If(objCausaleVen.Codice, "").Trim = "" Then Throw New Exception("er_objCausaleVen_" & objRigaOrdine.CausaleVendita)


            ' inserisce il gruppo imballi
            If (Not InserisciGruppoImballiRigaOrdine(DBdata, DBdataTran, objRigaOrdine, CodiceGruppoImballi, QuantitaAssegnata, ForzaQuantitaGruppoImballi, ModalitaUtilizzo, objCausaleVen)) Then Throw New Exception("er_InserisciGruppoImballiRigaOrdine_" & ChiaveRigaOrdine)

            Return True
        Catch ex As Exception
            'non gestita eccezione
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function


    ''' <summary>
    ''' Bridges from a loaded line to the overload that takes keys. It takes the line key, the order
    ''' key and DataXAppr from objRigaOrdine and passes them along with the group code, quantities,
    ''' mode and sales reason, all on the caller's connection and transaction.
    ''' </summary>
    Public Function InserisciGruppoImballiRigaOrdine(ByRef DBdata As OdbcConnection, _
                                                     ByRef DBdataTran As OdbcTransaction, _
                                                     ByVal objRigaOrdine As PWKernel.FunzioniOrdiniVendita.RigaOrdine, _
                                                     ByVal CodiceGruppoImballi As String, _
                                                     ByVal QuantitaAssegnata As Decimal, _
                                                     ByVal ForzaQuantitaGruppoImballi As Decimal, _
                                                     ByVal ModalitaUtilizzo As PWKernel.FunzioniProdotti.ModalitaUtilizzoImballo, _
                                                     ByVal objCausaleVen As FunzioniAnagrafiche.CausaleVendita) As Boolean
        Try

            ' inserisce il gruppo imballi
            If (Not InserisciGruppoImballiRigaOrdine(DBdata, DBdataTran, objRigaOrdine.Chiave, objRigaOrdine.ChiaveOrdine, CodiceGruppoImballi, QuantitaAssegnata, ForzaQuantitaGruppoImballi, ModalitaUtilizzo, objRigaOrdine.DataXAppr, objCausaleVen)) Then Throw New Exception("er_InserisciGruppoImballiRigaOrdine_" & objRigaOrdine.Chiave)

            ' Returns True only when the keyed insert reported success. A False from it is logged
            ' here, and it is logged again by the keys overload when the call came through that
            ' path.
            Return True
        Catch ex As Exception
            'non gestita eccezione
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function

#End Region

End Class
