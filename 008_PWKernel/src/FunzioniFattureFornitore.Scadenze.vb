' Reads, rebuilds, inserts and deletes the payment-schedule rows of supplier invoices kept in
' dt_fatfor_scad, and sets the SENTCONTABILITA flag on the invoice header in dt_fatfor_head. Most
' operations come as a pair of overloads. One opens its own connection from Login.DBAziendaString,
' and for writes it also begins a transaction that it commits or rolls back. The other takes the
' caller's connection and transaction, so several steps can share one unit of work. Reads turn
' DataTable rows into ScadenzaFatturaFornitore objects, and the rebuild deletes the old rows
' before inserting instalments computed by FunzioniModalitaPagamento.CalcoloScadenze. Errors are
' logged and turned into Nothing, False or -1 rather than rethrown.
Imports TelnoVan.TelnoVan
Partial Public Class FunzioniFattureFornitore

#Region " Scadenze "


    ''' <summary>
    ''' Maps the row the enumerator currently points at into a new ScadenzaFatturaFornitore. The
    ''' caller must already have called MoveNext and got True. The result set must contain every
    ''' column named here. Any conversion failure is logged and gives Nothing.
    ''' </summary>
    Private Function RiempiStrutturaScadenzaFatturaFornitore(ByVal RigheDati As System.Collections.IEnumerator) As ScadenzaFatturaFornitore
        Dim Scadenza As ScadenzaFatturaFornitore

        Try

            ' Current is typed as Object, so each Current("...") lookup is late-bound and resolved
            ' at run time against the DataRow.
            Scadenza = New ScadenzaFatturaFornitore With {.Chiave = RigheDati.Current("CHIAVE"),
                                       .ChiaveFattura = RigheDati.Current("CHIAVEFATTURA"),
                                       .Tipopagamento = RigheDati.Current("TIPOPAGAMENTO"),
                                       .Importo = RigheDati.Current("IMPORTO"),
                                       .DataScadenza = RigheDati.Current("DATASCADENZA"),
                                       .TipoRata = RigheDati.Current("TIPORATA"),
                                       .Ordine = RigheDati.Current("ORDINE"),
                                       .Nota = RigheDati.Current("NOTA"),
                                       .Segno = RigheDati.Current("SEGNO")}

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Callers do not filter this Nothing, so a failed mapping in the list reader shows up
            ' as a Nothing element.
            Return Nothing
        End Try

        Return Scadenza

    End Function

    ''' <summary>
    ''' Self-contained overload: it opens a connection, reads with no transaction and closes again.
    ''' </summary>
    Public Function RecuperaScadenzaFatturaFornitore(ByVal ChiaveScadenza As Integer) As ScadenzaFatturaFornitore

        Dim DBdata As New Odbc.OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim retval As ScadenzaFatturaFornitore
            retval = RecuperaScadenzaFatturaFornitore(DBdata, Nothing, ChiaveScadenza)

            DBdata.Close()
            Return retval

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Closes the connection when an exception skipped the Close in the Try block.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function


    ''' <summary>
    ''' For callers that already hold an open connection but no transaction.
    ''' </summary>
    Public Function RecuperaScadenzaFatturaFornitore(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveScadenza As Integer) As ScadenzaFatturaFornitore

        Try
            Dim retval As ScadenzaFatturaFornitore
            retval = RecuperaScadenzaFatturaFornitore(DBdata, Nothing, ChiaveScadenza)
            Return retval
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Core single-row reader. The other two overloads end up here.
    ''' </summary>
    Public Function RecuperaScadenzaFatturaFornitore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveScadenza As Integer) As ScadenzaFatturaFornitore

        Try

            ' retval starts as an empty object, so an unknown key returns that empty instance
            ' rather than Nothing. Nothing comes back only on an error. If several rows matched,
            ' the last one read would win.
            Dim retval As New ScadenzaFatturaFornitore
            Dim sqlstring As String
            Dim sqlcommand As Odbc.OdbcCommand
            Dim sqlad As Odbc.OdbcDataAdapter
            Dim dt As DataTable

            sqlstring = "SELECT * FROM dt_fatfor_scad WHERE CHIAVE=" & ChiaveScadenza

            sqlcommand = Nothing

            ' A command run on a connection with a pending transaction must be enlisted in that
            ' transaction, so the transaction is passed whenever one is supplied.
            If DBdataTran Is Nothing Then
                sqlcommand = New Odbc.OdbcCommand(sqlstring, DBdata)
            Else
                sqlcommand = New Odbc.OdbcCommand(sqlstring, DBdata, DBdataTran)
            End If

            sqlad = New Odbc.OdbcDataAdapter(sqlcommand)
            dt = New DataTable


            ' Fill is given an already open connection, so it leaves that connection open for the
            ' caller.
            sqlad.Fill(dt)

            Dim RigheDati As System.Collections.IEnumerator = dt.Rows.GetEnumerator()
            While RigheDati.MoveNext

                retval = RiempiStrutturaScadenzaFatturaFornitore(RigheDati)

            End While

            Return retval

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Self-contained overload of the list reader, using its own short-lived connection.
    ''' </summary>
    Public Function RecuperaListaScadenzeFatturaFornitore(ByVal ChiaveFattura As Integer) As ArrayList

        Dim DBdata As New Odbc.OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim retval As ArrayList
            retval = RecuperaListaScadenzeFatturaFornitore(DBdata, Nothing, ChiaveFattura)

            DBdata.Close()
            Return retval

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Recupera l'elenco scadenzario da una fattura fornitore
    ''' </summary>
    ''' <param name="DBdata">Conessione a database</param>
    ''' <param name="ChiaveFattura">Chiave Fattura</param>
    ''' <returns>Vettore contenente lo scadenzario fornitore</returns>
    Public Function RecuperaListaScadenzeFatturaFornitore(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveFattura As Integer) As ArrayList

        Try

            Return RecuperaListaScadenzeFatturaFornitore(DBdata, Nothing, ChiaveFattura)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Core list reader. It returns an ArrayList of ScadenzaFatturaFornitore in due-date order, and
    ''' ORDINE breaks ties between rows on the same date. An invoice with no rows gives an empty
    ''' list. Nothing is returned only when an exception occurs.
    ''' </summary>
    Public Function RecuperaListaScadenzeFatturaFornitore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveFattura As Integer) As ArrayList

        Try

            Dim retval As New ArrayList
            Dim sqlstring As String
            Dim sqlcommand As Odbc.OdbcCommand
            Dim sqlad As Odbc.OdbcDataAdapter
            Dim dt As DataTable

            sqlstring = "SELECT * FROM dt_fatfor_scad WHERE CHIAVEFATTURA=" & ChiaveFattura & " ORDER BY DATASCADENZA,ORDINE"

            sqlcommand = Nothing

            If DBdataTran Is Nothing Then
                sqlcommand = New Odbc.OdbcCommand(sqlstring, DBdata)
            Else
                sqlcommand = New Odbc.OdbcCommand(sqlstring, DBdata, DBdataTran)
            End If

            sqlad = New Odbc.OdbcDataAdapter(sqlcommand)
            dt = New DataTable

            sqlad.Fill(dt)

            Dim RigheDati As System.Collections.IEnumerator = dt.Rows.GetEnumerator()
            While RigheDati.MoveNext

                ' Adds whatever the mapper returns, including Nothing when a row could not be
                ' converted.
                retval.Add(RiempiStrutturaScadenzaFatturaFornitore(RigheDati))

            End While

            Return retval

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Resetta lo scadenziario multiplo
    ''' </summary>
    Public Function AggiornaScadenzeFatturaFornitore(ByVal ChiaveFattura As Integer) As Boolean

        ' Opens two connections. The transaction is begun on DBDataRead, and that connection is
        ' passed as the write connection (first argument) to the four-argument overload. DBdata,
        ' which has no transaction, is passed as its lookup connection.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBDataRead As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()

            ' Every delete and insert of the rebuild runs inside this transaction, so a failure
            ' part-way leaves the old schedule intact.
            DBdataTran = DBDataRead.BeginTransaction

            If Not AggiornaScadenzeFatturaFornitore(DBDataRead, DBdataTran, DBdata, ChiaveFattura) Then Throw New Exception("er_AggiornaScadenzeFatturaFornitore")

            DBdataTran.Commit()
            DBDataRead.Close()
            DBdata.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Undoes the deletion and any rows already inserted before the failure.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function


    ''' <summary>
    ''' Permette l'aggiornamento dello scadenzario
    ''' </summary>
    ''' <param name="DBdata">Connessione secondaria</param>
    ''' <param name="ChiaveFattura">Chiave fattura</param>
    Public Function AggiornaScadenzeFatturaFornitore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveFattura As Integer) As Boolean

        ' The caller supplies the write connection and its transaction and stays the owner of
        ' both. This overload neither commits nor rolls back. It only opens a separate connection
        ' for the lookup reads, which therefore run outside the caller's transaction.
        Dim DBDataReadConnection As New Odbc.OdbcConnection

        Try

            DBDataReadConnection.ConnectionString = Login.DBAziendaString
            DBDataReadConnection.Open()

            If Not AggiornaScadenzeFatturaFornitore(DBdata, DBdataTran, DBDataReadConnection, ChiaveFattura) Then Throw New Exception("er_AggiornaScadenzeFatturaFornitore")

            DBDataReadConnection.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBDataReadConnection.State <> ConnectionState.Closed Then DBDataReadConnection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Permette l'aggiornamento dello scadenzario
    ''' </summary>
    ''' <param name="DBdata">Connessione di scrittura</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="DBDataRead">Connessione di lettura</param>
    ''' <param name="ChiaveFattura">Chiave fattura</param>
    Public Function AggiornaScadenzeFatturaFornitore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBDataRead As Odbc.OdbcConnection, ByVal ChiaveFattura As Integer) As Boolean

        ' The order is: load the header, delete the existing schedule, resolve the lookups, then
        ' compute and insert. The delete comes before the lookups, so a False return can leave
        ' rows already deleted in the transaction. The caller must then roll back.
        Try
            Dim TestataFattura As TestataFatturaFornitore
            Dim Anagrafiche As FunzioniAnagrafiche

            ' The header is read on the write connection inside the transaction, so it sees
            ' changes made earlier in the same unit of work.
            TestataFattura = RecuperaTestataFatturaFornitore(DBdata, DBdataTran, ChiaveFattura)

            ' A key of zero or less is taken to mean the header was not found.
            If TestataFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaFornitore")

            ' Deleting first makes the rebuild a replacement rather than an append. It also lets
            ' CounterRate restart at 1.
            If Not EliminaScadenzeFatturaFornitore(DBdata, DBdataTran, ChiaveFattura) Then Throw New Exception("er_EliminaScadenzeFatturaFornitore_" & ChiaveFattura)

            Anagrafiche = New FunzioniAnagrafiche(Login)

            Dim CAC As FunzioniAnagrafiche.CausaleAcquisto
            CAC = Anagrafiche.RecuperaCausaleAcquisto(DBDataRead, TestataFattura.Causale)
            ' Concatenating an empty string turns a Nothing code into "" before Trim, so a missing
            ' causale raises this named error instead of a null reference.
            If (CAC.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleAcquisto_" & TestataFattura.Causale)

            Dim ModPag As New FunzioniModalitaPagamento(Login)
            Dim ModalitaPagamento As FunzioniModalitaPagamento.ModalitaPagamento
            ModalitaPagamento = ModPag.RecuperaModalitaPagamento(DBDataRead, TestataFattura.ModalitaPagamento, False)
            ' A payment mode with an empty code is treated as not found. The boolean argument
            ' passed to the lookup is False.
            If (ModalitaPagamento.Codice & "").Trim = "" Then Throw New Exception("er_ModalitaPagamento_" & TestataFattura.ModalitaPagamento)

            Dim Elementi As New FunzioniElementi(Login)
            Dim ParametriFinanziari As FunzioniElementi.ParametriFinanziari
            ParametriFinanziari = Elementi.PrelevaAnagraficaParametriFinanziariDaElemento(DBDataRead, TestataFattura.CodiceElemento)
            ' The financial parameters come from the invoice's element code, and an empty code
            ' aborts the rebuild.
            If (ParametriFinanziari.Codice & "").Trim = "" Then Throw New Exception("Er_PrelevaAnagraficaParametriFinanziariDaElemento_" & TestataFattura.CodiceElemento)

            'Data su cui calcolare la scadenza della fattura fornitore
            Dim DataCalcoloScad As Integer
            ' Dates are handled as integers. The document date is used unless the payment mode
            ' asks for the competence date.
            DataCalcoloScad = TestataFattura.Data
            If ModalitaPagamento.DataXCalcScad = FunzioniModalitaPagamento.DataXCalcScad.DataCompetenza Then DataCalcoloScad = TestataFattura.DataCompetenza

            ' Schedule rows are generated only for these two invoice types. Any other type returns
            ' True with its schedule simply deleted.
            If TestataFattura.TipoFattura = TipoFatturaFornitore.FatturaFornitore Then
                ' In the call below, the amount to spread is the total minus the advance,
                ' withholding and Enasarco, and the tax is the total taxes minus the split-payment
                ' tax and the net advance tax. For example, ValoreTotale 1220, TotaleAcconto 244
                ' and zero withholding and Enasarco give 976. Totaleimposte 220, TotaleImpAcconto
                ' 44 and no split give 176.
                Dim CounterRate As Integer = 1

                ' Calcolo delle scadenze
                Dim RigheDiScadenza As ArrayList = ModPag.CalcoloScadenze(DBDataRead, DataCalcoloScad, ModalitaPagamento, TestataFattura.ValoreTotale - TestataFattura.TotaleAcconto - TestataFattura.TotRitenuta - TestataFattura.TotEnasarco, TestataFattura.Totaleimposte - TestataFattura.TotaleImpSplit - (TestataFattura.TotaleImpAcconto - TestataFattura.TotaleImpSplitAcconto), ParametriFinanziari, 0, 0)

                ' Se la fattura ha righe di scadenza da inserire le inserisce basandosi su quanto
                ' impostato nel metodo di pagamento.
                If Not RigheDiScadenza Is Nothing Then
                    ' A Nothing or empty instalment list inserts nothing, and the method still
                    ' returns True.
                    If RigheDiScadenza.Count > 0 Then

                        For Each RigaDiScadenza As FunzioniModalitaPagamento.Scadenza In RigheDiScadenza

                            ' Gestione di una nota di credito con importo negativo
                            If CAC.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCreditoFornitore OrElse CAC.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCredFornitoreServizi Then
                                ' For both credit-note causali the stored amount is the negated
                                ' sum of instalment and VAT, with sign "-". For example,
                                ' ValoreRata 400 and ValoreIva 88 store -488. The note is always
                                ' left empty.
                                If InserisciScadenzaFatturaFornitore(DBdata, DBdataTran, ChiaveFattura, RigaDiScadenza.TipologiaPagamento, Decimal.Add(RigaDiScadenza.ValoreRata, RigaDiScadenza.ValoreIva) * -1, RigaDiScadenza.DataScadenza, RigaDiScadenza.Descrizione, CounterRate, "", "-") <= 0 Then Throw New Exception("er_InserisciScadenzaFatturaFornitore")
                            Else
                                ' Ordinary invoices store the positive sum with sign "+". An
                                ' insert result of zero or less, the -1 failure value, aborts the
                                ' whole rebuild.
                                If InserisciScadenzaFatturaFornitore(DBdata, DBdataTran, ChiaveFattura, RigaDiScadenza.TipologiaPagamento, Decimal.Add(RigaDiScadenza.ValoreRata, RigaDiScadenza.ValoreIva), RigaDiScadenza.DataScadenza, RigaDiScadenza.Descrizione, CounterRate, "", "+") <= 0 Then Throw New Exception("er_InserisciScadenzaFatturaFornitore")
                            End If

                            ' ORDINE numbers the instalments 1, 2, 3 and so on, in the order
                            ' CalcoloScadenze returned them.
                            CounterRate += 1

                        Next

                    End If
                End If

            ElseIf TestataFattura.TipoFattura = TipoFatturaFornitore.FatturaAcconto Then

                ' Calcolo delle scadenze
                Dim CounterRate As Integer = 1
                ' For an advance invoice the advance is not subtracted from the total. The amount
                ' is ValoreTotale minus withholding and Enasarco, and the tax is only the advance
                ' tax minus its split-payment part.
                Dim RigheDiScadenza As ArrayList = ModPag.CalcoloScadenze(DBDataRead, DataCalcoloScad, ModalitaPagamento, TestataFattura.ValoreTotale - TestataFattura.TotRitenuta - TestataFattura.TotEnasarco, TestataFattura.TotaleImpAcconto - TestataFattura.TotaleImpSplitAcconto, ParametriFinanziari, 0, 0)

                ' Se la fattura ha righe di scadenza da inserire le inserisce basandosi su quanto
                ' impostato nel metodo di pagamento.
                If Not RigheDiScadenza Is Nothing Then
                    If RigheDiScadenza.Count > 0 Then

                        For Each RigaDiScadenza As FunzioniModalitaPagamento.Scadenza In RigheDiScadenza

                            ' Gestione di una nota di credito con importo negativo
                            If CAC.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCreditoFornitore OrElse CAC.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCredFornitoreServizi Then
                                ' Same sign rule as the ordinary-invoice branch: credit-note
                                ' causali get a negated amount and sign "-", all others a positive
                                ' amount and sign "+".
                                If InserisciScadenzaFatturaFornitore(DBdata, DBdataTran, ChiaveFattura, RigaDiScadenza.TipologiaPagamento, Decimal.Add(RigaDiScadenza.ValoreRata, RigaDiScadenza.ValoreIva) * -1, RigaDiScadenza.DataScadenza, RigaDiScadenza.Descrizione, CounterRate, "", "-") <= 0 Then Throw New Exception("er_InserisciScadenzaFatturaFornitore")
                            Else
                                If InserisciScadenzaFatturaFornitore(DBdata, DBdataTran, ChiaveFattura, RigaDiScadenza.TipologiaPagamento, Decimal.Add(RigaDiScadenza.ValoreRata, RigaDiScadenza.ValoreIva), RigaDiScadenza.DataScadenza, RigaDiScadenza.Descrizione, CounterRate, "", "+") <= 0 Then Throw New Exception("er_InserisciScadenzaFatturaFornitore")
                            End If

                            ' The rate counter is local to this branch, so it also starts at 1.
                            CounterRate += 1

                        Next

                    End If
                End If

            End If

            ' Also reached when the invoice type matched neither branch.
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Self-contained overload: the delete runs in its own transaction, committed only on success.
    ''' </summary>
    Public Function EliminaScadenzeFatturaFornitore(ByVal ChiaveFattura As Integer) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction
            If Not EliminaScadenzeFatturaFornitore(DBdata, DBdataTran, ChiaveFattura) Then Throw New Exception("er_EliminaScadenzeFatturaFornitore")
            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Removes every schedule row of the invoice. Only a negative count from Utility.DeleteRecord
    ''' is treated as failure, so an invoice with no rows deletes zero and still succeeds.
    ''' </summary>
    Public Function EliminaScadenzeFatturaFornitore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveFattura As Integer) As Boolean

        Try

            Dim WhereFields As New Specialized.StringCollection

            WhereFields.Add("CHIAVEFATTURA=" & ChiaveFattura)
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_fatfor_scad", WhereFields, True) < 0 Then Throw New Exception("er_delete_dt_fatfor_scad_chiavefat_" & ChiaveFattura)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Self-contained insert. It returns the new CHIAVE after committing, or -1 after rolling back.
    ''' </summary>
    Public Function InserisciScadenzaFatturaFornitore(ByVal ChiaveFattura As Integer, ByVal TipoPagamento As String, ByVal Importo As Decimal, ByVal DataScadenza As Integer, ByVal TipoRata As String, ByVal ordine As Integer, ByVal Nota As String, ByVal Segno As String) As Integer

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction
            Dim retval As Integer = InserisciScadenzaFatturaFornitore(DBdata, DBdataTran, ChiaveFattura, TipoPagamento, Importo, DataScadenza, TipoRata, ordine, Nota, Segno)
            If retval <= 0 Then Throw New Exception("er_InserisciScadenzaFatturaFornitore")
            DBdataTran.Commit()
            DBdata.Close()

            Return retval

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function


    Public Function InserisciScadenzaFatturaFornitore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal TipoPagamento As String, ByVal Importo As Decimal, ByVal DataScadenza As Integer, ByVal TipoRata As String, ByVal ordine As Integer, Optional ByVal Nota As String = "", Optional ByVal Segno As String = "") As Integer

        Try

            ' The new key is MAX(CHIAVE)+1 over the whole table, read inside the given
            ' transaction. On an empty table MAX returns DBNull and the key stays 1. If the
            ' current maximum is 41, the new row gets 42.
            Dim ChiaveScadenzaFattura As Integer = 1
            Dim sqlstring As String
            Dim sqlcommand As Odbc.OdbcCommand
            Dim retvalObj As Object
            Dim retvalStr As String
            Dim NumeroRecordStr As String

            sqlstring = "SELECT MAX(CHIAVE) FROM dt_fatfor_scad"

            sqlcommand = New Odbc.OdbcCommand(sqlstring, DBdata, DBdataTran)
            retvalObj = sqlcommand.ExecuteScalar()
            If Not retvalObj Is Nothing AndAlso Not retvalObj Is DBNull.Value Then
                ' The scalar is converted to a string and then parsed, so the column value must be
                ' an integer in text form.
                retvalStr = retvalObj
                ChiaveScadenzaFattura = Integer.Parse(retvalStr) + 1
            End If

            ' Bookkeeping columns get fixed values: INUSE 0, empty USERINUSE, PRGINUSE and STATO,
            ' and the server timestamp in PWDATA. The three ? markers receive user, program and
            ' company.
            sqlstring = "INSERT INTO dt_fatfor_scad(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            sqlstring += "CHIAVE,CHIAVEFATTURA,TIPOPAGAMENTO,IMPORTO,DATASCADENZA,TIPORATA,ORDINE,NOTA,SEGNO)"
            sqlstring += " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
            sqlstring += ChiaveScadenzaFattura & ","
            sqlstring += ChiaveFattura & ","
            sqlstring += "'" & Utility.ValidateString(TipoPagamento & "", MatchType.generic) & "',"
            ' Rounds the amount to six decimals, then swaps a comma for a period so a culture that
            ' prints -488,5 still yields the SQL literal -488.5.
            sqlstring += Math.Round(Importo, 6).ToString.Replace(",", ".") & ","
            sqlstring += DataScadenza & ","
            sqlstring += "'" & Utility.ValidateString(TipoRata & "", MatchType.generic) & "',"
            sqlstring += ordine & ","
            sqlstring += "'" & Utility.ValidateString(Nota & "", MatchType.generic) & "',"
            sqlstring += "'" & Utility.ValidateString(Segno & "", MatchType.generic) & "')"

            sqlcommand = New Odbc.OdbcCommand(sqlstring, DBdata, DBdataTran)
            ' ODBC binds ? markers by position, not by name, so these three parameters must stay
            ' in the same order as the markers in the VALUES list.
            sqlcommand.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            sqlcommand.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            sqlcommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            NumeroRecordStr = sqlcommand.ExecuteNonQuery()

            ' Anything other than exactly one inserted row turns into -1 for the caller.
            If NumeroRecordStr <> 1 Then Throw New Exception("er_insert_dt_fatfor_scad")

            Return ChiaveScadenzaFattura

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function


    ''' <summary>
    ''' Self-contained overload that deletes a single schedule row in its own transaction.
    ''' </summary>
    Public Function EliminaScadenzaFatturaFornitore(ByVal ChiaveScadenza As Integer) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction
            If Not EliminaScadenzaFatturaFornitore(DBdata, DBdataTran, ChiaveScadenza) Then Throw New Exception("er_EliminaScadenzaFatturaFornitore")
            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    Public Function EliminaScadenzaFatturaFornitore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveScadenza As Integer) As Boolean

        Try

            Dim WhereFields As New Specialized.StringCollection

            WhereFields.Add("CHIAVE=" & ChiaveScadenza)
            ' Unlike the bulk delete, this requires exactly one deleted row, so an unknown key
            ' counts as failure.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_fatfor_scad", WhereFields, True) <> 1 Then Throw New Exception("er_delete_dt_fatfor_scad_chiave_" & ChiaveScadenza)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Self-contained overload: the flag update runs in its own transaction, committed only on
    ''' success.
    ''' </summary>
    Public Function SettaFlagSentContabilita(ByVal ChiaveFattura As Integer, ByVal FlagSentContabilita As Boolean) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction
            If Not SettaFlagSentContabilita(DBdata, DBdataTran, ChiaveFattura, FlagSentContabilita) Then Throw New Exception("er_SettaFlagSentContabilita_" & ChiaveFattura)
            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    Public Function SettaFlagSentContabilita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal FlagSentContabilita As Boolean) As Boolean

        Try

            Dim WhereFields As New Specialized.StringCollection

            ' The invoice key is matched against CHIAVE of the header table, and the update must
            ' touch exactly one row.
            WhereFields.Add("CHIAVE=" & ChiaveFattura)
            If Utility.SetFlag(DBdata, DBdataTran, "dt_fatfor_head", FlagSentContabilita, "SENTCONTABILITA", WhereFields) <> 1 Then Throw New Exception("er_update_dt_fatfor_head_SENTCONTABILITA_" & ChiaveFattura)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

End Class
