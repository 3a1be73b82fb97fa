' Reads, inserts and deletes the rows of table dt_fatfor_ractr, each tied to a supplier invoice
' number and date and to a purchase or subcontracting order, and the notes attached to them in
' dt_fatfor_ractr_note. Most write operations come in pairs: a public overload opens its own
' connection and transaction, calls the overload that takes the caller's connection and
' transaction, and commits or rolls back. An insert loads the order header, turns the value into
' an absolute amount, works out the accounting codes, writes the row and can then attach a note to
' the new key. Every failure is logged through Utility.LogRecord and returned as False, Nothing, 0
' or -1 instead of being thrown.
Imports TelnoVan.TelnoVan
Partial Public Class FunzioniFattureFornitore


    ''' <summary>
    ''' Loads the rows whose CHIAVE appears in a comma-separated key list, for the logged-in
    ''' company, and turns each DataTable row into a structure through
    ''' RiempiStrutturaRigaFatturaAccontoInTransito, optionally with its notes. Returns Nothing on
    ''' any error, including a malformed key list.
    ''' </summary>
    Public Function RecuperaRigheFatturaAccontoInTransitoDaListaChiavi(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Dim Righe As New ArrayList

            Dim sql1 As String = "SELECT * FROM dt_fatfor_ractr WHERE DITTA=?"
            Dim Chiavi As New List(Of String)
            ' Each entry is trimmed of spaces and then of single quotes and re-parsed as an
            ' integer, so "'3', 7" becomes "3,7" and only digits reach the IN clause. A Nothing or
            ' empty list yields one empty entry, which makes Integer.Parse throw, so the method
            ' returns Nothing.
            For Each Voce As String In (ListaChiavi & "").Split(","c)
                Chiavi.Add(Integer.Parse(Voce.Trim.Trim("'"c)).ToString)
            Next
            sql1 += " AND CHIAVE IN (" & String.Join(",", Chiavi) & ")"
            Dim cmd As Odbc.OdbcCommand = Nothing
            ' The transaction is optional here; with Nothing the command runs on the bare
            ' connection, so this method also serves read-only callers.
            If DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(sql1, DBdata)
            Else
                cmd = New Odbc.OdbcCommand(sql1, DBdata, DBdataTran)
            End If
            ' Appending "" turns a Nothing company code into an empty string, so the parameter is
            ' never null.
            cmd.Parameters.AddWithValue("?", Login.Azienda & "")
            Dim da As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            ' Notes are read one row at a time on the same connection and transaction; with
            ' RecuperaNote False each structure is filled with a Nothing note list.
            For Each riga In dt.Rows
                Dim Note As ArrayList = Nothing
                If RecuperaNote Then
                    ' The CHIAVE column value is converted implicitly to the Integer key parameter
                    ' of the notes reader.
                    Note = PrelevaNoteRigaAccontoInTransito(DBdata, DBdataTran, riga("CHIAVE"), ModalitaRecuperaNote)
                End If
                Righe.Add(RiempiStrutturaRigaFatturaAccontoInTransito(riga, Note))
            Next
            Return Righe
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-contained insert: opens a connection to Login.DBAziendaString, starts a transaction,
    ''' delegates to the transactional overload and commits only if it reports success. Returns True
    ''' or False.
    ''' </summary>
    Public Function InserisciRigaFatturaAccontoInTransito(ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal ChiaveOrdine As Integer, ByVal TipoOrdine As TipoOrdine, ByVal Valore As Double, ByVal TipoRiga As TipoRigaFatturaAcconto, ByVal Nota As String, ByVal KNotif As Integer, ByVal Causale As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' The transactional overload returns an Integer, -1 on success and 0 on failure, and
            ' VB converts these to True and False in this test.
            If InserisciRigaFatturaAccontoInTransito(DBdata, DBdataTran, NumeroFattura, DataFattura, TipoElemento, CodiceElemento, ChiaveOrdine, TipoOrdine, Valore, TipoRiga, Nota, KNotif, Causale) Then
                DBdataTran.Commit()
                DBdata.Close()
                Return True
            Else
                ' Throwing here routes a reported failure into the same Catch as an exception, so
                ' both paths roll back and log.
                Throw New Exception("er_InserisciRigaFatturaAccontoInTransito")
            End If
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on every path that left it open, including after a rollback.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts one row inside the caller's transaction and returns -1 on success, 0 on failure. It
    ''' checks that the order exists, derives the absolute amount, resolves the accounting codes,
    ''' writes the row and, when a note text is given, attaches it to the new key.
    ''' </summary>
    Public Function InserisciRigaFatturaAccontoInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal ChiaveOrdine As Integer, ByVal TipoOrdine As TipoOrdine, ByVal Valore As Double, ByVal TipoRiga As TipoRigaFatturaAcconto, ByVal Nota As String, ByVal KNotif As Integer, ByVal Causale As String) As Integer
        ' A second connection outside the caller's transaction, used only for the account lookup
        ' and closed before returning.
        Dim DBdataLocal As New Odbc.OdbcConnection
        Try
            DBdataLocal.ConnectionString = Login.DBAziendaString
            DBdataLocal.Open()

            Dim PWO As New FunzioniOrdiniAcquisto(Login)
            Dim OCL As New FunzioniOrdiniContoLavoro(Login)
            Dim PW As New FunzioniPegasoWeb(Login)
            Dim Testata As New FunzioniOrdiniAcquisto.TestataOrdineAcquisto
            Dim TestataOCL As New FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro
            Dim CodiceCommessa As String = ""
            ' Only purchase and subcontracting orders are looked up; any other order type leaves
            ' both headers empty and CodiceCommessa blank. The order header's Riferimenti,
            ' trimmed, is what gets stored as RIFERIMENTICOMMESSE.
            Select Case TipoOrdine
                Case TipoOrdine.Acquisto
                    Testata = PWO.RecuperaTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine)
                    'Controllo che l'ordine sia stato trovato
                    If Not Testata.Chiave > 0 Then
                        ' A header whose Chiave is not positive means the order was not found; the
                        ' key is put into the error text for the log.
                        Throw New Exception("er_RecuperaTestataOrdineAcquisto_" & ChiaveOrdine)
                    Else
                        'Verifico il fornitore dell'ordine e quello della fattura
                        'controllo di fornitori da eseguire nella funzione chiamante
                        CodiceCommessa = (Testata.Riferimenti & "").Trim
                    End If
                Case TipoOrdine.ContoLavoro
                    TestataOCL = OCL.RecuperaTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine)
                    'Controllo che l'ordine sia stato trovato
                    If Not TestataOCL.Chiave > 0 Then
                        Throw New Exception("er_RecuperaTestataOrdineContoLavoro_" & ChiaveOrdine)
                    Else
                        'Verifico il fornitore dell'ordine e quello della fattura
                        'controllo di fornitori da eseguire nella funzione chiamante
                        CodiceCommessa = (TestataOCL.Riferimenti & "").Trim
                    End If
            End Select

            'Determino il valore assoluto della spesa
            Dim ValoreAssoluto As Double = 0
            ' An absolute row stores Valore as it is; a percentage row stores Valore as a percent
            ' of the order total. Any other row type leaves the absolute amount at 0.
            Select Case TipoRiga
                Case TipoRigaFatturaAcconto.ValoreAssoluto
                    ValoreAssoluto = Valore
                Case TipoRigaFatturaAcconto.PercentualeSulTotale
                    Select Case TipoOrdine
                        Case TipoOrdine.Acquisto
                            ' For example, an order total of 2000 with Valore 10 gives 2000 * 10 /
                            ' 100 = 200.
                            ValoreAssoluto = Testata.TotaleOrdine * Valore / 100
                        Case TipoOrdine.ContoLavoro
                            ValoreAssoluto = TestataOCL.TotaleOrdine * Valore / 100
                    End Select
            End Select

            'Determino i conti contabili
            Dim Sql As String = ""
            Dim ContabilitaAnalitica As String = ""
            Dim ContoStandard As String = ""
            ' The lookup uses the purchase causal type and the cost row type, with the trimmed
            ' Causale and the element code. The Sql, ContabilitaAnalitica and ContoStandard
            ' variables are passed in and then forwarded to the insert.
            If Not PW.CalcolaContiCont(DBdataLocal, FunzioniAnagrafiche.TipoCausale.Acquisto, TipoRigaCicloAttivo.r_costo, Sql, ContabilitaAnalitica, ContoStandard, "", "", (Causale & "").Trim, False, False, CodiceElemento) Then
                Throw New Exception("er_CalcolaContiCont_GeneraWindowRigaFatturaSoloValore_Tabella")
            End If

            'inserisco i dati della riga
            Dim K As Integer = InserisciRigaFatturaAccontoInTransito_Dati(DBdata, DBdataTran, NumeroFattura, DataFattura, TipoElemento, CodiceElemento, ChiaveOrdine, TipoOrdine, Valore, TipoRiga, ValoreAssoluto, CodiceCommessa, KNotif, ContabilitaAnalitica, ContoStandard, Sql, Causale)
            ' The data insert returns -1 on failure, which this check also catches.
            If K <= 0 Then
                Throw New Exception("er_InserisciRigaFatturaAccontoInTransito_Dati")
            End If
            ' A blank or Nothing note is skipped; a given note is attached to the new key with the
            ' carry-onto-invoice flag set to True.
            If Not (Nota & "").Trim = "" Then
                'Se l'utente ha inserito un commento, lo inserisco
                If Not InserisciNotaRigaAccontoInTransito(DBdata, DBdataTran, K, Nota, True) Then
                    Throw New Exception("er_InserisciNotaRigaAccontoInTransito")
                End If
            End If
            'le note vengono trattate sempre per tutte le righe di ordine in lavorazione
            'Pertanto di default impostiamo di riportare la nota sul documento

            DBdataLocal.Close()

            ' -1 is the Integer form of True, which the Boolean callers test for.
            Return -1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' 0 is read as False by callers that test this result as a Boolean.
            Return 0
        Finally
            ' Only the local lookup connection is closed; the caller's connection and transaction
            ' stay open for the caller to commit or roll back.
            If DBdataLocal.State <> ConnectionState.Closed Then
                DBdataLocal.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds and runs the INSERT for one row, then reads the new key back. Returns that key, or -1
    ''' if anything fails.
    ''' </summary>
    Private Function InserisciRigaFatturaAccontoInTransito_Dati(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal ChiaveOrdine As Integer, ByVal TipoOrdine As TipoOrdine, ByVal Valore As Double, ByVal TipoRiga As TipoRigaFatturaAcconto, ByVal ValoreAssoluto As Double, ByVal RiferimentiCommesse As String, ByVal KNotif As Integer, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String, ByVal ContoStandard As String, ByVal Causale As String) As Integer
        Try
            Dim Sql As String = "INSERT INTO dt_fatfor_ractr (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,NUMEROFATTURA,DATAFATTURA,TIPOELEMENTO,CODICEELEMENTO,CHIAVEORDINE,TIPOORDINE,VALORE,TIPORIGA,VALOREASSOLUTO,DATACREAZIONE,RIFERIMENTICOMMESSE,KNOTIF,CENTRODICOSTO,VOCEDICOSTO,CONTOSTANDARD,CAUSALEFATTURA) VALUES"
            ' The four placeholders are filled in order with the session ID (USERINUSE), the user
            ' (PWUTENTE), the application (PWPROGRAMMA) and the company (DITTA). INUSE is fixed at
            ' 0; PRGINUSE and STATO are empty.
            Sql += " (0,?,'',CURRENT_TIMESTAMP,?,?,?, '',"
            ' The new key is computed inside the statement as the table's highest CHIAVE plus one,
            ' or 1 when the table is empty.
            Sql &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_fatfor_ractr AS NEWK ),"
            ' Text values are passed through Utility.ValidateString with NoSimboli and
            ' NonAccentate and then wrapped in single quotes.
            Sql &= "'" & Utility.ValidateString(NumeroFattura, MatchType.NoSimboli Or MatchType.NonAccentate) & "',"
            ' Integer values are appended directly as numeric literals.
            Sql &= DataFattura & ","
            Sql &= "'" & Utility.ValidateString(TipoElemento, MatchType.NoSimboli Or MatchType.NonAccentate) & "',"
            Sql &= "'" & Utility.ValidateString(CodiceElemento, MatchType.NoSimboli Or MatchType.NonAccentate) & "',"
            Sql &= ChiaveOrdine & ","
            ' The order type is stored as 'A' for purchase, 'C' for subcontracting and an empty
            ' string otherwise.
            Select Case TipoOrdine
                Case TipoOrdine.Acquisto
                    Sql &= "'A',"
                Case TipoOrdine.ContoLavoro
                    Sql &= "'C',"
                Case Else
                    Sql &= "'',"
            End Select
            ' Rounds to six decimals and turns a comma decimal separator into a dot, so 12,5 under
            ' a comma culture becomes the literal 12.5.
            Sql &= Math.Round(Valore, 6).ToString.Replace(",", ".") & ","
            ' The row type is stored as 'A' for an absolute value and 'P' for a percentage.
            Select Case TipoRiga
                Case TipoRigaFatturaAcconto.ValoreAssoluto
                    Sql &= "'A',"
                Case TipoRigaFatturaAcconto.PercentualeSulTotale
                    Sql &= "'P',"
            End Select
            Sql &= Math.Round(ValoreAssoluto, 6).ToString.Replace(",", ".") & ","
            ' The creation date is stored as an eight-digit yyyyMMdd number taken from the server
            ' clock.
            Sql &= Date.Now.ToString("yyyyMMdd") & ","
            Sql &= "'" & Utility.ValidateString((RiferimentiCommesse & ""), MatchType.NoSimboli Or MatchType.NonAccentate) & "',"
            Sql &= KNotif & ","
            Sql &= "'" & Utility.ValidateString((CentroDiCosto & ""), MatchType.NoSimboli Or MatchType.NonAccentate) & "',"
            Sql &= "'" & Utility.ValidateString((VoceDiCosto & ""), MatchType.NoSimboli Or MatchType.NonAccentate) & "',"
            Sql &= "'" & Utility.ValidateString((ContoStandard & ""), MatchType.NoSimboli Or MatchType.NonAccentate) & "',"
            Sql &= "'" & Utility.ValidateString((Causale & ""), MatchType.NoSimboli Or MatchType.NonAccentate) & "'"
            Sql &= ")"
            ' This command always binds the caller's transaction, so the insert commits or rolls
            ' back with the caller's other steps.
            Dim cmd As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("?", Login.SessionID & "")
            cmd.Parameters.AddWithValue("?", Login.Utente & "")
            cmd.Parameters.AddWithValue("?", Login.ApplicazioneDelTab & "")
            cmd.Parameters.AddWithValue("?", Login.Azienda & "")
            ' Exactly one row must be inserted; any other count is treated as a failure.
            If cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciRigaFatturaAccontoInTransito_Dati")
            End If
            Dim K As Integer = 1
            ' The key is read back as the highest CHIAVE whose USERINUSE equals this session ID,
            ' the value the insert just wrote in that column.
            Sql = "SELECT MAX(CHIAVE) FROM dt_fatfor_ractr WHERE USERINUSE=?"
            cmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("?", Login.SessionID & "")
            Dim myK As String = cmd.ExecuteScalar & ""
            ' A null result becomes an empty string here, and K then keeps its starting value of
            ' 1.
            If Not myK = "" Then
                K = Integer.Parse(myK)
            End If
            Return K
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' -1 signals failure, and the caller rejects any key that is not positive.
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Self-contained delete of one row by key, in its own transaction; returns True only after a
    ''' commit.
    ''' </summary>
    Public Function EliminaRigaFatturaAccontoInTransito(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            If EliminaRigaFatturaAccontoInTransito(DBdata, DBdataTran, Chiave) Then
                DBdataTran.Commit()
                DBdata.Close()
                Return True
            Else
                Throw New Exception("er_EliminaRigaFatturaAccontoInTransito")
            End If
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row with the given CHIAVE through Utility.DeleteRecord inside the caller's
    ''' transaction. Notes attached to the row are not touched here.
    ''' </summary>
    Public Function EliminaRigaFatturaAccontoInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim Tabella As String = "dt_fatfor_ractr"
            Dim ValoreWhere As System.Collections.Specialized.StringCollection = New System.Collections.Specialized.StringCollection
            ValoreWhere.Add("CHIAVE=" & Chiave)
            ' The delete must report exactly one affected row, so a missing key or a key that
            ' matches more than one row fails.
            If Utility.DeleteRecord(DBdata, DBdataTran, Tabella, ValoreWhere, True) <> 1 Then
                Throw New Exception("er_EliminaRigaFatturaAccontoInTransito")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Self-contained note insert: opens a connection and transaction, delegates to the
    ''' transactional overload, then commits or rolls back.
    ''' </summary>
    Public Function InserisciNotaRigaAccontoInTransito(ByVal ChiaveRiga As Integer, ByVal Nota As String, ByVal RiportaNotaSuFattura As Boolean) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            If InserisciNotaRigaAccontoInTransito(DBdata, DBdataTran, ChiaveRiga, Nota, RiportaNotaSuFattura) Then
                DBdataTran.Commit()
                DBdata.Close()
                Return True
            Else
                Throw New Exception("er_InserisciNotaRigaAccontoInTransito")
            End If
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Adds a note to dt_fatfor_ractr_note through FunzioniCommenti, linking it to a row key and
    ''' recording whether it is carried onto the invoice.
    ''' </summary>
    Public Function InserisciNotaRigaAccontoInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal Nota As String, ByVal RiportaNotaSuFattura As Boolean) As Boolean
        Try
            Dim Commenti As New FunzioniCommenti(Login)
            Dim VariabiliExtra As New Hashtable
            ' These extra columns go into the note record along with the text: the row key and the
            ' flag as lowercase "true" or "false".
            VariabiliExtra.Add("CHIAVERIGA", ChiaveRiga)
            VariabiliExtra.Add("RIPORTASUFATTURA", RiportaNotaSuFattura.ToString.ToLower)
            ' A result of zero or less from InserisciNuovoCommento counts as failure.
            If Commenti.InserisciNuovoCommento(DBdata, DBdataTran, "dt_fatfor_ractr_note", VariabiliExtra, Nota, True, "", False, "", False) <= 0 Then
                Throw New Exception("er_InserisciNuovoCommento")
            Else
                Return True
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Self-contained note update in its own transaction; returns True only after a commit.
    ''' </summary>
    Public Function ModificaNotaRigaAccontoInTransito(ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal RiportaNotaSuFattura As Boolean) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            If ModificaNotaRigaAccontoInTransito(DBdata, DBdataTran, ChiaveNota, Nota, RiportaNotaSuFattura) Then
                DBdataTran.Commit()
                DBdata.Close()
                Return True
            Else
                Throw New Exception("er_ModificaNotaRigaAccontoInTransito")
            End If
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Replaces the text of the note with the given key and rewrites its carry-onto-invoice flag
    ''' through FunzioniCommenti.ModificaCommento.
    ''' </summary>
    Public Function ModificaNotaRigaAccontoInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal RiportaNotaSuFattura As Boolean) As Boolean
        Try
            Dim Commenti As New FunzioniCommenti(Login)
            Dim Modifiche As New System.Collections.Specialized.StringCollection
            ' The flag is written as a quoted lowercase string, the same format the insert stores.
            Modifiche.Add("RIPORTASUFATTURA='" & RiportaNotaSuFattura.ToString.ToLower & "'")
            If Not Commenti.ModificaCommento(DBdata, DBdataTran, "dt_fatfor_ractr_note", ChiaveNota, Nota, Modifiche, False, True) Then
                Throw New Exception("er_ModificaCommento")
            Else
                Return True
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Self-contained note delete in its own transaction; returns True only after a commit.
    ''' </summary>
    Public Function EliminaNotaRigaAccontoInTransito(ByVal ChiaveNota As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            If EliminaNotaRigaAccontoInTransito(DBdata, DBdataTran, ChiaveNota) Then
                DBdataTran.Commit()
                DBdata.Close()
                Return True
            Else
                Throw New Exception("er_EliminaNotaRigaAccontoInTransito")
            End If
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes the note whose CHIAVE matches, through FunzioniCommenti.EliminaCommento, inside the
    ''' caller's transaction.
    ''' </summary>
    Public Function EliminaNotaRigaAccontoInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveNota As Integer) As Boolean
        Try
            Dim Commenti As New FunzioniCommenti(Login)
            Dim Where As New System.Collections.Specialized.StringCollection
            Where.Add("CHIAVE=" & ChiaveNota)
            If Not Commenti.EliminaCommento(DBdata, DBdataTran, "dt_fatfor_ractr_note", Where) Then
                Throw New Exception("er_EliminaCommento")
            Else
                Return True
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection, reads the notes of one row without a transaction in the default
    ''' TextBox mode and closes it; returns Nothing on error.
    ''' </summary>
    Public Function PrelevaNoteRigaAccontoInTransito(ByVal ChiaveRiga As Integer) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim myArray As ArrayList = PrelevaNoteRigaAccontoInTransito(DBdata, Nothing, ChiaveRiga)
            DBdata.Close()
            Return myArray
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads one row's notes on the caller's connection with no transaction, in the default TextBox
    ''' mode.
    ''' </summary>
    Public Function PrelevaNoteRigaAccontoInTransito(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveRiga As Integer) As ArrayList
        Try
            Return PrelevaNoteRigaAccontoInTransito(DBdata, Nothing, ChiaveRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads every note whose CHIAVERIGA matches the row key, in the mode the caller asks for.
    ''' Returns Nothing on error.
    ''' </summary>
    Public Function PrelevaNoteRigaAccontoInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox) As ArrayList
        Try
            Dim Commenti As New FunzioniCommenti(Login)
            Dim Where As New System.Collections.Specialized.StringCollection
            ' Filtering on CHIAVERIGA, not CHIAVE, selects every note of the row rather than a
            ' single note.
            Where.Add("CHIAVERIGA=" & ChiaveRiga)
            Dim Lista As New System.Collections.Specialized.StringCollection
            Lista.Add("RIPORTASUFATTURA")
            ' Notes are returned in the mode asked, TextBox by default, with the
            ' RIPORTASUFATTURA column included.
            Dim Array As ArrayList = Commenti.PrelevaNote(DBdata, DBdataTran, "dt_fatfor_ractr_note", ModalitaRestituzione, Where, Lista, True, "", "")
            Return Array
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and reads a single note by its own key; the default mode here is
    ''' Html, unlike the TextBox default of the list readers.
    ''' </summary>
    Public Function RecuperaNotaRigaAccontoInTransito(ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Nota As FunzioniCommenti.Nota = RecuperaNotaRigaAccontoInTransito(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)
            DBdata.Close()
            Return Nota
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads a single note by key on the caller's connection with no transaction.
    ''' </summary>
    Public Function RecuperaNotaRigaAccontoInTransito(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Try
            Return RecuperaNotaRigaAccontoInTransito(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads one note by its own CHIAVE through FunzioniCommenti.PrelevaNota, including the
    ''' RIPORTASUFATTURA column. Returns Nothing on error.
    ''' </summary>
    Public Function RecuperaNotaRigaAccontoInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Try
            Dim Commenti As New FunzioniCommenti(Login)
            Dim Where As New System.Collections.Specialized.StringCollection
            Where.Add("CHIAVE=" & ChiaveNota)
            Dim Lista As New System.Collections.Specialized.StringCollection
            Lista.Add("RIPORTASUFATTURA")
            Dim Nota As FunzioniCommenti.Nota = Commenti.PrelevaNota(DBdata, DBdataTran, "dt_fatfor_ractr_note", ModalitaRestituzione, Where, Lista, True, Nothing)
            Return Nota
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
