' Maintains parent-to-component rows in the dt_distin table and its alternative counterpart
' dt_distin_alt, and computes how deep a component sits in the parent hierarchy. Each public
' operation comes in two overloads. One opens its own ODBC connection from Login.DBAziendaString,
' begins a transaction and calls the other. It commits when that call returns True and rolls back
' otherwise. The overloads that receive a connection and transaction log any exception and return
' False instead of throwing, so only the outermost owner of the transaction decides between commit
' and rollback. The level calculation recurses upward through standard parents, alternative
' parents and open production orders.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions

Partial Public Class FunzioniDistintaBase

    ''' <summary>
    ''' Inserts CodiceFiglio as a new intermediate node under CodicePadre. Every current direct
    ''' child of CodicePadre is flagged with True under CodicePadre, then re-attached beneath
    ''' CodiceFiglio. For example, with P having children A and B and new node N, the result is P→N,
    ''' N→A and N→B, while P→A and P→B remain in the alternative table with the True flag. Runs
    ''' inside the caller's transaction and never commits or rolls back itself.
    ''' </summary>
    Public Overloads Function RaggruppaFigliAlternativo( _
                        ByRef DBdata As OdbcConnection, _
                        ByRef DBdataTran As OdbcTransaction, _
                        CodicePadre As String, _
                        CodiceFiglio As String, _
                        Coefficiente As Decimal, _
                        DataInizio As Integer, _
                        DataFine As Integer, _
                        Sequenza As Integer, _
                        Recupero As Boolean, _
                        Scarto As Decimal, _
                        FaseProduzioneAssociata As String, _
                        LineaProduzione As String, _
                        ImpegnaSotto As Boolean, _
                        Escludi As Boolean _
                        ) As Boolean
        Try
            ' The child list is read once, before any write, and iterated twice. The second loop
            ' therefore copies the values the children had before the first loop changed them.
            Dim definizioneDistinta = RecuperaFigliDiretti(DBdata, DBdataTran, CodicePadre, 0, LineaProduzione)
            If definizioneDistinta Is Nothing Then
                Throw New Exception("er_RecuperaFigliDiretti " & CodicePadre)
            End If
            For Each elemento In definizioneDistinta
                ' An alternative child that already carries Escludi is left untouched under
                ' CodicePadre, but the second loop still copies it under CodiceFiglio.
                If elemento.Alternativa Then
                    If Not elemento.Escludi Then
                        ' The row's own Sequenza is passed both as the key (SequenzaOrigine) and
                        ' as the new value, so the row keeps its position. The other fields are
                        ' rewritten with their current values, and only ESCLUDI is forced to true.
                        If Not ModificaDistintaAlternativa(DBdata,
                                                           DBdataTran,
                                                           elemento.Padre,
                                                           elemento.Codice,
                                                           elemento.Sequenza,
                                                           elemento.LineaProduzione,
                                                           elemento.Coefficiente,
                                                           elemento.DataInizio,
                                                           elemento.DataFine,
                                                           elemento.Sequenza,
                                                           elemento.Recupero,
                                                           elemento.Scarto,
                                                           elemento.FaseProduzioneAssociata,
                                                           elemento.ImpegnaSotto,
                                                           True) Then
                            Throw New Exception("er_ModificaDistintaAlternativa " & elemento.Codice)
                        End If
                    End If
                Else
                    ' Standard children are passed to AggiungiFiglioAlternativo under the same
                    ' parent with True as the last argument. The method's LineaProduzione is used
                    ' here, not the element's.
                    If Not AggiungiFiglioAlternativo(DBdata,
                                                     DBdataTran,
                                                     elemento.Padre,
                                                     elemento.Codice,
                                                     elemento.Coefficiente,
                                                     elemento.DataInizio,
                                                     elemento.DataFine,
                                                     elemento.Sequenza,
                                                     elemento.Recupero,
                                                     elemento.Scarto,
                                                     elemento.FaseProduzioneAssociata,
                                                     LineaProduzione,
                                                     elemento.ImpegnaSotto,
                                                     True) Then
                        Throw New Exception("er_AggiungiFiglioAlternativo " & elemento.Codice)
                    End If
                End If
            Next
            ' The new node gets exactly the caller's values, including the caller's own Escludi
            ' flag.
            If Not AggiungiFiglioAlternativo(DBdata,
                                             DBdataTran,
                                             CodicePadre,
                                             CodiceFiglio,
                                             Coefficiente,
                                             DataInizio,
                                             DataFine,
                                             Sequenza,
                                             Recupero,
                                             Scarto,
                                             FaseProduzioneAssociata,
                                             LineaProduzione,
                                             ImpegnaSotto,
                                             Escludi) Then
                Throw New Exception("er_AggiungiFiglioAlternativo " & CodiceFiglio)
            End If
            ' Every original child, whether already excluded or not, goes under CodiceFiglio with
            ' its original coefficient, dates, sequence and Escludi flag.
            For Each elemento In definizioneDistinta
                If Not AggiungiFiglioAlternativo(DBdata,
                                                 DBdataTran,
                                                 CodiceFiglio,
                                                 elemento.Codice,
                                                 elemento.Coefficiente,
                                                 elemento.DataInizio,
                                                 elemento.DataFine,
                                                 elemento.Sequenza,
                                                 elemento.Recupero,
                                                 elemento.Scarto,
                                                 elemento.FaseProduzioneAssociata,
                                                 LineaProduzione,
                                                 elemento.ImpegnaSotto,
                                                 elemento.Escludi) Then
                    Throw New Exception("er_AggiungiFiglioAlternativo " & elemento.Codice)
                End If
            Next

            Return True
        Catch ex As Exception
            ' Writes made before the failure stay pending in the caller's transaction. Returning
            ' False is the only signal the caller gets to roll them back.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Self-contained entry point for AggiungiPadre. It owns the connection and transaction, so a
    ''' False from the inner overload undoes both the insert and the re-parenting done there.
    ''' </summary>
    Public Function AggiungiPadre(
                        CodiceNonno As String,
                        CodicePadre As String,
                        CodiceFiglio As String,
                        Coefficiente As Decimal,
                        DataInizio As Integer,
                        DataFine As Integer,
                        Sequenza As Integer,
                        Recupero As Boolean,
                        Scarto As Decimal,
                        FaseProduzioneAssociata As String,
                        RiallineaDistintaProdDaGriglia As Boolean
                        ) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        ' Starts as Nothing so the Catch can tell whether BeginTransaction was ever reached before
        ' trying to roll back.
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not AggiungiPadre(DBdata,
                                 DBdataTran,
                                 CodiceNonno,
                                 CodicePadre,
                                 CodiceFiglio,
                                 Coefficiente,
                                 DataInizio,
                                 DataFine,
                                 Sequenza,
                                 Recupero,
                                 Scarto,
                                 FaseProduzioneAssociata,
                                 RiallineaDistintaProdDaGriglia) Then
                ' Turning the False result into an exception routes it through the Catch, which
                ' performs the rollback.
                Throw New Exception("impossibile aggiungere figlio")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBdataTran is still Nothing when Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            ' Covers the failure paths; on success the connection was already closed right after
            ' Commit.
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Places CodicePadre between CodiceNonno and CodiceFiglio in dt_distin. It inserts the row
    ''' CodiceNonno→CodicePadre, then moves the existing CodiceNonno→CodiceFiglio row under
    ''' CodicePadre. For example, with A→C and new parent B, the result is A→B and B→C. It then
    ''' raises the stored minimum level of CodiceFiglio when needed and can realign CodicePadre.
    ''' </summary>
    Public Function AggiungiPadre(
                        ByRef DBdata As OdbcConnection,
                        ByRef DBdataTran As OdbcTransaction,
                        CodiceNonno As String,
                        CodicePadre As String,
                        CodiceFiglio As String,
                        Coefficiente As Decimal,
                        DataInizio As Integer,
                        DataFine As Integer,
                        Sequenza As Integer,
                        Recupero As Boolean,
                        Scarto As Decimal,
                        FaseProduzioneAssociata As String,
                        RiallineaProdDaGriglia As Boolean
                        ) As Boolean
        Try
            Dim SqlString As String
            ' STATO and FORMULA are written as empty strings and INUSE as 0. The ? markers are
            ' bound by position because ODBC ignores parameter names, so the AddWithValue calls
            ' below must stay in the order PWUTENTE, DITTA, PADRE, CODICE,
            ' FASEPRODUZIONEASSOCIATA.
            SqlString = "INSERT INTO dt_distin(INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,PADRE,CODICE,SEQUENZA,DATAINIZIO,DATAFINE,COEFFICIENTE,FORMULA,RECUPERO,SCARTO,FASEPRODUZIONEASSOCIATA)"
            SqlString = SqlString & " VALUES(0,'','',?,'',?,'',"
            SqlString = SqlString & "?,"
            SqlString = SqlString & "?,"
            ' Integer values are concatenated straight into the SQL text rather than bound.
            SqlString = SqlString & Sequenza & ","
            SqlString = SqlString & DataInizio & ","
            SqlString = SqlString & DataFine & ","
            ' Rounded to 8 decimals, and a comma decimal separator is turned into a dot so the
            ' literal is valid SQL in any culture. For example, 1.234567891 becomes 1.23456789,
            ' which an Italian locale prints as "1,23456789" before the replace. The update
            ' methods below round to 6 decimals instead.
            SqlString = SqlString & Math.Round(Coefficiente, 8).ToString.Replace(",", ".") & ","
            SqlString = SqlString & "'',"
            ' RECUPERO is stored as the text 'true' or 'false', the same form the update methods
            ' produce with ToString.ToLower.
            If Recupero Then
                SqlString = SqlString & "'true',"
            Else
                SqlString = SqlString & "'false',"
            End If
            SqlString = SqlString & Math.Round(Scarto, 8).ToString.Replace(",", ".") & ","
            SqlString = SqlString & "?)"
            Dim comm As New Odbc.OdbcCommand(SqlString, DBdata, DBdataTran)
            comm.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            comm.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            ' The new row has CodiceNonno as PADRE and CodicePadre as CODICE. A Nothing result
            ' from ValidateString is bound as an empty string.
            comm.Parameters.AddWithValue("@PADRE", If(Utility.ValidateString(CodiceNonno, TelnoVan.TelnoVan.MatchType.alfaNumericNospace), ""))
            comm.Parameters.AddWithValue("@CODICE", If(Utility.ValidateString(CodicePadre, TelnoVan.TelnoVan.MatchType.alfaNumericNospace), ""))
            comm.Parameters.AddWithValue("@FASEPRODUZIONEASSOCIATA", If(FaseProduzioneAssociata, ""))
            ' Exactly one inserted row is required; any other count aborts the operation.
            If comm.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_AggiungiPadre")
            End If
            ' Taken after the insert, so the sequence is the next free one under CodicePadre with
            ' an empty production line. It becomes the moved child's position, while the Sequenza
            ' argument went to the new CodiceNonno→CodicePadre row.
            Dim numSequenza = CalcolaNumSequenzaSuccessivo(DBdata, DBdataTran, CodicePadre, "")
            ' Positional order is new PADRE, CODICE, old PADRE. That is why the third parameter is
            ' CodiceNonno even though the SQL repeats the PADRE column.
            SqlString = "UPDATE dt_distin SET PADRE = ?"
            SqlString = SqlString & ", SEQUENZA = " & numSequenza
            SqlString = SqlString & " WHERE CODICE = ?"
            SqlString = SqlString & " AND PADRE = ?"
            comm = New Odbc.OdbcCommand(SqlString, DBdata, DBdataTran)
            comm.Parameters.AddWithValue("@PADRE", If(Utility.ValidateString(CodicePadre, TelnoVan.TelnoVan.MatchType.alfaNumericNospace), ""))
            comm.Parameters.AddWithValue("@CODICE", If(Utility.ValidateString(CodiceFiglio, TelnoVan.TelnoVan.MatchType.alfaNumericNospace), ""))
            comm.Parameters.AddWithValue("@NONNO", If(Utility.ValidateString(CodiceNonno, TelnoVan.TelnoVan.MatchType.alfaNumericNospace), ""))
            ' Fails if CodiceFiglio is not exactly once under CodiceNonno. That covers both a
            ' missing link and several rows for the same pair with different sequences.
            If comm.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_UpdatePadre")
            End If
            ' Computed after the re-parenting, so the child's new path through CodicePadre is
            ' already visible to the level query.
            Dim nuovoLivello = CalcolaLivelloAttuale(DBdata, DBdataTran, CodiceFiglio)
            ' The level can only rise. A stored 2 with a new level of 3 becomes 3, while a stored
            ' 4 stays 4. The value appears twice because {0} and {1} are filled from the same
            ' variable.
            SqlString = String.Format(
                "UPDATE an_prod SET LIVELLOMINIMODISTINTABASE = CASE WHEN LIVELLOMINIMODISTINTABASE < {0} THEN {1} ELSE LIVELLOMINIMODISTINTABASE END",
                nuovoLivello,
                nuovoLivello
                ) +
                " WHERE CODICE = ?"
            comm = New Odbc.OdbcCommand(SqlString, DBdata, DBdataTran)
            comm.Parameters.AddWithValue("@CODICE", If(CodiceFiglio, ""))
            ' The affected row count is not checked, so a product missing from an_prod does not
            ' fail the operation.
            comm.ExecuteNonQuery()
            ' Realignment runs on CodicePadre, inside the same transaction, only when the caller
            ' asks for it.
            If RiallineaProdDaGriglia Then
                If Not RiallineaDistintaProdDaGriglia(DBdata,
                                                      DBdataTran,
                                                      CodicePadre) Then
                    Throw New Exception("er_RiallineaDistintaProdDaGriglia")
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Self-contained entry point for AggiungiPadreAlternativo, with the same open, transaction,
    ''' commit or rollback pattern as the other wrappers.
    ''' </summary>
    Public Function AggiungiPadreAlternativo(
                        CodiceNonno As String,
                        CodicePadre As String,
                        CodiceFiglio As String,
                        Coefficiente As Decimal,
                        DataInizio As Integer,
                        DataFine As Integer,
                        Sequenza As Integer,
                        Recupero As Boolean,
                        Scarto As Decimal,
                        FaseProduzioneAssociata As String,
        LineaProduzione As String,
                        ImpegnaSotto As Boolean,
                        Escludi As Boolean
                        ) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not AggiungiPadreAlternativo(DBdata,
                                 DBdataTran,
                                 CodiceNonno,
                                 CodicePadre,
                                 CodiceFiglio,
                                 Coefficiente,
                                 DataInizio,
                                 DataFine,
                                 Sequenza,
                                 Recupero,
                                 Scarto,
                                 FaseProduzioneAssociata,
                                 LineaProduzione,
                                 ImpegnaSotto,
                                 Escludi) Then
                Throw New Exception("impossibile aggiungere figlio")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Alternative-table counterpart of AggiungiPadre, scoped to one production line. It first
    ''' looks up how CodiceFiglio currently hangs under CodiceNonno. That link is then flagged with
    ''' True, CodiceNonno→CodicePadre is added with the caller's values, and CodiceFiglio is
    ''' re-attached under CodicePadre with the looked-up values.
    ''' </summary>
    Public Function AggiungiPadreAlternativo(
                        ByRef DBdata As OdbcConnection,
                        ByRef DBdataTran As OdbcTransaction,
                        CodiceNonno As String,
                        CodicePadre As String,
                        CodiceFiglio As String,
                        Coefficiente As Decimal,
                        DataInizio As Integer,
                        DataFine As Integer,
                        Sequenza As Integer,
                        Recupero As Boolean,
                        Scarto As Decimal,
                        FaseProduzioneAssociata As String,
                        LineaProduzione As String,
                        ImpegnaSotto As Boolean,
                        Escludi As Boolean
                        ) As Boolean
        Try
            Dim definizioneDistinta = RecuperaDefinizioneDistintaAlternativa(DBdata,
                                                                             DBdataTran,
                                                                             CodiceNonno,
                                                                             CodiceFiglio,
                                                                             LineaProduzione)
            ' An empty Codice in the returned definition means no link was found between
            ' CodiceNonno and CodiceFiglio for this line.
            If definizioneDistinta.Codice.IsEmpty Then
                Throw New Exception("er_RecuperaDefinizioneDistintaAlternativa " & CodiceNonno & " " & CodiceFiglio)
            End If
            ' An existing alternative row is rewritten in place, keeping its sequence. A link
            ' found only as a standard row gets an alternative copy instead, and both branches
            ' pass True as the final flag.
            If definizioneDistinta.Alternativa Then
                If Not ModificaDistintaAlternativa(DBdata,
                                                   DBdataTran,
                                                   definizioneDistinta.Padre,
                                                   definizioneDistinta.Codice,
                                                   definizioneDistinta.Sequenza,
                                                   definizioneDistinta.LineaProduzione,
                                                   definizioneDistinta.Coefficiente,
                                                   definizioneDistinta.DataInizio,
                                                   definizioneDistinta.DataFine,
                                                   definizioneDistinta.Sequenza,
                                                   definizioneDistinta.Recupero,
                                                   definizioneDistinta.Scarto,
                                                   definizioneDistinta.FaseProduzioneAssociata,
                                                   definizioneDistinta.ImpegnaSotto,
                                                   True) Then
                    Throw New Exception("er_ModificaDistintaAlternativa " & definizioneDistinta.Codice)
                End If
            Else
                If Not AggiungiFiglioAlternativo(DBdata,
                                                 DBdataTran,
                                                 definizioneDistinta.Padre,
                                                 definizioneDistinta.Codice,
                                                 definizioneDistinta.Coefficiente,
                                                 definizioneDistinta.DataInizio,
                                                 definizioneDistinta.DataFine,
                                                 definizioneDistinta.Sequenza,
                                                 definizioneDistinta.Recupero,
                                                 definizioneDistinta.Scarto,
                                                 definizioneDistinta.FaseProduzioneAssociata,
                                                 LineaProduzione,
                                                 definizioneDistinta.ImpegnaSotto,
                                                 True) Then
                    Throw New Exception("er_AggiungiFiglioAlternativo " & definizioneDistinta.Padre & " " & definizioneDistinta.Codice)
                End If
            End If
            ' The new intermediate node takes the caller's coefficient, dates, sequence, flags and
            ' Escludi value.
            If Not AggiungiFiglioAlternativo(DBdata,
                                             DBdataTran,
                                             CodiceNonno,
                                             CodicePadre,
                                             Coefficiente,
                                             DataInizio,
                                             DataFine,
                                             Sequenza,
                                             Recupero,
                                             Scarto,
                                             FaseProduzioneAssociata,
                                             LineaProduzione,
                                             ImpegnaSotto,
                                             Escludi) Then
                Throw New Exception("er_AggiungiFiglioAlternativo " & CodiceNonno & " " & CodicePadre)
            End If
            ' Computed after the CodiceNonno→CodicePadre row exists, and per production line, so
            ' CodiceFiglio lands after CodicePadre's existing children on that line.
            Dim nuovaSequenza = CalcolaNumSequenzaSuccessivo(DBdata, DBdataTran, CodicePadre, LineaProduzione)
            ' Only the sequence is new here. Coefficient, dates, waste, phase, ImpegnaSotto and
            ' Escludi come from the link that was just flagged under CodiceNonno, so the child
            ' keeps its old quantities.
            If Not AggiungiFiglioAlternativo(DBdata,
                                             DBdataTran,
                                             CodicePadre,
                                             CodiceFiglio,
                                             definizioneDistinta.Coefficiente,
                                             definizioneDistinta.DataInizio,
                                             definizioneDistinta.DataFine,
                                             nuovaSequenza,
                                             definizioneDistinta.Recupero,
                                             definizioneDistinta.Scarto,
                                             definizioneDistinta.FaseProduzioneAssociata,
                                             LineaProduzione,
                                             definizioneDistinta.ImpegnaSotto,
                                             definizioneDistinta.Escludi) Then
                Throw New Exception("er_AggiungiFiglioAlternativo " & CodicePadre & " " & CodiceFiglio)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the length of the longest upward path from CodiceComponente, counting standard
    ''' parents, alternative parents and open production orders. A component with no parents gets 0.
    ''' An exception here also yields 0, which the caller's CASE then treats as no raise.
    ''' </summary>
    Public Function CalcolaLivelloAttuale(
                ByRef DBdata As OdbcConnection,
                ByRef DBdataTran As OdbcTransaction,
                CodiceComponente As String
                ) As Integer
        Try
            ' Starts the recursion with an empty visited list.
            Return RecuperaPadriXLivelloAttuale(DBdata, DBdataTran, CodiceComponente, "")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Recursive step. The result is 1 if the component has at least one parent in any of the three
    ''' sources, plus the highest result among those parents. For example, with C under B and B
    ''' under A, A has no parents and gives 0, B gives 1+0=1, and C gives 1+1=2. listaCompAnaliz
    ''' holds the codes already visited, comma separated with a trailing comma, and is used to stop
    ''' cycles.
    ''' </summary>
    Private Function RecuperaPadriXLivelloAttuale(
                ByRef DBdata As OdbcConnection,
                ByRef DBdataTran As OdbcTransaction,
                CodiceComponente As String,
                ByRef listaCompAnaliz As String
                ) As Integer
        Try
            Dim ret = 0
            ' Splitting always yields at least one element; an empty list gives one empty string.
            ' So the NOT IN list below never ends up empty, which would be invalid SQL. As a side
            ' effect, an empty PADRE is always excluded.
            Dim esclusi = listaCompAnaliz.Split(","c)
            Dim sql = "SELECT DISTINCT PADRE FROM dt_distin WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND CODICE=?"
            sql &= " AND PADRE NOT IN(" & String.Join(",", esclusi.Select(Function(x) "?")) & ")"
            ' Today's date in eight-digit yyyyMMdd form is compared with the integer DATAINIZIO
            ' and DATAFINE columns, so only standard links valid today count.
            sql &= " AND DATAINIZIO<=" & DateTime.Now.ToString("yyyyMMdd") & " AND DATAFINE>=" & DateTime.Now.ToString("yyyyMMdd")
            Dim comm As New OdbcCommand(sql, DBdata, DBdataTran)
            comm.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            comm.Parameters.AddWithValue("@CODICE", If(CodiceComponente, ""))
            ' One value per placeholder, bound in the same order as the ? markers generated above.
            For Each codiceEscluso In esclusi
                comm.Parameters.AddWithValue("@ESCLUSO", codiceEscluso)
            Next
            Dim da As Odbc.OdbcDataAdapter
            da = New Odbc.OdbcDataAdapter(comm)
            Dim DTDBtemp As New DataTable
            da.Fill(DTDBtemp)
            ' Any valid standard parent adds one level for this step.
            If DTDBtemp.Rows.Count > 0 Then
                ret += 1
            End If
            Dim listaPrincipale As IEnumerator(Of DataRow) = DTDBtemp.Rows.GetEnumerator
            Dim listaLivelli As New List(Of Integer)
            Do While listaPrincipale.MoveNext
                ' Each standard parent gets its own copy of the visited list, so codes reached in
                ' one branch do not filter a sibling branch; the path alone still stops cycles.
                Dim listaRamo As String = listaCompAnaliz & listaPrincipale.Current!PADRE & ","
                listaLivelli.Add(RecuperaPadriXLivelloAttuale(DBdata, DBdataTran, listaPrincipale.Current!PADRE, listaRamo))
            Loop
            ' Alternative parents are read without the validity-date filter. Besides the
            ' ESCLUDI='false' condition, codes on the visited list are skipped.
            sql = "SELECT DISTINCT PADRE FROM dt_distin_alt WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') "
            sql &= " AND CODICE=? AND ESCLUDI='false'"
            sql &= " AND PADRE NOT IN(" & String.Join(",", esclusi.Select(Function(x) "?")) & ")"
            comm = New OdbcCommand(sql, DBdata, DBdataTran)
            comm.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            comm.Parameters.AddWithValue("@CODICE", If(CodiceComponente, ""))
            For Each codiceEscluso In esclusi
                comm.Parameters.AddWithValue("@ESCLUSO", codiceEscluso)
            Next
            da = New Odbc.OdbcDataAdapter(comm)
            Dim DTDBtemp_alt As New DataTable
            da.Fill(DTDBtemp_alt)
            ' The later sources add the step only if an earlier source has not already added it,
            ' so this component contributes at most 1.
            If ret = 0 AndAlso DTDBtemp_alt.Rows.Count > 0 Then
                ret += 1
            End If
            Dim listaAlternativi As IEnumerator(Of DataRow) = DTDBtemp_alt.Rows.GetEnumerator
            Do While listaAlternativi.MoveNext
                ' Unlike the standard branch, the shared list is appended to and passed ByRef.
                ' Codes visited under one alternative parent are then excluded for its later
                ' siblings, for the order query below, and for the caller.
                listaCompAnaliz &= listaAlternativi.Current!PADRE & ","
                listaLivelli.Add(RecuperaPadriXLivelloAttuale(DBdata, DBdataTran, listaAlternativi.Current!PADRE, listaCompAnaliz))
            Loop
            ' Rebuilt from the grown list so the order query also skips every code reached through
            ' alternative parents.
            esclusi = listaCompAnaliz.Split(","c)
            ' A product counts as a parent when an order not in state 'F' has a dt_ordprz_dis row
            ' for this component that is not marked SALDARIGADISTINTA 'true'. The component itself
            ' is excluded as its own parent.
            sql = "SELECT DISTINCT CODICEPRODOTTO FROM dt_ordprz"
            sql &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') "
            sql &= " AND STATOORDINE <> 'F' AND CODICEPRODOTTO NOT IN (" & String.Join(",", esclusi.Select(Function(x) "?")) & ")"
            sql &= " AND CODICEPRODOTTO <> ?"
            sql &= " AND CHIAVE IN ("
            sql &= "   SELECT CHIAVEORDINE FROM dt_ordprz_dis"
            sql &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            sql &= " AND (STATO IS NULL OR STATO='')"
            sql &= "   AND CODICEPRODOTTO = ?"
            sql &= "   AND SALDARIGADISTINTA <> 'true' )"
            comm = New OdbcCommand(sql, DBdata, DBdataTran)
            ' Positional order is DITTA, the excluded codes, the component code, then DITTA and
            ' component code again for the subquery. It has to match the placeholders exactly.
            comm.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            For Each codiceEscluso In esclusi
                comm.Parameters.AddWithValue("@ESCLUSO", codiceEscluso)
            Next
            comm.Parameters.AddWithValue("@CODICEPRODOTTO", If(CodiceComponente, ""))
            comm.Parameters.AddWithValue("@DITTA_DIS", If(Login.Azienda, ""))
            comm.Parameters.AddWithValue("@CODICEPRODOTTO_DIS", If(CodiceComponente, ""))
            da = New Odbc.OdbcDataAdapter(comm)
            Dim DTDBtemp_alt_ordprz As New DataTable
            da.Fill(DTDBtemp_alt_ordprz)
            If ret = 0 AndAlso DTDBtemp_alt_ordprz.Rows.Count > 0 Then
                ret += 1
            End If
            Dim listaAlternativi_ordprz As IEnumerator(Of DataRow) = DTDBtemp_alt_ordprz.Rows.GetEnumerator
            Do While listaAlternativi_ordprz.MoveNext
                listaCompAnaliz &= listaAlternativi_ordprz.Current!CODICEPRODOTTO & ","
                listaLivelli.Add(RecuperaPadriXLivelloAttuale(DBdata, DBdataTran, listaAlternativi_ordprz.Current!CODICEPRODOTTO, listaCompAnaliz))
            Loop
            ' Adds the deepest branch. An empty list adds 0, so a component whose only parents are
            ' roots returns 1.
            ret += (If(listaLivelli.Count > 0, listaLivelli.Max, 0))
            Return ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' A failure at any depth makes that branch count as 0 instead of aborting the whole
            ' calculation.
            Return 0
        End Try
    End Function

        ''' <summary>
        ''' Self-contained entry point for ModificaDistinta. It opens the connection and transaction
        ''' and commits only if the inner overload succeeds.
        ''' </summary>
        Public Function ModificaDistinta(
                        CodicePadre As String,
                        CodiceFiglio As String,
                        SequenzaOrigine As Integer,
                        Coefficiente As Decimal,
                        DataInizio As Integer,
                        DataFine As Integer,
                        Sequenza As Integer,
                        Recupero As Boolean,
                        Scarto As Decimal,
                        FaseProduzioneAssociata As String,
                        RiallineaProdDaGriglia As Boolean
                        ) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not ModificaDistinta(DBdata,
                                    DBdataTran,
                                    CodicePadre,
                                    CodiceFiglio,
                                    SequenzaOrigine,
                                    Coefficiente,
                                    DataInizio,
                                    DataFine,
                                    Sequenza,
                                    Recupero,
                                    Scarto,
                                    FaseProduzioneAssociata,
                                    RiallineaProdDaGriglia) Then
                Throw New Exception("er_ModificaDistinta")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Rewrites one dt_distin row identified by company, parent, child and its current sequence
    ''' (SequenzaOrigine). Sequenza is the new position, so a row can be moved and edited in one
    ''' statement. PWDATA, PWUTENTE and PWPROGRAMMA record who changed it.
    ''' </summary>
    Public Function ModificaDistinta(
                        ByRef DBdata As OdbcConnection,
                        ByRef DBdataTran As OdbcTransaction,
                        CodicePadre As String,
                        CodiceFiglio As String,
                        SequenzaOrigine As Integer,
                        Coefficiente As Decimal,
                        DataInizio As Integer,
                        DataFine As Integer,
                        Sequenza As Integer,
                        Recupero As Boolean,
                        Scarto As Decimal,
                        FaseProduzioneAssociata As String,
                        RiallineaProdDaGriglia As Boolean
                        ) As Boolean
        Try
            Dim SqlString As String
            SqlString = "UPDATE dt_distin"
            SqlString &= " SET PWDATA=CURRENT_TIMESTAMP,"
            SqlString &= " PWUTENTE=?,"
            SqlString &= " PWPROGRAMMA=?,"
            SqlString &= " SEQUENZA=" & Sequenza & ","
            SqlString &= " DATAINIZIO=" & DataInizio & ","
            SqlString &= " DATAFINE=" & DataFine & ","
            ' Coefficient and waste are rounded to 6 decimals here, with a comma decimal separator
            ' turned into a dot as in the insert.
            SqlString &= " COEFFICIENTE=" & Math.Round(Coefficiente, 6).ToString.Replace(",", ".") & ","
            SqlString &= " RECUPERO='" & Recupero.ToString.ToLower & "',"
            SqlString &= " SCARTO=" & Math.Round(Scarto, 6).ToString.Replace(",", ".") & ","
            SqlString &= " FASEPRODUZIONEASSOCIATA=?"
            ' DITTA is matched exactly, unlike the level queries, which also accept rows with a
            ' NULL or empty DITTA.
            SqlString &= " WHERE DITTA=?" & _
                         " AND PADRE=?" & _
                         " AND CODICE=?" & _
                         " AND SEQUENZA=" & SequenzaOrigine

            Dim comm As New Odbc.OdbcCommand(SqlString, DBdata, DBdataTran)
            ' Positional order is PWUTENTE, PWPROGRAMMA, FASEPRODUZIONEASSOCIATA, DITTA, PADRE,
            ' CODICE, matching the ? markers from SET through WHERE.
            comm.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            comm.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            comm.Parameters.AddWithValue("@FASEPRODUZIONEASSOCIATA", If(FaseProduzioneAssociata, ""))
            comm.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            comm.Parameters.AddWithValue("@PADRE", If(CodicePadre, ""))
            comm.Parameters.AddWithValue("@CODICE", If(CodiceFiglio, ""))
            ' Exactly one matching row must be updated. Zero rows, for example from a wrong
            ' SequenzaOrigine, makes the method log and return False.
            If comm.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciRigaLiberaOrdineAcquisto_Dati")

            ' Realignment is optional and runs for CodicePadre in the same transaction after the
            ' update succeeds.
            If RiallineaProdDaGriglia Then
                If Not RiallineaDistintaProdDaGriglia(DBdata,
                                                      DBdataTran,
                                                      CodicePadre) Then
                    Throw New Exception("er_RiallineaDistintaProdDaGriglia")
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Self-contained entry point for ModificaDistintaAlternativa, with the same transaction
    ''' handling as the other wrappers.
    ''' </summary>
    Public Function ModificaDistintaAlternativa(
                        CodicePadre As String,
                        CodiceFiglio As String,
                        SequenzaOrigine As Integer,
                        LineaProduzione As String,
                        Coefficiente As Decimal,
                        DataInizio As Integer,
                        DataFine As Integer,
                        Sequenza As Integer,
                        Recupero As Boolean,
                        Scarto As Decimal,
                        FaseProduzioneAssociata As String,
                        ImpegnaSotto As Boolean,
                        Escludi As Boolean
                        ) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not ModificaDistintaAlternativa(DBdata,
                                                DBdataTran,
                                                CodicePadre,
                                                CodiceFiglio,
                                                SequenzaOrigine,
                                                LineaProduzione,
                                                Coefficiente,
                                                DataInizio,
                                                DataFine,
                                                Sequenza,
                                                Recupero,
                                                Scarto,
                                                FaseProduzioneAssociata,
                                                ImpegnaSotto,
                                                Escludi) Then
                Throw New Exception("er_ModificaDistintaAlternativa")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Alternative-table version of ModificaDistinta. The production line is part of the row key,
    ''' and it also rewrites IMPEGNASOTTO and ESCLUDI as 'true'/'false' text.
    ''' RaggruppaFigliAlternativo and AggiungiPadreAlternativo call it with SequenzaOrigine equal to
    ''' Sequenza and Escludi True to exclude a link without moving it.
    ''' </summary>
    Public Function ModificaDistintaAlternativa(
                        ByRef DBdata As OdbcConnection,
                        ByRef DBdataTran As OdbcTransaction,
                        CodicePadre As String,
                        CodiceFiglio As String,
                        SequenzaOrigine As Integer,
                        LineaProduzione As String,
                        Coefficiente As Decimal,
                        DataInizio As Integer,
                        DataFine As Integer,
                        Sequenza As Integer,
                        Recupero As Boolean,
                        Scarto As Decimal,
                        FaseProduzioneAssociata As String,
                        ImpegnaSotto As Boolean,
                        Escludi As Boolean
                        ) As Boolean
        Try
            Dim SqlString As String
            SqlString = "UPDATE dt_distin_alt"
            SqlString &= " SET PWDATA=CURRENT_TIMESTAMP,"
            SqlString &= " PWUTENTE=?,"
            SqlString &= " PWPROGRAMMA=?,"
            SqlString &= " SEQUENZA=" & Sequenza & ","
            SqlString &= " DATAINIZIO=" & DataInizio & ","
            SqlString &= " DATAFINE=" & DataFine & ","
            SqlString &= " COEFFICIENTE=" & Math.Round(Coefficiente, 6).ToString.Replace(",", ".") & ","
            SqlString &= " RECUPERO='" & Recupero.ToString.ToLower & "',"
            SqlString &= " SCARTO=" & Math.Round(Scarto, 6).ToString.Replace(",", ".") & ","
            SqlString &= " FASEPRODUZIONEASSOCIATA=?,"
            SqlString &= " IMPEGNASOTTO='" & ImpegnaSotto.ToString.ToLower & "',"
            SqlString &= " ESCLUDI='" & Escludi.ToString.ToLower & "'"
            SqlString &= " WHERE DITTA=?" & _
                         " AND PADRE=?" & _
                         " AND CODICE=?" & _
                         " AND SEQUENZA=" & SequenzaOrigine & _
                         " AND LINEAPRODUZIONE=?"

            Dim comm As New Odbc.OdbcCommand(SqlString, DBdata, DBdataTran)
            ' Positional order is PWUTENTE, PWPROGRAMMA, FASEPRODUZIONEASSOCIATA, DITTA, PADRE,
            ' CODICE, LINEAPRODUZIONE. A Nothing production line is bound as an empty string.
            comm.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            comm.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            comm.Parameters.AddWithValue("@FASEPRODUZIONEASSOCIATA", If(FaseProduzioneAssociata, ""))
            comm.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            comm.Parameters.AddWithValue("@PADRE", If(CodicePadre, ""))
            comm.Parameters.AddWithValue("@CODICE", If(CodiceFiglio, ""))
            comm.Parameters.AddWithValue("@LINEAPRODUZIONE", If(LineaProduzione, ""))
            ' Exactly one row must match company, parent, child, original sequence and production
            ' line.
            If comm.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciRigaLiberaOrdineAcquisto_Dati")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection and transaction, passes the row key, the realignment flag and
    ''' Validita to the connection-taking overload, and commits only when that call returns True.
    ''' </summary>
    Public Function EliminaDistinta(
                        Padre As String,
                        Codice As String,
                        Sequenza As Integer,
        RiallineaDistintaProdDaGriglia As Boolean,
        Validita As Integer
                        ) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not EliminaDistinta(DBdata,
                                   DBdataTran,
                                   Padre,
                                   Codice,
                                   Sequenza,
                                   RiallineaDistintaProdDaGriglia,
                                   Validita) Then
                Throw New Exception("er_EliminaDistinta")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
End Class
