' Deletes, replaces and realigns bill-of-materials rows, checks a structure for cycles, computes
' the next sequence number and reads scrap-analysis parameters from dt_distin_psc. The rows are
' parent/child links in dt_distin, plus per-production-line alternatives in dt_distin_alt. Most
' operations come in pairs: a public overload that opens its own connection and transaction, and
' one that works inside a connection and transaction the caller supplies. Inner overloads report
' failure by logging the exception and returning False, Nothing or 0, and the wrapper turns that
' into a rollback, so a failure deep in a chain undoes the whole unit. Deleting or replacing a
' child first drops its scrap-analysis parameters, then changes the rows, then can copy the
' parent's children onto the products that share its grid codes.
Imports TelnoVan.TelnoVan
Imports System.Collections.Specialized

Partial Public Class FunzioniDistintaBase

    ''' <summary>
    ''' Works inside the caller's transaction and never commits or rolls back itself, so a False
    ''' result leaves the decision to undo earlier steps to the caller.
    ''' </summary>
    Public Function EliminaDistinta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Padre As String, ByVal Codice As String, ByVal Sequenza As Integer, ByVal RiallineaProdDaGriglia As Boolean, ByVal Validita As Integer) As Boolean
        Try
            ' With an empty production line the lookup is not restricted by line, so parameters
            ' for this parent/child pair may be found whatever line they were saved under.
            Dim Parametri As ParametriAnalizzaScartiDistinta = RecuperaParametriAnalizzaScartiDistinta(DBdata, DBdataTran, Padre, Codice, "")
            If (Parametri.Codice & "").Trim <> "" Then
                If Not EliminaParametriAnalizzaScartiDistinta(DBdata, DBdataTran, Padre, Codice, "") Then Throw New Exception("er_EliminaParametriAnalizzaScartiDistinta")
            End If

            Dim wc As StringCollection
            wc = New StringCollection()
            wc.Add("DITTA='" & Login.Azienda & "'")
            wc.Add("PADRE='" & Utility.ValidateString(Padre & "", MatchType.Exact_String) & "'")
            wc.Add("CODICE='" & Utility.ValidateString(Codice & "", MatchType.Exact_String) & "'")
            ' A Sequenza of zero or less adds no sequence filter, so every row of this child under
            ' this parent is deleted.
            If Sequenza > 0 Then wc.Add("SEQUENZA=" & Sequenza)
            ' The validity filter is applied only when Utility.IsDate accepts the value; otherwise
            ' rows are deleted regardless of their date range.
            If Utility.IsDate(Validita) Then
                wc.Add(" DATAINIZIO<=" & Validita & " AND DATAFINE>=" & Validita)
            End If
            ' Only a negative count is treated as failure, so deleting zero rows still returns
            ' True.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_distin", wc, True) < 0 Then Throw New Exception("er_EliminaDistinta")
            ' Runs after the delete, so the grid products receive the parent's children as they
            ' stand without the removed row.
            If RiallineaProdDaGriglia Then
                If Not RiallineaDistintaProdDaGriglia(DBdata, DBdataTran, Padre) Then Throw New Exception("er_RiallineaDistintaProdDaGriglia")
            End If
            Return True
        Catch ex As Exception
            ' The exception is logged and swallowed; callers detect failure only through the False
            ' result.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection and transaction: commits when the inner overload succeeds and rolls back
    ''' when it fails or throws.
    ''' </summary>
    Public Function EliminaDistintaAlternativa(ByVal Padre As String, ByVal Codice As String, ByVal Sequenza As Integer, ByVal LineaProduzione As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            If Not EliminaDistintaAlternativa(DBdata, DBdataTran, Padre, Codice, Sequenza, LineaProduzione) Then Throw New Exception("er_EliminaDistintaAlternativa")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The transaction is Nothing if opening the connection failed, so rollback is
            ' attempted only when one was actually begun.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            ' Closes the connection on every path, including after a rollback.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function EliminaDistintaAlternativa(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Padre As String, ByVal Codice As String, ByVal Sequenza As Integer, ByVal LineaProduzione As String) As Boolean
        Try
            Dim Parametri As ParametriAnalizzaScartiDistinta = RecuperaParametriAnalizzaScartiDistinta(DBdata, DBdataTran, Padre, Codice, LineaProduzione)
            ' Parameters are removed only when the row found belongs to this exact line; the
            ' lookup can fall back to a row with an empty line, which is left in place for the
            ' standard bill.
            If (Parametri.Codice & "").Trim <> "" AndAlso (Parametri.LineaProduzione & "").Trim = LineaProduzione Then
                If Not EliminaParametriAnalizzaScartiDistinta(DBdata, DBdataTran, Padre, Codice, LineaProduzione) Then Throw New Exception("er_EliminaParametriAnalizzaScartiDistinta")
            End If

            Dim wc As StringCollection
            wc = New StringCollection()
            wc.Add("DITTA='" & Login.Azienda & "'")
            wc.Add("PADRE='" & Utility.ValidateString(Padre & "", MatchType.Exact_String) & "'")
            wc.Add("CODICE='" & Utility.ValidateString(Codice & "", MatchType.Exact_String) & "'")
            ' Unlike EliminaDistinta, the sequence is always part of the filter, even when it is
            ' zero.
            wc.Add("SEQUENZA=" & Sequenza)
            wc.Add("LINEAPRODUZIONE='" & Utility.ValidateString(LineaProduzione & "", MatchType.Exact_String) & "'")
            ' Anything other than exactly one deleted row is treated as failure, so a missing row
            ' or an ambiguous match makes the wrapper roll back.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_distin_alt", wc, True) <> 1 Then Throw New Exception("er_EliminaDistinta")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection and transaction around the product-code overload and commits only when
    ''' it returns True.
    ''' </summary>
    Public Function RiallineaDistintaProdDaGriglia(ByVal CodiceProdotto As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            If Not RiallineaDistintaProdDaGriglia(DBdata, DBdataTran, CodiceProdotto) Then Throw New Exception("er_RiallineaDistintaProdDaGriglia")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Looks up the product; if it has a grid code, it finds every product sharing its two code
    ''' parts and copies this product's bill onto them.
    ''' </summary>
    Public Function RiallineaDistintaProdDaGriglia(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceProdotto As String) As Boolean
        Try
            Dim Prodotti As New FunzioniProdotti(Login)

            'recupera dati
            Dim FiltroProd As FunzioniProdotti.Prodotto = Prodotti.PrelevaProdotto(DBdata, DBdataTran, CodiceProdotto, False, False)

            'controlla correttezza
            If FiltroProd.Codice <> CodiceProdotto Then Throw New Exception("er_PrelevaProdotto")
            'recupera lista prodotti da riallineare
            If (FiltroProd.CodiceGriglia & "").Trim <> "" Then
                ' The list comes from CodiceParte1 and CodiceParte2 of the source product and may
                ' include the source itself, which the list overload skips.
                Dim listaProdotti As ArrayList = Prodotti.RecuperaListaProdottiDaCodiceParte(DBdata, DBdataTran, FiltroProd.CodiceParte1, FiltroProd.CodiceParte2)
                If Not RiallineaDistintaProdDaGriglia(DBdata, DBdataTran, CodiceProdotto, listaProdotti) Then Throw New Exception("er_RiallineaDistintaProdDaGriglia")
            End If
            ' A product with a blank grid code needs no realignment, so the call succeeds without
            ' changing anything.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Makes every other product in the list carry the same children as CodiceProdotto by deleting
    ''' their current children and re-adding copies of the source's.
    ''' </summary>
    Public Function RiallineaDistintaProdDaGriglia(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceProdotto As String, ByVal ListaProdottiDaGriglia As ArrayList) As Boolean
        Try
            ' The source children are read once, before any product is changed, using today as an
            ' eight-digit yyyyMMdd integer for validity. Children are fetched with an empty line
            ' and a quantity of 1.
            Dim listaFigli As ArrayList = RecuperaFigli(DBdata, DBdataTran, CodiceProdotto, CInt(DateTime.Now.ToString("yyyyMMdd")), "", 1D, False)
            Dim listaGriglia As FunzioniProdotti.Prodotto
            ' Each list element is cast to FunzioniProdotti.Prodotto, so the list must hold only
            ' that type.
            For Each listaGriglia In ListaProdottiDaGriglia
                'Check se è prodotto da griglia
                If listaGriglia.Codice <> CodiceProdotto Then
                    'Cancella anche eventuali figli del prodotto da griglia
                    For Each figlio As DistintaBase In RecuperaFigli(DBdata, DBdataTran, listaGriglia.Codice, CInt(DateTime.Now.ToString("yyyyMMdd")), "", 1D, False)
                        ' Only children valid today are removed, each by its own parent, code and
                        ' sequence. Realignment is passed as False so the delete does not start
                        ' another realignment of the same grid.
                        If Not EliminaDistinta(DBdata, DBdataTran, figlio.Padre, figlio.Codice, figlio.Sequenza, False, CInt(DateTime.Now.ToString("yyyyMMdd"))) Then Throw New Exception("er_EliminaDistinta")
                    Next
                    'Lista figli prodotto base da replicare
                    For Each figlio As DistintaBase In listaFigli
                        ' Copies keep the source child's coefficient, validity range, sequence,
                        ' recovery flag, scrap and phase; realignment is again False to avoid
                        ' recursing into this method.
                        If Not AggiungiFiglio(DBdata, DBdataTran, listaGriglia.Codice, figlio.Codice, figlio.Coefficiente, figlio.DataInizio, figlio.DataFine, figlio.Sequenza, figlio.Recupero, figlio.Scarto, figlio.FaseProduzioneAssociata, False) Then Throw New Exception("er_EliminaDistinta")
                    Next
                End If
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection and transaction around the replacement overload, committing only when
    ''' the whole replacement succeeds.
    ''' </summary>
    Public Function SostituisciDistinta(ByVal FiltroValidita As Integer, ByVal Padre As String, ByVal OldCodice As String, ByVal Codice As String, ByVal Coefficiente As Decimal, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal Sequenza As String, ByVal Recupero As Boolean, ByVal Scarto As Decimal, ByVal FaseProduzioneAssociata As String, ByVal RiallineaProdDaGriglia As Boolean, ByVal ChiudiValidita As Boolean, ByVal DataChiusura As Integer, ByVal LineaProduzione As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            If Not SostituisciDistinta(DBdata, DBdataTran, FiltroValidita, Padre, OldCodice, Codice, Coefficiente, DataInizio, DataFine, Sequenza, Recupero, Scarto, FaseProduzioneAssociata, RiallineaProdDaGriglia, ChiudiValidita, DataChiusura, LineaProduzione) Then Throw New Exception("er_SostituisciDistinta")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Replaces OldCodice with Codice under Padre in one of two modes: delete the old rows
    ''' outright, or close their validity at DataChiusura. Either way the new child is inserted
    ''' afterwards.
    ''' </summary>
    Public Function SostituisciDistinta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal FiltroValidita As Integer, ByVal Padre As String, ByVal OldCodice As String, ByVal Codice As String, ByVal Coefficiente As Decimal, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal Sequenza As String, ByVal Recupero As Boolean, ByVal Scarto As Decimal, ByVal FaseProduzioneAssociata As String, ByVal RiallineaProdDaGriglia As Boolean, ByVal ChiudiValidita As Boolean, ByVal DataChiusura As Integer, ByVal LineaProduzione As String) As Boolean
        Try
            ' Counts the old rows removed or closed; it decides whether the new child is inserted
            ' at the end.
            Dim Cancellati As Integer = 0
            If Not ChiudiValidita Then
                'Sostituisci figlio
                Dim Parametri As ParametriAnalizzaScartiDistinta = RecuperaParametriAnalizzaScartiDistinta(DBdata, DBdataTran, Padre, OldCodice, "")
                ' Scrap-analysis parameters are dropped only in delete mode; when validity is
                ' closed the old child's parameters stay.
                If (Parametri.Codice & "").Trim <> "" Then
                    If Not EliminaParametriAnalizzaScartiDistinta(DBdata, DBdataTran, Padre, OldCodice, "") Then Throw New Exception("er_EliminaParametriAnalizzaScartiDistinta")
                End If
                Dim wc As StringCollection
                wc = New StringCollection()
                wc.Add("DITTA='" & Login.Azienda & "'")
                wc.Add("PADRE='" & Utility.ValidateString(Padre & "", MatchType.Exact_String) & "'")
                wc.Add("CODICE='" & Utility.ValidateString(OldCodice & "", MatchType.Exact_String) & "'")
                ' Without a valid date filter every row of the old child under this parent is
                ' deleted, across all sequences.
                If Utility.IsDate(FiltroValidita) Then
                    wc.Add(" DATAINIZIO<=" & FiltroValidita & " AND DATAFINE>=" & FiltroValidita)
                End If
                ' The delete count is kept so that, for example, deleting two rows leaves
                ' Cancellati at 2 and the insert below runs.
                Cancellati = Utility.DeleteRecord(DBdata, DBdataTran, "dt_distin", wc, True)
                If Cancellati < 0 Then Throw New Exception("er_EliminaDistinta")
                If RiallineaProdDaGriglia Then
                    If Not RiallineaDistintaProdDaGriglia(DBdata, DBdataTran, Padre) Then Throw New Exception("er_RiallineaDistintaProdDaGriglia")
                End If
            Else
                'Sostituisci figlio
                Dim lista As ArrayList = RecuperaFigli(DBdata, DBdataTran, Padre, FiltroValidita, LineaProduzione, 1D, False)
                ' In close mode only children valid at FiltroValidita on the given line are
                ' considered, so rows outside that date are left untouched.
                If lista IsNot Nothing AndAlso lista.Count > 0 Then
                    For Each figlio As DistintaBase In lista
                        ' Codes are compared after trimming, so padded values in the database
                        ' still match OldCodice.
                        If (figlio.Codice & "").Trim = (OldCodice & "").Trim Then
                            ' Every field is written back unchanged except the end date, which
                            ' becomes DataChiusura; the row's own sequence serves as both the
                            ' lookup key and the new value.
                            If Not ModificaDistinta(DBdata, DBdataTran, figlio.Padre, figlio.Codice, figlio.Sequenza, figlio.Coefficiente, figlio.DataInizio, DataChiusura, figlio.Sequenza, figlio.Recupero, figlio.Scarto, figlio.FaseProduzioneAssociata, RiallineaProdDaGriglia) Then Throw New Exception("er_ModificaDistinta_Padre_" & Padre & "_FIglio_" & OldCodice)
                            Cancellati += 1
                        End If
                    Next
                End If
            End If

            'Inserisco nuovo figlio
            If Cancellati > 0 Then
                ' When no old row was found or closed, the new child is not added and the method
                ' still returns True.
                If Not AggiungiFiglio(DBdata, DBdataTran, Padre, Codice, Coefficiente, DataInizio, DataFine, Sequenza, Recupero, Scarto, FaseProduzioneAssociata, RiallineaProdDaGriglia) Then Throw New Exception("er_InserisciFiglio_padre_" & Padre & "_Figlio_" & Codice)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' listaPadri is changed in place: each code is added on entry and removed once its branch has
    ''' been checked, so it holds the current path. Any child already in it makes the check fail. Errors are logged at
    ''' each recursion level, and the result is False.
    ''' </summary>
    Public Function CheckNoLoopDistinta(ByRef dbData As Odbc.OdbcConnection, ByVal codeProd As String, ByVal dataValidita As Integer, ByVal lineaPrz As String, ByVal listaPadri As ArrayList) As Boolean
        Try
            listaPadri.Add(codeProd)
            ' Children are read through the overload without a transaction, at the given validity
            ' date and line.
            For Each figlio As DistintaBase In RecuperaFigli(dbData, codeProd, dataValidita, lineaPrz, 1D, False)
                If listaPadri.Contains(figlio.Codice) Then
                    ' For A→B→A the list is [A] at the top, [A, B] inside B, and B's child A is
                    ' found there, so B fails, then A fails in turn, and each level logs its own
                    ' exception.
                    Throw New Exception("er_ESIST_PADRE_" & codeProd & "_FIGLIO_" & figlio.Codice)
                End If
                If Not CheckNoLoopDistinta(dbData, figlio.Codice, dataValidita, lineaPrz, listaPadri) Then Throw New Exception("er_CHECK_PADRE_" & codeProd & "_FIGLIO_" & figlio.Codice)
            Next
            ' Reached only on success; after a failure the codes along the failing path stay in
            ' listaPadri, so the list should not be reused.
            listaPadri.RemoveAt(listaPadri.Count - 1)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs without a transaction. On an exception the function ends without a Return and so yields
    ''' 0.
    ''' </summary>
    Public Function CalcolaNumSequenzaSuccessivo(ByRef DBdata As Odbc.OdbcConnection, ByVal CodicePadre As String, ByVal LineaProduzione As String) As Integer
        Try
            Return CalcolaNumSequenzaSuccessivo(DBdata, Nothing, CodicePadre, LineaProduzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Function

    ''' <summary>
    ''' Returns the next free sequence under a parent, as a multiple of 10 above the highest one in
    ''' use.
    ''' </summary>
    Public Function CalcolaNumSequenzaSuccessivo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodicePadre As String, ByVal LineaProduzione As String) As Integer
        Try
            Dim numSequenza As Integer = 0
            Dim strSQL As String = ""

            ' With a line given, the alternative table is searched for that line and parent;
            ' otherwise only the standard bill is searched.
            If (LineaProduzione & "").Trim <> "" Then
                strSQL = "SELECT MAX(SEQUENZA) FROM dt_distin_alt WHERE LINEAPRODUZIONE=? AND PADRE=?"
            Else
                strSQL = "SELECT MAX(SEQUENZA) FROM dt_distin WHERE PADRE=?"
            End If

            Dim DBcommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBcommand = New Odbc.OdbcCommand(strSQL, DBdata)
            Else
                DBcommand = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            ' ODBC binds '?' placeholders by position, so the line must be added before the parent
            ' to match the query order.
            If (LineaProduzione & "").Trim <> "" Then DBcommand.Parameters.AddWithValue("@LINEAPRODUZIONE", LineaProduzione)
            DBcommand.Parameters.AddWithValue("@PADRE", CodicePadre & "")

            Dim lastSeq As Object = DBcommand.ExecuteScalar
            ' MAX over no rows yields DBNull, so a parent with no children starts from 0.
            If lastSeq IsNot DBNull.Value Then numSequenza = lastSeq

            ' For an alternative line the standard bill's highest sequence is also considered, so
            ' a new alternative row never reuses a number already taken there.
            If (LineaProduzione & "").Trim <> "" Then
                strSQL = "SELECT MAX(SEQUENZA) FROM dt_distin WHERE PADRE=? "
                If DBdataTran Is Nothing Then
                    DBcommand = New Odbc.OdbcCommand(strSQL, DBdata)
                Else
                    DBcommand = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
                End If
                DBcommand.Parameters.AddWithValue("@PADRE", CodicePadre & "")
                Dim lastStdSeq As Object = DBcommand.ExecuteScalar
                Dim lastSeqStd As Integer = 0
                If lastStdSeq IsNot DBNull.Value Then lastSeqStd = lastStdSeq
                If lastSeqStd > numSequenza Then numSequenza = lastSeqStd
            End If

            'Incrementa numero sequenza e arrotonda allo step successivo
            numSequenza += 10
            ' For a maximum of 23 the value becomes 33, and Ceiling(3.3) × 10 gives 40. For a
            ' maximum of 20 the value becomes 30, already a multiple of 10.
            Return Math.Ceiling(numSequenza / 10) * 10
        Catch ex As Exception
            ' After a logged exception the function returns the Integer default, 0, which callers
            ' cannot tell from a real result.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Function

#Region "ANALIZZA CAUSE SCARTO DISTINTA"

    ''' <summary>
    ''' Reads the row the enumerator currently points at, so the caller must already have called
    ''' MoveNext and got True. On an error it logs and returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaParametriAnalizzaScartiDistinta(ByVal RigheDati As IEnumerator) As ParametriAnalizzaScartiDistinta
        Try
            Dim ParametriAnalisi As New ParametriAnalizzaScartiDistinta
            With ParametriAnalisi
                .Padre = RigheDati.Current("PADRE")
                .Codice = RigheDati.Current("CODICE")
                .LineaProduzione = RigheDati.Current("LINEAPRODUZIONE")
                .AzioneScartiDefault = RigheDati.Current("AZIONESCARTIDEFAULT")
            End With
            Return ParametriAnalisi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and reads without a transaction; any error is logged and Nothing is
    ''' returned.
    ''' </summary>
    Public Function RecuperaParametriAnalizzaScartiDistinta(ByVal CodicePadre As String, ByVal CodiceFiglio As String, ByVal LineaProduzione As String) As ParametriAnalizzaScartiDistinta
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ret As ParametriAnalizzaScartiDistinta = RecuperaParametriAnalizzaScartiDistinta(DBdata, Nothing, CodicePadre, CodiceFiglio, LineaProduzione)
            DBdata.Close()
            Return ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Delegates to the main overload without a transaction.
    ''' </summary>
    Public Function RecuperaParametriAnalizzaScartiDistinta(ByRef DBdata As Odbc.OdbcConnection, ByVal CodicePadre As String, ByVal CodiceFiglio As String, ByVal LineaProduzione As String) As ParametriAnalizzaScartiDistinta
        Try
            Return RecuperaParametriAnalizzaScartiDistinta(DBdata, Nothing, CodicePadre, CodiceFiglio, LineaProduzione)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the parameters of one parent/child pair, preferring the given line and falling back
    ''' to the line-independent row. Returns Nothing when neither exists.
    ''' </summary>
    Public Function RecuperaParametriAnalizzaScartiDistinta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodicePadre As String, ByVal CodiceFiglio As String, ByVal LineaProduzione As String) As ParametriAnalizzaScartiDistinta
        Try

            Dim ParametriDistinta As ParametriAnalizzaScartiDistinta = Nothing

            ' Only rows with an empty STATO are read, scoped to the logged-in company.
            Dim strSQL As String = "SELECT * FROM dt_distin_psc WHERE DITTA='" & Login.Azienda & "' AND STATO=''"
            strSQL &= " AND PADRE='" & Utility.ValidateString(CodicePadre & "", MatchType.Exact_String) & "'"
            strSQL &= " AND CODICE='" & Utility.ValidateString(CodiceFiglio & "", MatchType.Exact_String) & "'"
            ' With an empty line no line filter is added, so a row for any line can be returned.
            If (LineaProduzione & "").Trim <> "" Then
                strSQL &= " AND LINEAPRODUZIONE='" & Utility.ValidateString(LineaProduzione & "", MatchType.Exact_String) & "'"
            End If

            Dim DBcommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBcommand = New Odbc.OdbcCommand(strSQL, DBdata)
            Else
                DBcommand = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            Dim adp As New Odbc.OdbcDataAdapter(DBcommand)
            Dim dataTable As New DataTable()
            adp.Fill(dataTable)

            Dim RigheDati As IEnumerator = dataTable.Rows.GetEnumerator
            ' Returns the first row filled; the query has no ORDER BY, so when several rows match,
            ' which one comes first is not fixed.
            While RigheDati.MoveNext
                ParametriDistinta = RiempiStrutturaParametriAnalizzaScartiDistinta(RigheDati)
                Return ParametriDistinta
            End While

            ' With a specific line and no row for it, a second query looks for the row saved with
            ' an empty line.
            If (LineaProduzione & "").Trim <> "" Then
                strSQL = "SELECT * FROM dt_distin_psc WHERE DITTA='" & Login.Azienda & "' AND STATO=''"
                strSQL &= " AND PADRE='" & Utility.ValidateString(CodicePadre & "", MatchType.Exact_String) & "'"
                strSQL &= " AND CODICE='" & Utility.ValidateString(CodiceFiglio & "", MatchType.Exact_String) & "'"
                strSQL &= " AND LINEAPRODUZIONE=''"
                If DBdataTran Is Nothing Then
                    DBcommand = New Odbc.OdbcCommand(strSQL, DBdata)
                Else
                    DBcommand = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
                End If
                adp = New Odbc.OdbcDataAdapter(DBcommand)
                dataTable = New DataTable()
                adp.Fill(dataTable)

                RigheDati = dataTable.Rows.GetEnumerator
                While RigheDati.MoveNext
                    ParametriDistinta = RiempiStrutturaParametriAnalizzaScartiDistinta(RigheDati)
                    Return ParametriDistinta
                End While
            End If

            ' Still Nothing here: neither query found a row.
            Return ParametriDistinta
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

End Class
