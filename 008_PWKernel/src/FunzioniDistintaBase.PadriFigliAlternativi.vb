' Reads bill-of-materials links for the current company from dt_distin, which holds the real
' parent-child rows, and from dt_distin_alt, which holds alternative rows per production line.
' Most queries keep only rows with an empty STATO and can be narrowed by a validity date. Most
' operations come as three overloads: one opens and closes its own connection from
' Login.DBAziendaString, one takes an open connection, and one also takes a transaction. The first
' two delegate to the last, which builds the SQL and enlists the command in the transaction when
' one is given. Errors are logged with Utility.LogRecord and returned as False or Nothing, so
' callers cannot tell a failure from an empty result. Two methods walk the tree recursively and
' share a caller-owned list so that no code is visited twice.
Partial Public Class FunzioniDistintaBase

#Region "Verifica Esistenza Distinta SOLO ALTERNATIVA con Inclusione Parziale"
    ''' <summary>
    ''' Returns True if Padre, or any descendant reached through its real dt_distin children, has an
    ''' alternative definition for LineaProduzione that actually changes the bill.
    ''' AlberoAttraversato is shared across the whole recursion and keeps growing; the caller owns
    ''' it and must pass a non-null list.
    ''' </summary>
    Public Function ControllaPresenzaDistintaAlternativa(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal Padre As String, ByVal DataValidita As Integer, ByVal LineaProduzione As String, ByRef AlberoAttraversato As List(Of String)) As Boolean
        Dim Appoggio As System.Data.Odbc.OdbcCommand = Nothing
        Dim AppoggioSQL As String = ""
        Dim IsPresente As Boolean = False

        Try
            ' A null or blank production line can never match an alternative, so the method
            ' returns False without running a query.
            If If(LineaProduzione, "").Trim() = "" Then Return False

            IsPresente = False

            'Verifico presenza REALE
            AppoggioSQL = "SELECT * FROM dt_distin WHERE DITTA='" & Login.Azienda & "' AND STATO=''"
            AppoggioSQL = AppoggioSQL & " AND PADRE='" & Utility.ValidateString(If(Padre, ""), TelnoVan.TelnoVan.MatchType.Letter) & "'"
            ' The date bounds are added only when Utility.IsDate accepts DataValidita. Otherwise
            ' every validity period matches. DataValidita is compared as a plain integer with
            ' DATAINIZIO and DATAFINE.
            If Utility.IsDate(DataValidita) Then
                AppoggioSQL = AppoggioSQL & " AND DATAINIZIO<=" & DataValidita & " AND DATAFINE>=" & DataValidita
            End If
            ' When a transaction is given, the command must be bound to it, or it could not run on
            ' a connection that has an open transaction.
            If (DBDataTran Is Nothing) Then
                Appoggio = New System.Data.Odbc.OdbcCommand(AppoggioSQL, DBData)
            Else
                Appoggio = New System.Data.Odbc.OdbcCommand(AppoggioSQL, DBData, DBDataTran)
            End If
            ' Loads all real children of Padre. Their row count is the total that the exclusion
            ' count is compared with below.
            Dim Conta As New System.Data.Odbc.OdbcDataAdapter(Appoggio)
            Dim ElencoAnaGruppo As New System.Data.DataTable
            Conta.Fill(ElencoAnaGruppo)

            'Verifico presenza ALTERNATIVA e INCLUSIONE PARZIALE
            AppoggioSQL = "SELECT COALESCE(SUM(CASE WHEN ESCLUDI = 'true' THEN 1 ELSE 0 END), 0) AS ESCLUSI, COALESCE(SUM(CASE WHEN ESCLUDI = 'false' THEN 1 ELSE 0 END), 0) AS INCLUSI"
            AppoggioSQL = AppoggioSQL & " FROM dt_distin_alt WHERE DITTA='" & Login.Azienda & "' AND STATO=''"
            AppoggioSQL = AppoggioSQL & " AND PADRE='" & Utility.ValidateString(If(Padre, ""), TelnoVan.TelnoVan.MatchType.Letter) & "'"
            AppoggioSQL = AppoggioSQL & " AND LINEAPRODUZIONE='" & LineaProduzione.Replace("'", "''") & "'"
            If Utility.IsDate(DataValidita) Then
                AppoggioSQL = AppoggioSQL & " AND DATAINIZIO<=" & DataValidita & " AND DATAFINE>=" & DataValidita
            End If
            If (DBDataTran Is Nothing) Then
                Appoggio = New System.Data.Odbc.OdbcCommand(AppoggioSQL, DBData)
            Else
                Appoggio = New System.Data.Odbc.OdbcCommand(AppoggioSQL, DBData, DBDataTran)
            End If
            Dim ContaAlternativa As New System.Data.Odbc.OdbcDataAdapter(Appoggio)
            Dim ElencoAnaGruppoAlternativa As New System.Data.DataTable
            ContaAlternativa.Fill(ElencoAnaGruppoAlternativa)

            ' The single aggregate row is read once, and Exit For leaves the loop whether or not
            ' it decided the result.
            For Each AnaRow As DataRow In ElencoAnaGruppoAlternativa.Rows
                Dim ComponentiEsclusi As Integer = CInt(AnaRow.Item("ESCLUSI"))
                Dim ComponentiInclusi As Integer = CInt(AnaRow.Item("INCLUSI"))
                ' An alternative counts if it adds at least one included row, or if it excludes
                ' some but not all real children. Example: with 3 real children, 2 excluded rows
                ' and 0 included rows, 2 > 0 and 2 < 3, so the result is True. With 3 excluded
                ' rows it is False, because the whole bill is removed rather than partly replaced.
                ' With no real children, only included rows can give True.
                IsPresente = ComponentiInclusi > 0 OrElse (ElencoAnaGruppo.Rows.Count > 0 AndAlso ComponentiEsclusi > 0 AndAlso ComponentiEsclusi < ElencoAnaGruppo.Rows.Count)
                If IsPresente Then
                    Return True
                End If
                Exit For
            Next

            ' Descends into each real child as a new parent. A code already in AlberoAttraversato
            ' is skipped, which stops cycles and repeated subtrees. The starting Padre is never
            ' added here, so only codes reached as children are recorded.
            For Each AnaRow As DataRow In ElencoAnaGruppo.Rows
                If AlberoAttraversato.Contains(CStr(AnaRow.Item("CODICE"))) Then Continue For
                AlberoAttraversato.Add(CStr(AnaRow.Item("CODICE")))

                ' The recursion stops at the first True. Recursive calls catch their own errors
                ' and return False, so the search goes on with the next sibling.
                IsPresente = ControllaPresenzaDistintaAlternativa(DBData, DBDataTran, CStr(AnaRow.Item("CODICE")), DataValidita, LineaProduzione, AlberoAttraversato)
                If IsPresente Then
                    Return True
                End If
            Next

            Return IsPresente
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Recupero Distinta"
    ''' <summary>
    ''' Convenience overload that runs the lookup below without a transaction.
    ''' </summary>
    Public Function RecuperaDistinta(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal Padre As String, ByVal CodiceFiglio As String, ByVal Sequenza As Integer, ByVal DataValidita As Integer) As DistintaBase
        Try
            Return RecuperaDistinta(DBdata, Nothing, Padre, CodiceFiglio, Sequenza, DataValidita)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Funzione di recupero distinta per ID elsatra
    ''' </summary>
    Public Function RecuperaDistinta(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Padre As String, ByVal CodiceFiglio As String, ByVal Sequenza As Integer, ByVal DataValidita As Integer) As DistintaBase
        Dim Appoggio As System.Data.Odbc.OdbcCommand
        Dim AppoggioSQL As String

        Try
            Dim RitornoFunzione As DistintaBase
            RitornoFunzione = Nothing
            AppoggioSQL = "SELECT * FROM dt_distin WHERE DITTA='" & Login.Azienda & "' AND STATO=''"
            AppoggioSQL = AppoggioSQL & " AND CODICE ='" & Utility.ValidateString(If(CodiceFiglio, ""), TelnoVan.TelnoVan.MatchType.Letter) & "'"
            AppoggioSQL = AppoggioSQL & " AND PADRE='" & Utility.ValidateString(If(Padre, ""), TelnoVan.TelnoVan.MatchType.Letter) & "'"
            ' Unlike the other queries, the date condition is always applied and DataValidita is
            ' not checked first, so a value outside the stored range matches no row.
            AppoggioSQL = AppoggioSQL & " AND " & DataValidita & " BETWEEN DATAINIZIO AND DATAFINE"
            ' A negative Sequenza disables the sequence filter, so any position of the child under
            ' the parent can match.
            If (Sequenza >= 0) Then
                AppoggioSQL = AppoggioSQL & " AND SEQUENZA=" & Sequenza
            End If
            If (DBdataTran Is Nothing) Then
                Appoggio = New System.Data.Odbc.OdbcCommand(AppoggioSQL, DBdata)
            Else
                Appoggio = New System.Data.Odbc.OdbcCommand(AppoggioSQL, DBdata, DBdataTran)
            End If
            Dim DatiOrdine As New System.Data.Odbc.OdbcDataAdapter(Appoggio)
            Dim ElencoDati As New System.Data.DataTable
            DatiOrdine.Fill(ElencoDati)
            ' If several rows match, for example when no sequence is given and the child appears
            ' twice, each overwrites the previous one and the last row read is returned.
            For Each riga As DataRow In ElencoDati.Rows
                RitornoFunzione = RiempiStrutturaDistintaBase(riga)
            Next
            Return RitornoFunzione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens a dedicated connection, delegates, and always closes the connection in Finally, even
    ''' when the inner call fails.
    ''' </summary>
    Public Function RecuperaPadri(ByVal Figlio As String, ByVal DataValidita As Integer) As System.Collections.ArrayList
        Dim Elenco As System.Collections.ArrayList
        Dim DBdata As New System.Data.Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Elenco = RecuperaPadri(DBdata, Nothing, Figlio, DataValidita)
            DBdata.Close()
            Return Elenco
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If (DBdata.State <> Data.ConnectionState.Closed) Then
                DBdata.Close()
            End If
        End Try
    End Function
    Public Function RecuperaPadri(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal Figlio As String, ByVal DataValidita As Integer) As System.Collections.ArrayList
        Try
            Return RecuperaPadri(DBdata, Nothing, Figlio, DataValidita)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns one DistintaBase for each dt_distin row in which Figlio appears as CODICE. The
    ''' parents are read from those rows. A successful query with no match gives an empty list, and
    ''' an error gives Nothing.
    ''' </summary>
    Public Function RecuperaPadri(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Figlio As String, ByVal DataValidita As Integer) As System.Collections.ArrayList
        Dim Elenco As New System.Collections.ArrayList
        Dim Appoggio As System.Data.Odbc.OdbcCommand
        Dim AppoggioSQL As String

        Try
            ' This filter is wider than the others in this class: a row also matches when DITTA is
            ' null or empty, or when STATO is null. It can therefore return rows that
            ' PresenzaPadri does not count.
            AppoggioSQL = "SELECT * FROM dt_distin WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            AppoggioSQL = AppoggioSQL & " AND CODICE='" & Utility.ValidateString(If(Figlio, ""), TelnoVan.TelnoVan.MatchType.Letter) & "'"
            If Utility.IsDate(DataValidita) Then
                AppoggioSQL = AppoggioSQL & " AND DATAINIZIO<=" & DataValidita & " AND DATAFINE>=" & DataValidita
            End If
            If (DBdataTran Is Nothing) Then
                Appoggio = New System.Data.Odbc.OdbcCommand(AppoggioSQL, DBdata)
            Else
                Appoggio = New System.Data.Odbc.OdbcCommand(AppoggioSQL, DBdata, DBdataTran)
            End If
            Dim DatiOrdine As New System.Data.Odbc.OdbcDataAdapter(Appoggio)
            Dim ElencoDati As New System.Data.DataTable
            DatiOrdine.Fill(ElencoDati)
            For Each riga As DataRow In ElencoDati.Rows
                Elenco.Add(RiempiStrutturaDistintaBase(riga))
            Next
            Return Elenco
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same connection handling as the first RecuperaPadri overload, with the result assigned to
    ''' the function name.
    ''' </summary>
    Public Function PresenzaPadri(ByVal Figlio As String, ByVal DataValidita As Integer) As Boolean
        Dim DBData As New System.Data.Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            PresenzaPadri = PresenzaPadri(DBData, Nothing, Figlio, DataValidita)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            PresenzaPadri = False
        Finally
            If Not (DBData.State = Data.ConnectionState.Closed) Then DBData.Close()
        End Try
    End Function
    Public Function PresenzaPadri(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal Figlio As String, ByVal DataValidita As Integer) As Boolean
        Try
            PresenzaPadri = PresenzaPadri(DBdata, Nothing, Figlio, DataValidita)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            PresenzaPadri = False
        End Try
    End Function
    Public Function PresenzaPadri(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Figlio As String, ByVal DataValidita As Integer) As Boolean
        Dim Elenco As New System.Collections.ArrayList
        Dim Appoggio As System.Data.Odbc.OdbcCommand
        Dim AppoggioSQL As String

        Try
            ' Counts the rows with CODICE = Figlio instead of loading them, only to learn whether
            ' Figlio is used under any parent.
            AppoggioSQL = "SELECT COUNT(*) FROM dt_distin WHERE DITTA='" & Login.Azienda & "' AND STATO=''"
            AppoggioSQL = AppoggioSQL & " AND CODICE='" & Utility.ValidateString(If(Figlio, ""), TelnoVan.TelnoVan.MatchType.Letter) & "'"
            If Utility.IsDate(DataValidita) Then
                AppoggioSQL = AppoggioSQL & " AND DATAINIZIO<=" & DataValidita & " AND DATAFINE>=" & DataValidita
            End If
            If (DBdataTran Is Nothing) Then
                Appoggio = New System.Data.Odbc.OdbcCommand(AppoggioSQL, DBdata)
            Else
                Appoggio = New System.Data.Odbc.OdbcCommand(AppoggioSQL, DBdata, DBdataTran)
            End If
            ' ExecuteScalar returns the first column of the first row, here the count. The result
            ' is True only when that value is neither null nor zero.
            Dim Risultato As Object = Appoggio.ExecuteScalar()
            Return (Risultato IsNot Nothing AndAlso Risultato IsNot DBNull.Value AndAlso Risultato <> 0)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Any failure of the inner walk is turned into an exception so that it reaches the shared
    ''' Catch, which logs it and returns False. The same failure is therefore logged once in each
    ''' layer.
    ''' </summary>
    Public Function RecuperaElencoPadri(ByVal CodiceComponente As String, ByVal ElencoPadri As System.Collections.ArrayList, ByVal DataValidita As Integer) As Boolean
        Dim DBdata As New System.Data.Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            If RecuperaElencoPadri(DBdata, Nothing, CodiceComponente, ElencoPadri, DataValidita) = False Then
                Throw New Exception("er_RecuperaElencoPadri")
            Else
                DBdata.Close()
                Return True
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not (DBdata.State = Data.ConnectionState.Closed) Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaElencoPadri(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal CodiceComponente As String, ByVal ElencoPadri As System.Collections.ArrayList, ByVal DataValidita As Integer) As Boolean
        Try
            If RecuperaElencoPadri(DBdata, Nothing, CodiceComponente, ElencoPadri, DataValidita) = False Then
                Throw New Exception("er_RecuperaElencoPadri")
            Else
                Return True
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Adds to ElencoPadri, one by one, every ancestor of CodiceComponente: parents, grandparents
    ''' and so on. The caller's ArrayList is changed in place. If the walk fails halfway, the
    ''' ancestors found so far stay in the list.
    ''' </summary>
    Public Function RecuperaElencoPadri(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal CodiceComponente As String, ByVal ElencoPadri As System.Collections.ArrayList, ByVal DataValidita As Integer) As Boolean
        Try
            ' CodiceComponente is escaped here by doubling quotes, not with
            ' Utility.ValidateString. The rest of the query matches PresenzaPadri.
            Dim AppoggioSQL As String = "SELECT DISTINCT PADRE FROM dt_distin WHERE DITTA='" & Login.Azienda & "' AND STATO='' AND CODICE='" & If(CodiceComponente, "").Replace("'", "''") & "'"
            If Utility.IsDate(DataValidita) = True Then
                AppoggioSQL = AppoggioSQL & " AND " & "DATAINIZIO<=" & DataValidita & " AND DATAFINE>=" & DataValidita
            End If
            ' This overload always uses the constructor that takes a transaction, even when
            ' DBdataTran is Nothing.
            Dim Appoggio As New System.Data.Odbc.OdbcCommand(AppoggioSQL, DBdata, DBdataTran)
            Dim DatiAdapter As New System.Data.Odbc.OdbcDataAdapter(Appoggio)
            Dim Dati As New System.Data.DataTable
            DatiAdapter.Fill(Dati)

            ' A parent already in ElencoPadri is not recursed into again, so each ancestor is
            ' walked once and the list stays free of duplicates.
            For Each item As Object In Dati.Rows
                ' Contains compares the raw column value, so the codes the caller puts into
                ' ElencoPadri before the call must be of the same type to be recognized.
                If ElencoPadri.Contains(item("PADRE")) = False Then
                    ElencoPadri.Add(item("PADRE"))
                Else
                    Continue For
                End If

                ' Example: if A is under B and B is under C, starting from A adds B, then recurses
                ' on B and adds C, then recurses on C, which has no parents, giving [B, C]. A
                ' failure anywhere in the recursion surfaces here as an exception.
                If RecuperaElencoPadri(DBdata, DBdataTran, item("PADRE"), ElencoPadri, DataValidita) = False Then
                    Throw New Exception("er_RecuperaElencoPadri")
                End If
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Recupero Distinta Alternativa"
    Public Function RecuperaDefinizioneFigliAlternativi(ByVal Padre As String, ByVal LineaProduzione As String, ByVal DataValidita As Integer) As System.Collections.ArrayList
        Dim DBdata As New System.Data.Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            RecuperaDefinizioneFigliAlternativi = RecuperaDefinizioneFigliAlternativi(DBdata, Nothing, Padre, LineaProduzione, DataValidita)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaDefinizioneFigliAlternativi = Nothing
        Finally
            If Not (DBdata.State = Data.ConnectionState.Closed) Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaDefinizioneFigliAlternativi(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal Padre As String, ByVal LineaProduzione As String, ByVal DataValidita As Integer) As System.Collections.ArrayList
        Try
            RecuperaDefinizioneFigliAlternativi = RecuperaDefinizioneFigliAlternativi(DBdata, Nothing, Padre, LineaProduzione, DataValidita)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaDefinizioneFigliAlternativi = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds the effective child list of Padre for one production line. Real children are kept
    ''' unless dt_distin_alt has rows for the same SEQUENZA and CODICE, and in that case those rows
    ''' replace them. Alternative rows whose code replaces no real child are appended at the end.
    ''' The second argument of RiempiStrutturaDefinizioneDistintaBaseAlternativa is True for rows
    ''' read from dt_distin_alt and False for the real rows that were kept.
    ''' </summary>
    Public Function RecuperaDefinizioneFigliAlternativi(ByRef DBdata As System.Data.Odbc.OdbcConnection,
                                                        ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Padre As String, ByVal LineaProduzione As String, ByVal DataValidita As Integer) _
                                                        As System.Collections.ArrayList
        Dim Elenco As New System.Collections.ArrayList
        Dim Appoggio As System.Data.Odbc.OdbcCommand
        Dim AppoggioSQL As String

        Try
            ' The line is escaped once and reused in all three queries, both as a selected literal
            ' and as a filter value.
            LineaProduzione = If(LineaProduzione, "").Replace("'", "''")
            'Normale
            AppoggioSQL = "SELECT *,'false' as IMPEGNASOTTO,'false' as ESCLUDI,'" & LineaProduzione & "' AS LINEAPRODUZIONE " &
                                "FROM dt_distin " &
                                "WHERE DITTA='" & Login.Azienda & "' AND STATO=''"
            AppoggioSQL = AppoggioSQL & " AND PADRE='" & Utility.ValidateString(If(Padre, ""), TelnoVan.TelnoVan.MatchType.Letter) & "'"
            If Utility.IsDate(DataValidita) Then
                AppoggioSQL = AppoggioSQL & " AND DATAINIZIO<=" & DataValidita & " AND DATAFINE>=" & DataValidita
            End If
            AppoggioSQL = AppoggioSQL + " ORDER BY SEQUENZA"
            If (DBdataTran Is Nothing) Then
                Appoggio = New System.Data.Odbc.OdbcCommand(AppoggioSQL, DBdata)
            Else
                Appoggio = New System.Data.Odbc.OdbcCommand(AppoggioSQL, DBdata, DBdataTran)
            End If
            Dim DatiAnaotaz As New System.Data.Odbc.OdbcDataAdapter(Appoggio)
            Dim ElencoAnaG As New System.Data.DataTable
            DatiAnaotaz.Fill(ElencoAnaG)

            'Sostituzione Alternativa
            Dim ElencoCodici As New List(Of String)
            ' One query per real child. ElencoCodici collects the code of each child that has an
            ' alternative, once for every matching alternative row, so a code can appear more than
            ' once.
            For Each RigaAnaG As DataRow In ElencoAnaG.Rows
                AppoggioSQL = "SELECT * FROM dt_distin_alt WHERE DITTA='" & Login.Azienda & "' AND STATO=''"
                AppoggioSQL = AppoggioSQL & " AND SEQUENZA =?" &
                                            " AND CODICE=?" &
                                            " AND LINEAPRODUZIONE='" & LineaProduzione & "'" &
                                            " AND PADRE='" & Utility.ValidateString(If(Padre, ""), TelnoVan.TelnoVan.MatchType.Letter) & "'"
                If Utility.IsDate(DataValidita) Then
                    AppoggioSQL = AppoggioSQL & " AND DATAINIZIO<=" & DataValidita & " AND DATAFINE>=" & DataValidita
                End If
                AppoggioSQL = AppoggioSQL + " ORDER BY SEQUENZA"
                If (DBdataTran Is Nothing) Then
                    Appoggio = New System.Data.Odbc.OdbcCommand(AppoggioSQL, DBdata)
                Else
                    Appoggio = New System.Data.Odbc.OdbcCommand(AppoggioSQL, DBdata, DBdataTran)
                End If
                ' ODBC binds parameters by position, not by name, so SEQUENZA must be added before
                ' CODICE to match the order of the ? marks in the text above.
                Appoggio.Parameters.AddWithValue("@SEQUENZA", RigaAnaG("SEQUENZA"))
                Appoggio.Parameters.AddWithValue("@CODICE", Convert.ToString(RigaAnaG("CODICE")))
                Dim DatiAnaotazR As New System.Data.Odbc.OdbcDataAdapter(Appoggio)
                Dim ElencoAnaGR As New System.Data.DataTable
                DatiAnaotazR.Fill(ElencoAnaGR)
                Dim IsAlternativa As Boolean = False
                For Each RigaAnaGrR In ElencoAnaGR.Rows
                    ElencoCodici.Add(Convert.ToString(RigaAnaG("CODICE")))
                    IsAlternativa = True
                    Elenco.Add(RiempiStrutturaDefinizioneDistintaBaseAlternativa(RigaAnaGrR, True))
                Next
                ' The real row is kept only when no alternative row was found for its position and
                ' code.
                If IsAlternativa = False Then
                    Elenco.Add(RiempiStrutturaDefinizioneDistintaBaseAlternativa(RigaAnaG, False))
                End If
            Next

            ' One ? is generated for each collected code. When there are none, a fixed literal is
            ' used so that the NOT IN list is still valid SQL.
            Dim SegnapostiCodici As String = "''"
            If ElencoCodici.Count > 0 Then SegnapostiCodici = String.Join(",", ElencoCodici.ConvertAll(Function(c) "?"))
            AppoggioSQL = "SELECT * FROM dt_distin_alt WHERE DITTA='" & Login.Azienda & "' AND STATO=''"
            ' Finds the alternative rows for this parent and line whose code replaced none of the
            ' real children. Codes are compared without sequence, so an alternative row with a
            ' replaced code but a different SEQUENZA is also left out.
            AppoggioSQL = AppoggioSQL & " AND CODICE NOT IN (" & SegnapostiCodici & ") AND LINEAPRODUZIONE='" & LineaProduzione & "' AND PADRE='" & Utility.ValidateString(If(Padre, ""), TelnoVan.TelnoVan.MatchType.Letter) & "'"
            If Utility.IsDate(DataValidita) Then
                AppoggioSQL = AppoggioSQL & " AND DATAINIZIO<=" & DataValidita & " AND DATAFINE>=" & DataValidita
            End If
            AppoggioSQL = AppoggioSQL + " ORDER BY SEQUENZA"
            If (DBdataTran Is Nothing) Then
                Appoggio = New System.Data.Odbc.OdbcCommand(AppoggioSQL, DBdata)
            Else
                Appoggio = New System.Data.Odbc.OdbcCommand(AppoggioSQL, DBdata, DBdataTran)
            End If
            ' The codes are bound in the same order as the placeholders. Duplicates cause no
            ' problem because the placeholders and the bound values both come from ElencoCodici.
            ' Example: real children A at sequence 10 and B at sequence 20, with two alternative
            ' rows for B at 20, give ElencoCodici [B, B] and NOT IN (?,?). The list then holds A
            ' (False), B1 (True) and B2 (True), followed by any alternative row with another code,
            ' such as X.
            For Each Codice As String In ElencoCodici
                Appoggio.Parameters.AddWithValue("@CODICE", Codice)
            Next
            ' The adapter and table variables from the first query are reused. The rows appended
            ' here keep the SEQUENZA order of this query, not the positions of the real children.
            DatiAnaotaz = New System.Data.Odbc.OdbcDataAdapter(Appoggio)
            ElencoAnaG = New System.Data.DataTable
            DatiAnaotaz.Fill(ElencoAnaG)
            For Each RigaAnaG As DataRow In ElencoAnaG.Rows
                Elenco.Add(RiempiStrutturaDefinizioneDistintaBaseAlternativa(RigaAnaG, True))
            Next

            Return Elenco
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection, delegates, and always closes it in Finally.
    ''' </summary>
    Public Function PresenzaDefinizioneFigliAlternativi(ByVal Padre As String, ByVal LineaProduzione As String, ByVal DataValidita As Integer) As Boolean
        Dim DBdata As New System.Data.Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            PresenzaDefinizioneFigliAlternativi = PresenzaDefinizioneFigliAlternativi(DBdata, Nothing, Padre, LineaProduzione, DataValidita)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            PresenzaDefinizioneFigliAlternativi = False
        Finally
            If Not (DBdata.State = Data.ConnectionState.Closed) Then DBdata.Close()
        End Try
    End Function
    Public Function PresenzaDefinizioneFigliAlternativi(ByRef DBdata As System.Data.Odbc.OdbcConnection,
                                                        ByVal Padre As String, ByVal LineaProduzione As String, ByVal DataValidita As Integer) As Boolean
        Try
            PresenzaDefinizioneFigliAlternativi = PresenzaDefinizioneFigliAlternativi(DBdata, Nothing, Padre, LineaProduzione, DataValidita)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            PresenzaDefinizioneFigliAlternativi = False
        End Try
    End Function
    ''' <summary>
    ''' Counts the active dt_distin_alt rows for Padre that are valid at DataValidita, and returns
    ''' True for a non-zero count. The filter does not use the production line.
    ''' </summary>
    Public Function PresenzaDefinizioneFigliAlternativi(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction,
                                                        ByVal Padre As String, ByVal LineaProduzione As String, ByVal DataValidita As Integer) As Boolean
        Dim Elenco As New System.Collections.ArrayList
        Dim Appoggio As System.Data.Odbc.OdbcCommand
        Dim AppoggioSQL As String

        Try
            AppoggioSQL = "SELECT COUNT(*) FROM dt_distin_alt WHERE DITTA='" & Login.Azienda & "' AND STATO=''"
            AppoggioSQL = AppoggioSQL & " AND PADRE='" & Utility.ValidateString(If(Padre, ""), TelnoVan.TelnoVan.MatchType.Letter) & "'"
            If Utility.IsDate(DataValidita) Then
                AppoggioSQL = AppoggioSQL & " AND DATAINIZIO<=" & DataValidita & " AND DATAFINE>=" & DataValidita
            End If
            If (DBdataTran Is Nothing) Then
                Appoggio = New System.Data.Odbc.OdbcCommand(AppoggioSQL, DBdata)
            Else
                Appoggio = New System.Data.Odbc.OdbcCommand(AppoggioSQL, DBdata, DBdataTran)
            End If
            ' As in PresenzaPadri, a null result or a count of zero gives False.
            Dim Risultato As Object = Appoggio.ExecuteScalar()
            Return (Risultato IsNot Nothing AndAlso Risultato IsNot DBNull.Value AndAlso Risultato <> 0)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region


End Class
