' Keeps the order of a product's technical-specification rows, and reads and writes one formula
' record per product in velvoro_prod_formul for the company in Login.Azienda. Most formula
' operations come in pairs: an outer overload opens its own connection from Login.DBAziendaString
' (plus a transaction for writes), delegates to the overload that takes a caller's connection and
' transaction, then commits or rolls back and closes. AggiornaFormulaVelvoro counts the stored
' rows first and routes to ModificaFormulaVelvoro or InserisciFormulaVelvoro inside one
' transaction. Reads go through Utility.GetIEnumerator, and each row is copied into a
' FormulaVelvoro by RiempiStrutturaFormulaVelvoro. Failures are logged with Utility.LogRecord and
' reach callers as False, Nothing or a default value, not as exceptions.
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports System.Collections.Generic
Imports TelnoVan.TelnoVan
Partial Public Class FunzioniProdotti

    ''' <summary>
    ''' Sposta la riga di specifica selezionata di una posizione verso il basso nella griglia delle specifiche (scambiando i valori portati in luogo dell'ordinamento con quelli della specifica successiva)
    ''' </summary>
    Public Function OrdinaSpecificheSpostaInBasso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveSpecifica As Integer) As Object
        ' Moves the given specification one place down by swapping its ORDINAMENTO value with that
        ' of the next specification of the same product. The row keys stay where they are; only
        ' the ordering numbers trade places. It works entirely on the caller's connection and
        ' transaction and returns a boxed Boolean through the Object return type.
        Dim Ordinamento As Integer
        Dim ChiaveSuccessivo As Integer
        Dim OrdinamentoSuccessivo As Integer
        Dim Cmd2 As OdbcCommand
        Dim StringaSql2 As String

        Try

            'recupero  ordinamento della specifica corrente
            Dim currRow As Prodotto_SpecificaTecnica
            currRow = RecuperaProdotto_SpecificaTecnica(DBdata, DBdataTran, ChiaveSpecifica)
            ' A key of zero or less on the returned row counts as "not found", so the move stops
            ' before any query runs and the Catch block returns False.
            If currRow.Chiave <= 0 Then Throw New Exception("er_er_RecuperaRigaSpecifica")
            Ordinamento = currRow.Ordinamento

            ' Zero is the "no successor" marker tested later. It must be reset here so that a
            ' missing next row leaves both values at zero and the swap is skipped.
            ChiaveSuccessivo = 0
            OrdinamentoSuccessivo = 0

            'cerco se c'è specifica successiva
            StringaSql2 = "SELECT CHIAVE FROM an_prod_spetec WHERE CODICEPRODOTTO='" & Utility.ValidateString(currRow.CodiceProdotto, MatchType.NoSymbol) & "'"
            ' Candidates are limited to the same product, the current company and ordering numbers
            ' strictly greater than the current one, so a row with an equal ORDINAMENTO is never
            ' picked as the successor.
            StringaSql2 = StringaSql2 & " AND DITTA='" & Replace(Login.Azienda, "'", "''") & "'"
            StringaSql2 = StringaSql2 & " AND ORDINAMENTO>" & currRow.Ordinamento
            ' The ascending sort makes the first returned row the nearest successor. Example: with
            ' orderings 10, 20 and 30 and the current row at 10, the candidates are 20 and 30, and
            ' the row at 20 comes first.
            StringaSql2 = StringaSql2 & " ORDER BY ORDINAMENTO ASC"
            Cmd2 = New OdbcCommand(StringaSql2, DBdata, DBdataTran)
            ' ExecuteScalar returns only the first column of the first row, which is why the
            ' ascending sort matters. When there are no rows it returns Nothing, and the following
            ' test handles that case.
            Dim Obj As Object = Cmd2.ExecuteScalar
            If Obj IsNot Nothing AndAlso Obj IsNot DBNull.Value Then
                ' The key is converted through its string form, so any numeric type the driver
                ' returns for CHIAVE is accepted as long as its text parses as an Integer.
                ChiaveSuccessivo = Integer.Parse(CStr(Obj))
            End If

            ''scambio ordinamenti tra successivo (se c'è) e corrente
            If ChiaveSuccessivo > 0 Then
                Dim SpecificaSuccessivo As Prodotto_SpecificaTecnica
                ' The successor is reloaded by key to get its own ORDINAMENTO. The same "key of
                ' zero or less" rule stops the move if this read fails.
                SpecificaSuccessivo = RecuperaProdotto_SpecificaTecnica(DBdata, DBdataTran, ChiaveSuccessivo)
                If SpecificaSuccessivo.Chiave <= 0 Then Throw New Exception("er_er_RecuperaRigaSpecifica")
                OrdinamentoSuccessivo = SpecificaSuccessivo.Ordinamento

                Dim CondizioniWhere As StringCollection
                CondizioniWhere = New StringCollection
                ' Only the key selects the row, so this write does not depend on the product or
                ' company filters used in the search above.
                CondizioniWhere.Add("CHIAVE=" & currRow.Chiave)
                ' The current row first takes the successor's ordering number, and any result from
                ' Utility.SetFlag other than 1 counts as failure. In the example, the row at 10
                ' becomes 20 here.
                If Utility.SetFlag(DBdata, DBdataTran, "an_prod_spetec", OrdinamentoSuccessivo, "ORDINAMENTO", CondizioniWhere) <> 1 Then
                    Throw New Exception("er_OrdinaRigheSpostaInBasso")
                End If

                CondizioniWhere = New StringCollection
                CondizioniWhere.Add("CHIAVE=" & SpecificaSuccessivo.Chiave)
                ' The successor then takes the current row's old ordering number, which completes
                ' the swap: the row that was 20 becomes 10. Both writes share the caller's
                ' transaction, so undoing the first when the second fails is left to whoever owns
                ' DBdataTran.
                If Utility.SetFlag(DBdata, DBdataTran, "an_prod_spetec", Ordinamento, "ORDINAMENTO", CondizioniWhere) <> 1 Then
                    Throw New Exception("er_OrdinaRigheSpostaInBasso")
                End If
            End If

            ' True is also returned when there is no successor, that is when the row is already
            ' last, even though nothing was written.
            Return True

        Catch ex As Exception
            ' Every failure, including the deliberate throws above, is logged against Login.Utente
            ' and reported only as False.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the row under the enumerator's cursor into a new FormulaVelvoro, so the caller must
    ''' already have advanced the enumerator with MoveNext. The eighteen numeric columns go through
    ''' CDec and the six sign columns through CStr. A DBNull in any of them makes the conversion
    ''' throw, and the result is then Nothing.
    ''' </summary>
    Private Function RiempiStrutturaFormulaVelvoro(ByVal RigheDati As IEnumerator(Of System.Data.DataRow)) As FormulaVelvoro
        Dim Formula As FormulaVelvoro

        Try
            Formula = New FormulaVelvoro
            With Formula
                .CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
                .ValoreA1 = CDec(RigheDati.Current("CAMPOA1"))
                .ValoreA2 = CDec(RigheDati.Current("CAMPOA2"))
                .ValoreA3 = CDec(RigheDati.Current("CAMPOA3"))
                .ValoreB1 = CDec(RigheDati.Current("CAMPOB1"))
                .ValoreB2 = CDec(RigheDati.Current("CAMPOB2"))
                .ValoreB3 = CDec(RigheDati.Current("CAMPOB3"))
                .ValoreC1 = CDec(RigheDati.Current("CAMPOC1"))
                .ValoreC2 = CDec(RigheDati.Current("CAMPOC2"))
                .ValoreC3 = CDec(RigheDati.Current("CAMPOC3"))
                .ValoreD1 = CDec(RigheDati.Current("CAMPOD1"))
                .ValoreD2 = CDec(RigheDati.Current("CAMPOD2"))
                .ValoreD3 = CDec(RigheDati.Current("CAMPOD3"))
                .ValoreE1 = CDec(RigheDati.Current("CAMPOE1"))
                .ValoreE2 = CDec(RigheDati.Current("CAMPOE2"))
                .ValoreE3 = CDec(RigheDati.Current("CAMPOE3"))
                .ValoreF1 = CDec(RigheDati.Current("CAMPOF1"))
                .ValoreF2 = CDec(RigheDati.Current("CAMPOF2"))
                .ValoreF3 = CDec(RigheDati.Current("CAMPOF3"))
                .SegnoA = CStr(RigheDati.Current("SEGNOA"))
                .SegnoAB = CStr(RigheDati.Current("SEGNOAB"))
                .SegnoBC = CStr(RigheDati.Current("SEGNOBC"))
                .SegnoCD = CStr(RigheDati.Current("SEGNOCD"))
                .SegnoDE = CStr(RigheDati.Current("SEGNODE"))
                .SegnoEF = CStr(RigheDati.Current("SEGNOEF"))
            End With
            Return Formula
        Catch ex As Exception
            ' A conversion failure is logged and Nothing is returned. The reading loop in
            ' RecuperaFormulaVelvoro passes that Nothing on to its caller.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection to the company database, reads the formula through the
    ''' connection-only overload and closes the connection again, with no transaction involved.
    ''' Nothing is returned both when no row exists and when any step fails, so callers cannot tell
    ''' those two cases apart.
    ''' </summary>
    Public Function RecuperaFormulaVelvoro(ByVal CodiceProdotto As String) As FormulaVelvoro
        Dim DBAziendaLocal As OdbcConnection

        Try
            DBAziendaLocal = New OdbcConnection
            DBAziendaLocal.ConnectionString = Login.DBAziendaString
            DBAziendaLocal.Open()

            Dim returnValue As FormulaVelvoro
            ' The connection-only overload passes Nothing as the transaction, so the read runs
            ' outside any transaction on this fresh connection.
            returnValue = RecuperaFormulaVelvoro(DBAziendaLocal, CodiceProdotto)

            DBAziendaLocal.Close()
            Return returnValue
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Finally closes the connection only if it is still open. That covers the path where
            ' the read threw after Open. On success the connection is already closed above, and
            ' the check skips a second Close.
            If DBAziendaLocal.State <> ConnectionState.Closed Then
                DBAziendaLocal.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Recupera la riga di formula del CodiceProdotto passato
    ''' </summary>
    Public Function RecuperaFormulaVelvoro(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String) As FormulaVelvoro

        Try
            ' Delegates with a Nothing transaction. The inner overload already logs failures and
            ' returns Nothing, so this Catch only sees errors raised outside that call.
            Return RecuperaFormulaVelvoro(DBdata, Nothing, CodiceProdotto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera la riga di formula del CodiceProdotto passato
    ''' </summary>
    Public Function RecuperaFormulaVelvoro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String) As FormulaVelvoro
        ' Reads the velvoro_prod_formul rows for the current company and the given product code
        ' and maps them into a FormulaVelvoro. Both the company and the product code have their
        ' single quotes doubled before they are placed in the SQL literals.
        Dim SQLQuery As String
        Dim RigheDati As IEnumerator(Of System.Data.DataRow)
        Dim Formula As FormulaVelvoro

        Try
            'costruzione stringa di lettura.
            SQLQuery = "SELECT * FROM velvoro_prod_formul WHERE DITTA='" & Replace(Login.Azienda, "'", "''") & _
                "' AND CODICEPRODOTTO='" & Replace(CodiceProdotto, "'", "''") & "'"

            RigheDati = Utility.GetIEnumerator(DBdata, DBdataTran, SQLQuery, Nothing)

            ' A Nothing enumerator becomes an exception whose message carries the SQL text, so the
            ' log shows the exact query that failed.
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQLQuery)

            'Quando chiamo la funzione di lettura i dati vengono tornati in una lista.
            'in questo caso la lista conterrà solo un elemento.
            Formula = Nothing
            ' Each row overwrites Formula, so when several rows match, the last one enumerated
            ' wins. With no rows the loop never runs and Formula stays Nothing.
            Do While RigheDati.MoveNext
                Formula = RiempiStrutturaFormulaVelvoro(RigheDati)
            Loop

            ' Nothing here means either that no formula exists for this product or that
            ' RiempiStrutturaFormulaVelvoro failed to map a row.
            Return Formula
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' INSERT della nuova linea di tabella VELVORO_PROD_FORMUL
    ''' </summary>
    ''' <param name="CodiceProdotto">Codice Prodotto</param>
    Public Function InserisciFormulaVelvoro(
                        ByVal CodiceProdotto As String,
                        ByVal ValoreA1 As Decimal,
                        ByVal ValoreA2 As Decimal,
                        ByVal ValoreA3 As Decimal,
                        ByVal ValoreB1 As Decimal,
                        ByVal ValoreB2 As Decimal,
                        ByVal ValoreB3 As Decimal,
                        ByVal ValoreC1 As Decimal,
                        ByVal ValoreC2 As Decimal,
                        ByVal ValoreC3 As Decimal,
                        ByVal ValoreD1 As Decimal,
                        ByVal ValoreD2 As Decimal,
                        ByVal ValoreD3 As Decimal,
                        ByVal ValoreE1 As Decimal,
                        ByVal ValoreE2 As Decimal,
                        ByVal ValoreE3 As Decimal,
                        ByVal ValoreF1 As Decimal,
                        ByVal ValoreF2 As Decimal,
                        ByVal ValoreF3 As Decimal,
                        ByVal SegnoA As String,
                        ByVal SegnoAB As String,
                        ByVal SegnoBC As String,
                        ByVal SegnoCD As String,
                        ByVal SegnoDE As String,
                        ByVal SegnoEF As String
                        ) As Boolean
        ' Opens a dedicated connection and transaction and delegates the INSERT to the
        ' transactional overload. It commits only when that overload reports success; any failure
        ' rolls back and returns False.
        Dim DBAziendaLocal As OdbcConnection
        Dim Transazione As OdbcTransaction

        Try
            DBAziendaLocal = New OdbcConnection
            DBAziendaLocal.ConnectionString = Login.DBAziendaString
            DBAziendaLocal.Open()
            ' The transaction starts here so the delegated INSERT is committed or rolled back as
            ' one unit.
            Transazione = DBAziendaLocal.BeginTransaction

            ' The inner overload logs and returns False instead of throwing. Its result is turned
            ' into an exception here so that control reaches the rollback in the Catch block.
            If Not Me.InserisciFormulaVelvoro(DBAziendaLocal, Transazione, CodiceProdotto, ValoreA1, ValoreA2, ValoreA3, ValoreB1, ValoreB2, ValoreB3, ValoreC1, ValoreC2, ValoreC3, ValoreD1, ValoreD2, ValoreD3, ValoreE1, ValoreE2, ValoreE3, ValoreF1, ValoreF2, ValoreF3, SegnoA, SegnoAB, SegnoBC, SegnoCD, SegnoDE, SegnoEF) Then
                Throw New Exception("er_InserisciFormulaVelvoro")
            End If

            Transazione.Commit()

            DBAziendaLocal.Close()

            Return True
        Catch ex As Exception
            ' Transazione is still Nothing when the failure came before BeginTransaction, for
            ' example when Open fails, so the rollback is skipped in that case.
            If Transazione IsNot Nothing Then Transazione.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closing in Finally covers both the rollback path and any failure after Open. After a
            ' successful commit the connection is already closed and nothing more happens.
            If DBAziendaLocal.State <> ConnectionState.Closed Then
                DBAziendaLocal.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' INSERT della nuova linea di tabella VELVORO_PROD_FORMUL
    ''' </summary>
    ''' <param name="CodiceProdotto">Codice Prodotto</param>
    Public Function InserisciFormulaVelvoro(
                        ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                        ByVal CodiceProdotto As String,
                        ByVal ValoreA1 As Decimal,
                        ByVal ValoreA2 As Decimal,
                        ByVal ValoreA3 As Decimal,
                        ByVal ValoreB1 As Decimal,
                        ByVal ValoreB2 As Decimal,
                        ByVal ValoreB3 As Decimal,
                        ByVal ValoreC1 As Decimal,
                        ByVal ValoreC2 As Decimal,
                        ByVal ValoreC3 As Decimal,
                        ByVal ValoreD1 As Decimal,
                        ByVal ValoreD2 As Decimal,
                        ByVal ValoreD3 As Decimal,
                        ByVal ValoreE1 As Decimal,
                        ByVal ValoreE2 As Decimal,
                        ByVal ValoreE3 As Decimal,
                        ByVal ValoreF1 As Decimal,
                        ByVal ValoreF2 As Decimal,
                        ByVal ValoreF3 As Decimal,
                        ByVal SegnoA As String,
                        ByVal SegnoAB As String,
                        ByVal SegnoBC As String,
                        ByVal SegnoCD As String,
                        ByVal SegnoDE As String,
                        ByVal SegnoEF As String
                        ) As Boolean
        ' Builds and runs one INSERT into velvoro_prod_formul on the caller's connection and
        ' transaction. It neither commits nor rolls back, so a True result only lasts if the
        ' caller commits.
        Dim Cmd As OdbcCommand
        Dim SQLQuery As String
        Dim Contatore As Integer

        Try

            'costruzione stringa di inserimento.
            SQLQuery = "INSERT INTO velvoro_prod_formul (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            SQLQuery += "CODICEPRODOTTO,CAMPOA1,CAMPOA2,CAMPOA3,CAMPOB1,CAMPOB2,CAMPOB3,CAMPOC1,CAMPOC2,CAMPOC3,CAMPOD1,CAMPOD2,CAMPOD3,CAMPOE1,CAMPOE2,CAMPOE3,CAMPOF1,CAMPOF2,CAMPOF3,SEGNOA,SEGNOAB,SEGNOBC,SEGNOCD,SEGNODE,SEGNOEF) "
            ' The lock columns INUSE, USERINUSE and PRGINUSE start as 0 and empty strings, so a
            ' new row is created unlocked.
            SQLQuery += " VALUES(0,'','',"
            ' PWDATA takes the database's CURRENT_TIMESTAMP, not the client clock. PWUTENTE and
            ' PWPROGRAMMA record Login.Utente and Login.ApplicazioneDelTab with their single
            ' quotes doubled.
            SQLQuery += "CURRENT_TIMESTAMP,'" & Replace(Login.Utente, "'", "''") & "','" & Replace(Login.ApplicazioneDelTab, "'", "''") & "',"         'campi protezione.
            ' The company code goes through Utility.ValidateString with MatchType.NoSymbol instead
            ' of quote doubling, unlike the DITTA filters of the read, count and update queries.
            SQLQuery += "'" & Utility.ValidateString(Login.Azienda, MatchType.NoSymbol) & "',"                'codice ditta.
            ' STATO is always written as an empty string on insert.
            SQLQuery += "'',"                                                                       'stato.
            SQLQuery += "'" & Replace(CodiceProdotto, "'", "''") & "',"                                   'Codice Prodotto.
            ' Each value is rounded to six decimals and formatted with the current culture, and
            ' any comma is then turned into a dot so the SQL literal uses a dot as decimal
            ' separator. Example: 1.2345678 becomes 1.234568, shows as "1,234568" under an Italian
            ' culture, and is written as 1.234568. Decimal rounding goes to the even digit on
            ' ties, so 0.0000125 becomes 0.000012.
            SQLQuery += System.Math.Round(ValoreA1, 6).ToString.Replace(",", ".") & ","                                   'Campo A1.
            SQLQuery += System.Math.Round(ValoreA2, 6).ToString.Replace(",", ".") & ","                                   'Campo A2.
            SQLQuery += System.Math.Round(ValoreA3, 6).ToString.Replace(",", ".") & ","                                   'Campo A3.
            SQLQuery += System.Math.Round(ValoreB1, 6).ToString.Replace(",", ".") & ","                                   'Campo B1.
            SQLQuery += System.Math.Round(ValoreB2, 6).ToString.Replace(",", ".") & ","                                   'Campo B2.
            SQLQuery += System.Math.Round(ValoreB3, 6).ToString.Replace(",", ".") & ","                                   'Campo B3.
            SQLQuery += System.Math.Round(ValoreC1, 6).ToString.Replace(",", ".") & ","                                   'Campo C1.
            SQLQuery += System.Math.Round(ValoreC2, 6).ToString.Replace(",", ".") & ","                                   'Campo C2.
            SQLQuery += System.Math.Round(ValoreC3, 6).ToString.Replace(",", ".") & ","                                   'Campo C3.
            SQLQuery += System.Math.Round(ValoreD1, 6).ToString.Replace(",", ".") & ","                                   'Campo D1.
            SQLQuery += System.Math.Round(ValoreD2, 6).ToString.Replace(",", ".") & ","                                   'Campo D2.
            SQLQuery += System.Math.Round(ValoreD3, 6).ToString.Replace(",", ".") & ","                                   'Campo D3.
            SQLQuery += System.Math.Round(ValoreE1, 6).ToString.Replace(",", ".") & ","                                   'Campo E1.
            SQLQuery += System.Math.Round(ValoreE2, 6).ToString.Replace(",", ".") & ","                                   'Campo E2.
            SQLQuery += System.Math.Round(ValoreE3, 6).ToString.Replace(",", ".") & ","                                   'Campo E3.
            SQLQuery += System.Math.Round(ValoreF1, 6).ToString.Replace(",", ".") & ","                                   'Campo F1.
            SQLQuery += System.Math.Round(ValoreF2, 6).ToString.Replace(",", ".") & ","                                   'Campo F2.
            SQLQuery += System.Math.Round(ValoreF3, 6).ToString.Replace(",", ".") & ","                                   'Campo F3.
            ' The six sign fields pass through Utility.ValidateString with MatchType.NoSymbol
            ' before quoting, so they are stored as that function returns them, not as they were
            ' passed in.
            SQLQuery += "'" & Utility.ValidateString(SegnoA, MatchType.NoSymbol) & "',"                                                                       'SegnoA.
            SQLQuery += "'" & Utility.ValidateString(SegnoAB, MatchType.NoSymbol) & "',"                                                                       'SegnoAB.
            SQLQuery += "'" & Utility.ValidateString(SegnoBC, MatchType.NoSymbol) & "',"                                                                       'SegnoBC.
            SQLQuery += "'" & Utility.ValidateString(SegnoCD, MatchType.NoSymbol) & "',"                                                                       'SegnoCD.
            SQLQuery += "'" & Utility.ValidateString(SegnoDE, MatchType.NoSymbol) & "',"                                                                       'SegnoDE.
            SQLQuery += "'" & Utility.ValidateString(SegnoEF, MatchType.NoSymbol) & "')"                                                                       'SegnoEF.
            Cmd = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            ' ExecuteNonQuery reports how many rows the INSERT added.
            Contatore = Cmd.ExecuteNonQuery()

            ' Any count other than exactly one inserted row counts as failure; it is logged and
            ' False is returned.
            If Contatore <> 1 Then Throw New Exception("er_InserisciFormulaVelvoro")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' UPDATE della linea di tabella VELVORO_PROD_FORMUL relativa ad un Codice Prodotto
    ''' </summary>
    ''' <param name="CodiceProdotto">chiave tabella VELVORO_PROD_FORMUL</param>
    Public Function ModificaFormulaVelvoro(
                        ByVal CodiceProdotto As String,
                        ByVal ValoreA1 As Decimal,
                        ByVal ValoreA2 As Decimal,
                        ByVal ValoreA3 As Decimal,
                        ByVal ValoreB1 As Decimal,
                        ByVal ValoreB2 As Decimal,
                        ByVal ValoreB3 As Decimal,
                        ByVal ValoreC1 As Decimal,
                        ByVal ValoreC2 As Decimal,
                        ByVal ValoreC3 As Decimal,
                        ByVal ValoreD1 As Decimal,
                        ByVal ValoreD2 As Decimal,
                        ByVal ValoreD3 As Decimal,
                        ByVal ValoreE1 As Decimal,
                        ByVal ValoreE2 As Decimal,
                        ByVal ValoreE3 As Decimal,
                        ByVal ValoreF1 As Decimal,
                        ByVal ValoreF2 As Decimal,
                        ByVal ValoreF3 As Decimal,
                        ByVal SegnoA As String,
                        ByVal SegnoAB As String,
                        ByVal SegnoBC As String,
                        ByVal SegnoCD As String,
                        ByVal SegnoDE As String,
                        ByVal SegnoEF As String
                        ) As Boolean
        ' Wraps the UPDATE in the same connection-and-transaction pattern as the insert: commit on
        ' success, rollback and False on any failure.
        Dim DBAziendaLocal As OdbcConnection
        Dim Transazione As OdbcTransaction

        Try
            DBAziendaLocal = New OdbcConnection
            DBAziendaLocal.ConnectionString = Login.DBAziendaString
            DBAziendaLocal.Open()
            Transazione = DBAziendaLocal.BeginTransaction

            ' A False from the inner UPDATE, including the case where no row matched, becomes an
            ' exception so the transaction is rolled back.
            If Not Me.ModificaFormulaVelvoro(DBAziendaLocal, Transazione, CodiceProdotto, ValoreA1, ValoreA2, ValoreA3, ValoreB1, ValoreB2, ValoreB3, ValoreC1, ValoreC2, ValoreC3, ValoreD1, ValoreD2, ValoreD3, ValoreE1, ValoreE2, ValoreE3, ValoreF1, ValoreF2, ValoreF3, SegnoA, SegnoAB, SegnoBC, SegnoCD, SegnoDE, SegnoEF) Then
                Throw New Exception("er_ModificaFormulaVelvoro")
            End If

            Transazione.Commit()

            DBAziendaLocal.Close()

            Return True
        Catch ex As Exception
            If Transazione IsNot Nothing Then Transazione.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBAziendaLocal.State <> ConnectionState.Closed Then
                DBAziendaLocal.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' UPDATE della linea di tabella VELVORO_PROD_FORMUL relativa ad un Codice Prodotto
    ''' </summary>
    ''' <param name="CodiceProdotto">chiave tabella VELVORO_PROD_FORMUL</param>
    Public Function ModificaFormulaVelvoro(
                        ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                        ByVal CodiceProdotto As String,
                        ByVal ValoreA1 As Decimal,
                        ByVal ValoreA2 As Decimal,
                        ByVal ValoreA3 As Decimal,
                        ByVal ValoreB1 As Decimal,
                        ByVal ValoreB2 As Decimal,
                        ByVal ValoreB3 As Decimal,
                        ByVal ValoreC1 As Decimal,
                        ByVal ValoreC2 As Decimal,
                        ByVal ValoreC3 As Decimal,
                        ByVal ValoreD1 As Decimal,
                        ByVal ValoreD2 As Decimal,
                        ByVal ValoreD3 As Decimal,
                        ByVal ValoreE1 As Decimal,
                        ByVal ValoreE2 As Decimal,
                        ByVal ValoreE3 As Decimal,
                        ByVal ValoreF1 As Decimal,
                        ByVal ValoreF2 As Decimal,
                        ByVal ValoreF3 As Decimal,
                        ByVal SegnoA As String,
                        ByVal SegnoAB As String,
                        ByVal SegnoBC As String,
                        ByVal SegnoCD As String,
                        ByVal SegnoDE As String,
                        ByVal SegnoEF As String
                        ) As Boolean
        ' Overwrites all eighteen values and six signs of the existing formula row on the caller's
        ' connection and transaction. It never inserts, so a product with no stored formula makes
        ' it fail.
        Dim Cmd As OdbcCommand
        Dim SQLQuery As String
        Dim Contatore As Integer

        Try
            'costruzione stringa di aggiornamento.
            SQLQuery = "UPDATE velvoro_prod_formul SET "
            ' Numbers use the same six-decimal rounding and comma-to-dot formatting as the INSERT,
            ' so values stored by either path are rounded the same way.
            SQLQuery += " CAMPOA1=" & System.Math.Round(ValoreA1, 6).ToString.Replace(",", ".") & ","
            SQLQuery += " CAMPOA2=" & System.Math.Round(ValoreA2, 6).ToString.Replace(",", ".") & ","
            SQLQuery += " CAMPOA3=" & System.Math.Round(ValoreA3, 6).ToString.Replace(",", ".") & ","
            SQLQuery += " CAMPOB1=" & System.Math.Round(ValoreB1, 6).ToString.Replace(",", ".") & ","
            SQLQuery += " CAMPOB2=" & System.Math.Round(ValoreB2, 6).ToString.Replace(",", ".") & ","
            SQLQuery += " CAMPOB3=" & System.Math.Round(ValoreB3, 6).ToString.Replace(",", ".") & ","
            SQLQuery += " CAMPOC1=" & System.Math.Round(ValoreC1, 6).ToString.Replace(",", ".") & ","
            SQLQuery += " CAMPOC2=" & System.Math.Round(ValoreC2, 6).ToString.Replace(",", ".") & ","
            SQLQuery += " CAMPOC3=" & System.Math.Round(ValoreC3, 6).ToString.Replace(",", ".") & ","
            SQLQuery += " CAMPOD1=" & System.Math.Round(ValoreD1, 6).ToString.Replace(",", ".") & ","
            SQLQuery += " CAMPOD2=" & System.Math.Round(ValoreD2, 6).ToString.Replace(",", ".") & ","
            SQLQuery += " CAMPOD3=" & System.Math.Round(ValoreD3, 6).ToString.Replace(",", ".") & ","
            SQLQuery += " CAMPOE1=" & System.Math.Round(ValoreE1, 6).ToString.Replace(",", ".") & ","
            SQLQuery += " CAMPOE2=" & System.Math.Round(ValoreE2, 6).ToString.Replace(",", ".") & ","
            SQLQuery += " CAMPOE3=" & System.Math.Round(ValoreE3, 6).ToString.Replace(",", ".") & ","
            SQLQuery += " CAMPOF1=" & System.Math.Round(ValoreF1, 6).ToString.Replace(",", ".") & ","
            SQLQuery += " CAMPOF2=" & System.Math.Round(ValoreF2, 6).ToString.Replace(",", ".") & ","
            SQLQuery += " CAMPOF3=" & System.Math.Round(ValoreF3, 6).ToString.Replace(",", ".") & ","
            ' The signs are filtered through Utility.ValidateString, while the WHERE values below
            ' only have their quotes doubled.
            SQLQuery += " SEGNOA='" & Utility.ValidateString(SegnoA, MatchType.NoSymbol) & "',"
            SQLQuery += " SEGNOAB='" & Utility.ValidateString(SegnoAB, MatchType.NoSymbol) & "',"
            SQLQuery += " SEGNOBC='" & Utility.ValidateString(SegnoBC, MatchType.NoSymbol) & "',"
            SQLQuery += " SEGNOCD='" & Utility.ValidateString(SegnoCD, MatchType.NoSymbol) & "',"
            SQLQuery += " SEGNODE='" & Utility.ValidateString(SegnoDE, MatchType.NoSymbol) & "',"
            SQLQuery += " SEGNOEF='" & Utility.ValidateString(SegnoEF, MatchType.NoSymbol) & "'"
            ' The row is matched on company and product code, so only the current DITTA's row is
            ' affected.
            SQLQuery += " WHERE DITTA='" & Replace(Login.Azienda, "'", "''") & "' AND CODICEPRODOTTO='" & Replace(CodiceProdotto, "'", "''") & "'"

            Cmd = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            Contatore = Cmd.ExecuteNonQuery()

            ' Exactly one updated row is required. Zero means there is no row for this company and
            ' product code, and more than one means duplicates; both are logged and return False.
            If Contatore <> 1 Then Throw New Exception("er_InserisciFormulaVelvoro")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' UPDATE o INSERT della linea di tabella VELVORO_PROD_FORMUL relativa ad un Codice Prodotto
    ''' </summary>
    ''' <param name="CodiceProdotto">Codice Prodotto</param>
    Public Function AggiornaFormulaVelvoro(
                        ByVal CodiceProdotto As String,
                        ByVal ValoreA1 As Decimal,
                        ByVal ValoreA2 As Decimal,
                        ByVal ValoreA3 As Decimal,
                        ByVal ValoreB1 As Decimal,
                        ByVal ValoreB2 As Decimal,
                        ByVal ValoreB3 As Decimal,
                        ByVal ValoreC1 As Decimal,
                        ByVal ValoreC2 As Decimal,
                        ByVal ValoreC3 As Decimal,
                        ByVal ValoreD1 As Decimal,
                        ByVal ValoreD2 As Decimal,
                        ByVal ValoreD3 As Decimal,
                        ByVal ValoreE1 As Decimal,
                        ByVal ValoreE2 As Decimal,
                        ByVal ValoreE3 As Decimal,
                        ByVal ValoreF1 As Decimal,
                        ByVal ValoreF2 As Decimal,
                        ByVal ValoreF3 As Decimal,
                        ByVal SegnoA As String,
                        ByVal SegnoAB As String,
                        ByVal SegnoBC As String,
                        ByVal SegnoCD As String,
                        ByVal SegnoDE As String,
                        ByVal SegnoEF As String
                        ) As Boolean
        ' Wrapper for the insert-or-update path. One connection and one transaction cover both the
        ' existence check and the write, so they commit or roll back together.
        Dim DBAziendaLocal As OdbcConnection
        Dim Transazione As OdbcTransaction

        Try
            DBAziendaLocal = New OdbcConnection
            DBAziendaLocal.ConnectionString = Login.DBAziendaString
            DBAziendaLocal.Open()
            Transazione = DBAziendaLocal.BeginTransaction

            ' The inner overload returns False instead of throwing, so this check is what triggers
            ' the rollback.
            If Not Me.AggiornaFormulaVelvoro(DBAziendaLocal, Transazione, CodiceProdotto, ValoreA1, ValoreA2, ValoreA3, ValoreB1, ValoreB2, ValoreB3, ValoreC1, ValoreC2, ValoreC3, ValoreD1, ValoreD2, ValoreD3, ValoreE1, ValoreE2, ValoreE3, ValoreF1, ValoreF2, ValoreF3, SegnoA, SegnoAB, SegnoBC, SegnoCD, SegnoDE, SegnoEF) Then
                Throw New Exception("er_AggiornaFormulaVelvoro")
            End If

            Transazione.Commit()

            DBAziendaLocal.Close()

            Return True
        Catch ex As Exception
            If Transazione IsNot Nothing Then Transazione.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBAziendaLocal.State <> ConnectionState.Closed Then
                DBAziendaLocal.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' UPDATE o INSERT della linea di tabella VELVORO_PROD_FORMUL relativa ad un Codice Prodotto
    ''' </summary>
    ''' <param name="CodiceProdotto">Codice Prodotto</param>
    Public Function AggiornaFormulaVelvoro(
                        ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                        ByVal CodiceProdotto As String,
                        ByVal ValoreA1 As Decimal,
                        ByVal ValoreA2 As Decimal,
                        ByVal ValoreA3 As Decimal,
                        ByVal ValoreB1 As Decimal,
                        ByVal ValoreB2 As Decimal,
                        ByVal ValoreB3 As Decimal,
                        ByVal ValoreC1 As Decimal,
                        ByVal ValoreC2 As Decimal,
                        ByVal ValoreC3 As Decimal,
                        ByVal ValoreD1 As Decimal,
                        ByVal ValoreD2 As Decimal,
                        ByVal ValoreD3 As Decimal,
                        ByVal ValoreE1 As Decimal,
                        ByVal ValoreE2 As Decimal,
                        ByVal ValoreE3 As Decimal,
                        ByVal ValoreF1 As Decimal,
                        ByVal ValoreF2 As Decimal,
                        ByVal ValoreF3 As Decimal,
                        ByVal SegnoA As String,
                        ByVal SegnoAB As String,
                        ByVal SegnoBC As String,
                        ByVal SegnoCD As String,
                        ByVal SegnoDE As String,
                        ByVal SegnoEF As String
                        ) As Boolean
        ' Decides between UPDATE and INSERT by counting the stored rows for the current company
        ' and product code, then delegates on the same connection and transaction. The count runs
        ' inside DBdataTran, so it sees rows written earlier in the same transaction.
        Dim Cmd As OdbcCommand
        Dim SQLQuery As String

        Try
            'costruzione stringa di lettura per vedere se OK
            SQLQuery = "SELECT count(CODICEPRODOTTO) FROM velvoro_prod_formul WHERE DITTA='" & Replace(Login.Azienda, "'", "''") & "' AND CODICEPRODOTTO='" & Replace(CodiceProdotto, "'", "''") & "' "

            ' The count filters on the same DITTA and CODICEPRODOTTO pair as the UPDATE's WHERE
            ' clause, so the update path is taken only when its target row exists. With two or
            ' more rows, the update still fails its one-row check.
            Cmd = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            ' The count is compared late-bound against zero. Any existing row with this code
            ' under the current DITTA leads to the update path. Only a count of zero leads to the
            ' insert.
            If Cmd.ExecuteScalar > 0 Then
                ' A failed update is rethrown so this method logs it and returns False. The
                ' caller's transaction is left for the caller to roll back.
                If Not Me.ModificaFormulaVelvoro(DBdata, DBdataTran, CodiceProdotto, ValoreA1, ValoreA2, ValoreA3, ValoreB1, ValoreB2, ValoreB3, ValoreC1, ValoreC2, ValoreC3, ValoreD1, ValoreD2, ValoreD3, ValoreE1, ValoreE2, ValoreE3, ValoreF1, ValoreF2, ValoreF3, SegnoA, SegnoAB, SegnoBC, SegnoCD, SegnoDE, SegnoEF) Then
                    Throw New Exception("er_ModificaFormulaVelvoro")
                End If
            Else
                ' Reached only when the count is zero. The new row gets its lock and stamp fields
                ' from the insert overload.
                If Not Me.InserisciFormulaVelvoro(DBdata, DBdataTran, CodiceProdotto, ValoreA1, ValoreA2, ValoreA3, ValoreB1, ValoreB2, ValoreB3, ValoreC1, ValoreC2, ValoreC3, ValoreD1, ValoreD2, ValoreD3, ValoreE1, ValoreE2, ValoreE3, ValoreF1, ValoreF2, ValoreF3, SegnoA, SegnoAB, SegnoBC, SegnoCD, SegnoDE, SegnoEF) Then
                    Throw New Exception("er_InserisciFormulaVelvoro")
                End If
            End If

            ' True means one row was either updated or inserted within DBdataTran; nothing is
            ' committed here.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Calcolo del valore Y della Formula Velvoro inversa e i parametri memorizzati nella tabella VELVORO_PROD_FORMUL x Codice Prodotto.
    ''' </summary>
    ''' <param name="CodiceProdotto">Codice Prodotto.</param>
    ''' <param name="ValoreX">Valote della X.</param>
    ''' <returns>valore Y di tipo Decimal</returns>
    Public Function CalcolaValoreFormulaVelvoro(
                        ByVal CodiceProdotto As String,
                        ByVal ValoreX As Decimal
                        ) As Decimal
        ' Opens a private connection, delegates the calculation to the overload that takes a
        ' connection, and closes the connection again; no transaction is used.
        Dim DBAziendaLocal As OdbcConnection

        Try
            DBAziendaLocal = New OdbcConnection
            DBAziendaLocal.ConnectionString = Login.DBAziendaString
            DBAziendaLocal.Open()

            Dim returnValue As Decimal
            returnValue = CalcolaValoreFormulaVelvoro(DBAziendaLocal, CodiceProdotto, ValoreX)

            DBAziendaLocal.Close()
            Return returnValue
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Return Nothing in a Decimal function yields 0, so the caller cannot tell a failure
            ' from a calculated Y of zero.
            Return Nothing
        Finally
            ' The connection is closed here when the delegated call threw after Open. On success
            ' it was already closed and the check skips it.
            If DBAziendaLocal.State <> ConnectionState.Closed Then
                DBAziendaLocal.Close()
            End If
        End Try
    End Function

End Class
