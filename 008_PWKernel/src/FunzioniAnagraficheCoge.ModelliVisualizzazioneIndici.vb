' Reads the display models for balance-sheet indices, their columns and the index definitions from
' the company database over ODBC, and expands index formulas into the codes they depend on. Most
' lookups come in three overloads. One opens and closes its own connection from
' Login.DBAziendaString. One takes an open connection and passes a Nothing transaction. The last
' takes both and runs the query. The RiempiStruttura functions turn the current row of an already
' advanced enumerator into an object. Errors are logged with Utility.LogRecord and become Nothing,
' except in RecuperaIndiciBase, which returns an empty set.
Imports System.Data.Odbc
Imports PWDataManager
Imports System.IO
Imports System.Web
Imports TelnoVan.TelnoVan
Imports Siberix.ReportWriter
Imports PWKernel.FunzioniComuni

Partial Public Class FunzioniAnagraficheCoge

#Region "Dichiarazioni"
    ' variabili globali date dalla login

#End Region

    ''' <summary>
    ''' Reads the row under RigheDati.Current, so the caller must already have called MoveNext and
    ''' had it return True. CStr and CBool throw on a DBNull column, so one NULL in any of these
    ''' fields makes the whole result Nothing, after the error is logged.
    ''' </summary>
    Public Function RiempiStrutturaModelloVisualizzazioneIndici(ByVal RigheDati As Collections.IEnumerator) As ModelloVisualizzazioneIndici
        Try
            Dim Modello As New ModelloVisualizzazioneIndici()

            Modello.Chiave = CInt(RigheDati.Current.Item("CHIAVE"))
            Modello.Descrizione = CStr(RigheDati.Current.Item("DESCRIZIONE"))
            Modello.DefaultMostraMese = CBool(RigheDati.Current.Item("DEFAULTMOSTRAMESE"))
            Modello.DefaultNascondiPercetualeConfronto = CBool(RigheDati.Current.Item("DEFAULTNASCONDICONFR"))
            Modello.UtentiAbilitati = CStr(RigheDati.Current.Item("UTENTIABILITATI"))
            Modello.GruppiAbilitati = CStr(RigheDati.Current.Item("GRUPPIABILITATI"))
            Modello.MostraSuDesktop = CBool(RigheDati.Current.Item("MOSTRASUDESKTOP"))
            Modello.NascondiModVisualizza = CBool(RigheDati.Current.Item("NASCONDIMODVISUALIZZA"))
            Modello.SimulaAmmortamenti = CBool(RigheDati.Current.Item("SIMULAAMMO"))
            Modello.SimulaRatRis = CBool(RigheDati.Current.Item("SIMULARATRIS"))

            Return Modello

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps the current column row the same way. The comma-separated INDICI text becomes a list of
    ''' index codes, kept in the order it was written.
    ''' </summary>
    Public Function RiempiStrutturaColonnaVisualizzazioneIndici(ByVal RigheDati As Collections.IEnumerator) As ColonnaVisualizzazioneIndici
        Try
            Dim Colonna As New ColonnaVisualizzazioneIndici()

            Colonna.Chiave = CInt(RigheDati.Current.Item("CHIAVE"))
            Colonna.ChiaveModello = CInt(RigheDati.Current.Item("CHIAVEMODELLO"))
            Colonna.Descrizione = CStr(RigheDati.Current.Item("DESCRIZIONE"))
            Colonna.Ordine = CInt(RigheDati.Current.Item("ORDINE"))
            ' A NULL INDICI gives an empty string through ToString, and Split then yields one
            ' empty element. Split does not trim, so "A, B" gives "A" and " B", with the leading
            ' space kept unless the filter below drops that element.
            Dim Join As String() = RigheDati.Current("INDICI").ToString().Split(","c)
            Colonna.Indici = Join.Where(AddressOf TelnoVan.Extensions.StringExtensions.StringIsNotNullOrWhiteSpace).ToList()

            Return Colonna

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection: it opens it, queries without a transaction, and closes it in every
    ''' path. Closing an already closed OdbcConnection does nothing, so the repeated Close calls in
    ''' Catch and Finally are harmless.
    ''' </summary>
    Public Function RecuperaModelloVisIndici(ByVal Chiave As Integer) As ModelloVisualizzazioneIndici
        Dim DBTrans As Odbc.OdbcTransaction = Nothing
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Lista = RecuperaModelloVisIndici(DBData, DBTrans, Chiave)
            DBData.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            DBData.Close()
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection. The connection is left open, and closing
    ''' it stays the caller's job.
    ''' </summary>
    Public Function RecuperaModelloVisIndici(ByRef DBData As OdbcConnection, ByVal Chiave As Integer) As ModelloVisualizzazioneIndici
        Dim DBTran As OdbcTransaction = Nothing
        Try
            Return RecuperaModelloVisIndici(DBData, DBTran, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Chiave is an Integer, so it is concatenated without quotes. Only the first matching row is
    ''' mapped. With no row, a new empty model comes back, not Nothing. Nothing means an exception
    ''' or a row that failed to map.
    ''' </summary>
    Public Function RecuperaModelloVisIndici(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As ModelloVisualizzazioneIndici
        Try
            Dim Testo As String = "SELECT * FROM an_indicidibilancio_modelli WHERE " & Utility.SQL_DittaStato(True, True, "DITTA") & " AND CHIAVE = " & Chiave
            Dim Righe As Collections.Generic.IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, Testo)
            Dim Modello As New ModelloVisualizzazioneIndici()
            If Righe.MoveNext Then
                Modello = RiempiStrutturaModelloVisualizzazioneIndici(Righe)
            End If

            Return Modello
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same connection handling as the single-model loader, here for the list of models a user may
    ''' see.
    ''' </summary>
    Public Function RecuperaListaModelliVisibili(ByVal Utente As String, ByVal Gruppo As String) As List(Of ModelloVisualizzazioneIndici)
        Dim DBTrans As Odbc.OdbcTransaction = Nothing
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Lista = RecuperaListaModelliVisibili(DBData, DBTrans, Utente, Gruppo)
            DBData.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            DBData.Close()
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaListaModelliVisibili(ByRef DBData As OdbcConnection, ByVal Utente As String, ByVal Gruppo As String) As List(Of ModelloVisualizzazioneIndici)
        Dim DBTran As OdbcTransaction = Nothing
        Try
            Return RecuperaListaModelliVisibili(DBData, DBTran, Utente, Gruppo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A model is visible when both its user and group lists are empty, or when the user (or the
    ''' group, if one is given) appears in the matching comma-separated list. Every row goes into
    ''' the list, so a row that fails to map is added as Nothing.
    ''' </summary>
    Public Function RecuperaListaModelliVisibili(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Utente As String, ByVal Gruppo As String) As List(Of ModelloVisualizzazioneIndici)
        Try
            Dim Testo As String = "SELECT * FROM an_indicidibilancio_modelli WHERE " & Utility.SQL_DittaStato(True, True, "DITTA")
            ' Wrapping both sides in commas makes the match whole-name. With UTENTIABILITATI =
            ' "U1,U2", the text ",U1,U2," is LIKE '%,U2,%' and matches, while user "U" gives
            ' '%,U,%' and does not match. This line opens two parentheses. The inner one closes
            ' here, and the outer one closes after the optional group clause.
            Testo &= " AND ((UTENTIABILITATI = '' AND GRUPPIABILITATI = '')" &
                    " OR CONCAT(',',UTENTIABILITATI,',') LIKE '%," & Utility.ValidateString(If(Utente, "").Trim(), TelnoVan.TelnoVan.MatchType.IsEqual) & ",%'"
            ' With a blank group the group clause is left out. Models restricted only to groups
            ' then stay hidden, since their empty user list cannot match a real user.
            If If(Gruppo, "").Trim() <> "" Then
                Testo &= " OR CONCAT(',',GRUPPIABILITATI,',') LIKE '%," & Utility.ValidateString(If(Gruppo, "").Trim(), TelnoVan.TelnoVan.MatchType.IsEqual) & ",%'"
            End If
            Testo &= ")"
            Dim Righe As Collections.Generic.IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, Testo)
            Dim Modelli As New List(Of ModelloVisualizzazioneIndici)
            While Righe.MoveNext
                Modelli.Add(RiempiStrutturaModelloVisualizzazioneIndici(Righe))
            End While

            Return Modelli
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaColonneVisualizzazioneIndici(ByVal ChiaveModello As Integer) As List(Of ColonnaVisualizzazioneIndici)
        Dim DBTrans As Odbc.OdbcTransaction = Nothing
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Colonne = RecuperaColonneVisualizzazioneIndici(DBData, DBTrans, ChiaveModello)
            DBData.Close()
            Return Colonne
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            DBData.Close()
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaColonneVisualizzazioneIndici(ByRef DBData As OdbcConnection, ByVal ChiaveModello As Integer) As List(Of ColonnaVisualizzazioneIndici)
        Dim DBTran As OdbcTransaction = Nothing
        Try
            Return RecuperaColonneVisualizzazioneIndici(DBData, DBTran, ChiaveModello)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Rows are sorted by ORDINE, so the returned list is already in column display order.
    ''' ChiaveModello is an Integer and needs no quoting.
    ''' </summary>
    Public Function RecuperaColonneVisualizzazioneIndici(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveModello As Integer) As List(Of ColonnaVisualizzazioneIndici)
        Try
            Dim Testo As String = "SELECT * FROM an_indicidibilancio_colonne WHERE " & Utility.SQL_DittaStato(True, True, "DITTA")
            Testo &= " AND CHIAVEMODELLO = " & ChiaveModello
            Testo &= " ORDER BY ORDINE ASC"
            Dim Righe As Collections.Generic.IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, Testo)
            Dim Colonne As New List(Of ColonnaVisualizzazioneIndici)
            While Righe.MoveNext
                Colonne.Add(RiempiStrutturaColonnaVisualizzazioneIndici(Righe))
            End While

            Return Colonne
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and forwards CheckStato to the overload that takes a transaction.
    ''' </summary>
    Public Function RecuperaIndiceBilancio(ByVal Codice As String, Optional ByVal CheckStato As Boolean = True) As IndiceDiBilancio
        Dim DBTrans As Odbc.OdbcTransaction = Nothing
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Indice = RecuperaIndiceBilancio(DBData, DBTrans, Codice, CheckStato)
            DBData.Close()
            Return Indice
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            DBData.Close()
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaIndiceBilancio(ByRef DBData As Odbc.OdbcConnection, ByVal Codice As String, Optional ByVal CheckStato As Boolean = True) As IndiceDiBilancio
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            Return RecuperaIndiceBilancio(DBData, DBTran, Codice, CheckStato)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads one index definition by code. The candidates are rows shared by all companies (DITTA
    ''' NULL or empty) and rows of the logged-in company. With CheckStato they are further limited
    ''' to rows whose STATO is unset.
    ''' </summary>
    Public Function RecuperaIndiceBilancio(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Codice As String, Optional ByVal CheckStato As Boolean = True) As IndiceDiBilancio
        Dim MyIComm As Odbc.OdbcCommand
        Dim MyDataAdapter As Odbc.OdbcDataAdapter
        Dim MyDataTable As DataTable
        Dim MyRecords As Collections.IEnumerator
        Dim Query As String

        Try
            Query = "SELECT * FROM an_indicidibilancio WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"
            If CheckStato Then
                'considero valido l'indice se non ha stato oppure ha stato = "" (mai impostato)
                Query &= " AND (STATO IS NULL OR STATO = '') "
            End If
            ' The code is trimmed and passed through Utility.ValidateString before it is embedded
            ' in quotes. Nothing is treated as an empty code.
            Query &= " AND CODICE = '" & Utility.ValidateString(If(Codice, "").Trim(), TelnoVan.TelnoVan.MatchType.IsEqual) & "'"
            Query &= " ORDER BY CASE WHEN DITTA = ? THEN 1 ELSE 0 END"
            MyIComm = New Odbc.OdbcCommand(Query, DBData, DBDataTran)
            ' ODBC binds the ? markers by position, so the "@DITTA" name plays no part in
            ' matching. Appending "" turns a Nothing company into an empty string.
            MyIComm.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            MyDataAdapter = New Odbc.OdbcDataAdapter(MyIComm)
            MyDataTable = New DataTable
            MyDataAdapter.Fill(MyDataTable)
            MyRecords = MyDataTable.Rows.GetEnumerator()
            Dim Indice As New IndiceDiBilancio()
            ' If several rows match, the last one read wins. Company rows are sorted after shared
            ' rows, so the company row wins. With no rows, an empty IndiceDiBilancio is returned
            ' rather than Nothing.
            While MyRecords.MoveNext
                Indice = RiempiStrutturaIndiceBilancio(MyRecords)
            End While

            ' Assigning to the function name sets the return value, just as Return does.
            RecuperaIndiceBilancio = Indice
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Expands an index code into the codes its formula depends on, recursively. HashObjIndici
    ''' caches the loaded definitions and HashAlberiIndici caches the parsed formula trees. Both are
    ''' supplied and kept by the caller, so later calls skip the database and the parser. A code
    ''' with no formula is a leaf and is always added. A code with a formula is added only when
    ''' SoloBase is False. The recursion keeps no visited set, so it relies on formulas never
    ''' referring back to themselves.
    ''' </summary>
    Public Function RecuperaIndiciBase(ByVal DBData As Odbc.OdbcConnection, ByVal Indice As String, ByVal HashAlberiIndici As Generic.Dictionary(Of String, TelnoVan.AST.NODE), ByVal HashObjIndici As Generic.Dictionary(Of String, PWKernel.FunzioniAnagraficheCoge.IndiceDiBilancio), ByVal SoloBase As Boolean) As Generic.HashSet(Of String)

        Try
            Dim Lista As New Generic.HashSet(Of String)

            'è la prima volta che recupero questa formula
            'la recupero e metto in lista
            If Not HashObjIndici.ContainsKey(Indice) Then
                ' The two-argument overload leaves CheckStato at True, so an index with a STATO
                ' set counts as not found. If the load fails and returns Nothing, reading Codice
                ' throws, and the Catch returns an empty set.
                Dim ObjIndici = RecuperaIndiceBilancio(DBData, Indice)
                ' A missing code comes back as an empty definition whose Codice differs from the
                ' one asked for. It yields an empty set and is not cached, so it is queried again
                ' every time it is met.
                If ObjIndici.Codice <> Indice Then
                    Return Lista
                End If
                HashObjIndici.Add(Indice, ObjIndici)
            End If

            If HashObjIndici(Indice).Formula <> "" Then
                If Not SoloBase Then Lista.Add(Indice)
                If Not HashAlberiIndici.ContainsKey(Indice) Then HashAlberiIndici.Add(Indice, (New TelnoVan.IndiciBilancioParser).Parse(HashObjIndici(Indice).Formula))
                Dim Expr As New TelnoVan.Expression(HashAlberiIndici(Indice))
                ' Example: A's formula lists B and C as parameters, B has no formula, C's formula
                ' lists D, and D has no formula. SoloBase True gives {B, D}, and False gives {A,
                ' B, C, D}. UnionWith drops codes reached along more than one path.
                For Each Par As String In Expr.Parameters
                    Lista.UnionWith(RecuperaIndiciBase(DBData, Par, HashAlberiIndici, HashObjIndici, SoloBase))
                Next Par
            Else
                Lista.Add(Indice)
            End If

            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' An empty set rather than Nothing, so the recursive UnionWith above keeps working
            ' when one branch fails.
            Return New Generic.HashSet(Of String)
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection to load several definitions by code at once.
    ''' </summary>
    Public Function RecuperaIndiciDaCodici(ByVal Codici As Generic.HashSet(Of String)) As Generic.Dictionary(Of String, IndiceDiBilancio)

        Dim DBTrans As Odbc.OdbcTransaction = Nothing
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Lista = RecuperaIndiciDaCodici(DBData, DBTrans, Codici)
            DBData.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            DBData.Close()
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction.
    ''' </summary>
    Public Function RecuperaIndiciDaCodici(ByRef DBData As Odbc.OdbcConnection, ByVal Codici As Generic.HashSet(Of String)) As Generic.Dictionary(Of String, IndiceDiBilancio)
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            Return RecuperaIndiciDaCodici(DBData, DBTran, Codici)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads every definition whose code is in Codici that passes Utility.SQL_DittaStato, keyed by
    ''' CODICE. Codes with no row are simply absent from the dictionary.
    ''' </summary>
    Public Function RecuperaIndiciDaCodici(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Codici As Generic.HashSet(Of String)) As Generic.Dictionary(Of String, IndiceDiBilancio)
        Dim MyIComm As Odbc.OdbcCommand
        Dim MyDataAdapter As Odbc.OdbcDataAdapter
        Dim MyDataTable As DataTable
        Dim MyRecords As Collections.IEnumerator
        Dim Query As String

        Try
            Query = "SELECT * FROM an_indicidibilancio WHERE " & Utility.SQL_DittaStato(True, True, "DITTA")
            Dim Segnaposti As New List(Of String)
            For Each Codice As String In Codici
                Segnaposti.Add("?")
            Next
            ' There is one ? per code. An empty set becomes IN (''), which keeps the SQL valid and
            ' normally returns no rows.
            Query &= " AND CODICE IN (" & If(Segnaposti.Count = 0, "''", String.Join(",", Segnaposti)) & ")"
            MyIComm = New Odbc.OdbcCommand(Query, DBData, DBDataTran)
            ' The parameters are added by walking the same HashSet again, so they line up by
            ' position with the placeholders built above.
            For Each Codice As String In Codici
                MyIComm.Parameters.AddWithValue("?", If(Codice, ""))
            Next
            MyDataAdapter = New Odbc.OdbcDataAdapter(MyIComm)
            MyDataTable = New DataTable
            MyDataAdapter.Fill(MyDataTable)
            MyRecords = MyDataTable.Rows.GetEnumerator()
            Dim Lista As New Dictionary(Of String, IndiceDiBilancio)
            While MyRecords.MoveNext
                ' Dictionary.Add throws if two rows share a CODICE, and in that case the whole
                ' call logs the error and returns Nothing.
                Lista.Add(MyRecords.Current.Item("CODICE"), RiempiStrutturaIndiceBilancio(MyRecords))
            End While

            RecuperaIndiciDaCodici = Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and passes the codes, year and cost centre on to the overload that
    ''' takes a transaction.
    ''' </summary>
    Public Function RecuperaValoriIndici(ByVal Codici As Generic.HashSet(Of String), ByVal Anno As Integer, ByVal CentroDiCosto As String) As Generic.Dictionary(Of String, SaldoAnnualeIndice)
        Dim DBTrans As Odbc.OdbcTransaction = Nothing
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Lista = RecuperaValoriIndici(DBData, DBTrans, Codici, Anno, CentroDiCosto)
            DBData.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            DBData.Close()
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection with a Nothing transaction and leaves the connection open.
    ''' </summary>
    Public Function RecuperaValoriIndici(ByRef DBData As Odbc.OdbcConnection, ByVal Codici As Generic.HashSet(Of String), ByVal Anno As Integer, ByVal CentroDiCosto As String) As Generic.Dictionary(Of String, SaldoAnnualeIndice)
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            Return RecuperaValoriIndici(DBData, DBTran, Codici, Anno, CentroDiCosto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
