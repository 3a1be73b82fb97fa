' Queries the company's general-ledger accounts (vl_conti_coge) and the links between accounts and
' indices (vl_conti_indici, dt_conti_indici), and returns codes as comma-separated strings, lists,
' sets or a dictionary grouped by index. Most operations have three overloads. One opens its own
' connection from Login.DBAziendaString and closes it in Finally. One takes an open connection and
' passes Nothing as the transaction. The third takes both and builds and runs the query. Every
' query keeps only rows whose DITTA is null, empty or equal to Login.Azienda, so shared rows and
' the current company's rows come back together. Failures are logged through Utility.LogRecord
' with Login.Utente and returned as "" or Nothing instead of being thrown.
Imports System.Data.Odbc

Imports TelnoVan
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAnagraficheCoge

#Region "Anagrafiche generali e causali - Conti"

    ''' <summary>
    ''' Recupera la lista dei conti da associare alla partita IVA passata, prendendo in considerazione anche il codice fiscale da controllo e la regione fiscale
    ''' </summary>
    Public Function RecuperaListaContiGeEleDaPartitaIva(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal PartitaIva As String, ByVal FiltraStatoAttivi As Boolean) As String
        Try
            Dim Risultato As String = ""
            ' The DITTA alternatives are in parentheses so that every AND filter added later
            ' applies to all three of them; without the parentheses, a row with DITTA equal to
            ' Login.Azienda would skip the later filters.
            Dim SQLString As String = "SELECT CODICE FROM vl_conti_coge WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"
            ' When FiltraStatoAttivi is True, only rows with a null or empty STATO are kept, so
            ' any non-empty STATO excludes the account.
            If FiltraStatoAttivi Then
                '-- Recupero solo le anagrafiche che non hanno lo stato disattivato
                SQLString += " AND (STATO IS NULL OR STATO = '') "
            End If
            ' A substring match, e.g. "123" also finds "IT01234". An empty or Nothing PartitaIva
            ' returns an empty result without querying.
            If (PartitaIva & "").Trim() = "" Then
                Return ""
            End If
            ' The trimmed value goes through Utility.ValidateString with MatchType.NoApici before
            ' it is placed between the % wildcards inside the quoted literal.
            SQLString += " AND PARTITAIVA like '%" & Utility.ValidateString((PartitaIva & "").Trim(), MatchType.NoApici) & "%'"
            Dim DBCommand As OdbcCommand
            ' The transaction is attached only when the caller supplies one, so the same code runs
            ' both inside and outside a caller's transaction.
            If DBDataTran Is Nothing Then
                DBCommand = New OdbcCommand(SQLString, DBData)
            Else
                DBCommand = New OdbcCommand(SQLString, DBData, DBDataTran)
            End If
            Dim DbDati As New OdbcDataAdapter(DBCommand)
            Dim DTGen As New DataTable
            DbDati.Fill(DTGen)
            Dim ir As IEnumerator = DTGen.Rows.GetEnumerator
            ' Each CODICE is trimmed and followed by a comma, and a null value becomes "" through
            ' & "". For example, rows "C01 " and "C02" build "C01,C02,".
            While ir.MoveNext
                Risultato += (ir.Current("CODICE") & "").trim & ","
            End While
            ' TrimEnd removes every trailing comma, so "C01,C02," becomes "C01,C02". With no rows
            ' Risultato stays "" and is returned unchanged.
            If (Risultato & "").Trim.EndsWith(",") Then
                Risultato = (Risultato & "").Trim.TrimEnd(",")
            End If
            Return Risultato
        Catch ex As Exception
            ' A failed query also yields "", so callers cannot tell an error from an empty match.
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Dato il filtro origine e il tipo conto, recupera la lista dei codici dei conti associati.
    ''' </summary>
    Public Function RecuperaListaContiDaOrigineTipoConto(ByVal FiltroOrigine As String, ByVal FiltroTipoConto As TipoConto, ByVal EscludiConti As String, Optional ByVal FiltraStatoAttivi As Boolean = True) As String
        ' The connection is created outside Try so that both Catch and Finally can reach it and
        ' check its State.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The Return inside Try still runs Finally, which closes the connection after the
            ' result string has been built.
            Return RecuperaListaContiDaOrigineTipoConto(DBData, FiltroOrigine, FiltroTipoConto, EscludiConti, FiltraStatoAttivi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' After this Close the Finally block sees a Closed state and does not close the
            ' connection again.
            DBData.Close()
            Return ""
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Overload for callers that hold an open connection but no transaction.
    ''' </summary>
    Public Function RecuperaListaContiDaOrigineTipoConto(ByRef DBData As OdbcConnection, ByVal FiltroOrigine As String, ByVal FiltroTipoConto As TipoConto, ByVal EscludiConti As String, Optional ByVal FiltraStatoAttivi As Boolean = True) As String
        Try
            Return RecuperaListaContiDaOrigineTipoConto(DBData, Nothing, FiltroOrigine, FiltroTipoConto, EscludiConti, FiltraStatoAttivi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' EscludiConti uses the same comma-separated format these methods return, so an earlier result
    ''' can be passed in to exclude those accounts.
    ''' </summary>
    Public Function RecuperaListaContiDaOrigineTipoConto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal FiltroOrigine As String, ByVal FiltroTipoConto As TipoConto, ByVal EscludiConti As String, Optional ByVal FiltraStatoAttivi As Boolean = True) As String
        Try
            Dim Risultato As String = ""
            Dim SQLString As String = "SELECT CODICE FROM vl_conti_coge WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') "
            If FiltraStatoAttivi Then
                '-- Recupero solo le anagrafiche che non hanno lo stato disattivato
                SQLString += " AND (STATO IS NULL OR STATO = '') "
            End If
            ' ORIGINE must equal FiltroOrigine exactly. Unlike EscludiConti, an empty filter is
            ' not skipped.
            SQLString += " AND ORIGINE='" & Utility.ValidateString(FiltroOrigine, MatchType.NoApici) & "'"
            ' The TipoConto enum is concatenated as its numeric value, so a member whose value is
            ' 2 produces "AND TIPOCONTO=2".
            SQLString += " AND TIPOCONTO=" & FiltroTipoConto
            If (EscludiConti & "").Trim <> "" Then
                ' Replace turns each comma into ',' so "C01,C02" becomes IN ('C01','C02'). Spaces
                ' after commas are kept, so "C01, C02" looks for ' C02'.
                SQLString += " AND CODICE NOT IN ('" & Utility.ValidateString((EscludiConti & "").Trim, MatchType.NoApici).Replace(",", "','") & "')"
            End If
            Dim DBCommand As OdbcCommand
            If DBDataTran Is Nothing Then
                DBCommand = New OdbcCommand(SQLString, DBData)
            Else
                DBCommand = New OdbcCommand(SQLString, DBData, DBDataTran)
            End If
            Dim DbDati As New OdbcDataAdapter(DBCommand)
            Dim DTGen As New DataTable
            DbDati.Fill(DTGen)
            Dim ir As IEnumerator = DTGen.Rows.GetEnumerator
            ' There is no DISTINCT in this query, so a code repeats in the result if the view
            ' returns more than one row for it.
            While ir.MoveNext
                Risultato += (ir.Current("CODICE") & "").trim & ","
            End While
            If (Risultato & "").Trim.EndsWith(",") Then
                Risultato = (Risultato & "").Trim.TrimEnd(",")
            End If
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Dato il filtro origine e la sezione conto, recupera la lista dei codici dei conti associati.
    ''' </summary>
    Public Function RecuperaListaContiDaOrigineSezione(ByVal FiltroOrigine As String, ByVal FiltroSezione As SezConto, ByVal EscludiConti As String, Optional ByVal FiltraStatoAttivi As Boolean = True) As String
        ' Same connection handling as the TipoConto variant: Finally closes the connection on both
        ' success and failure.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Return RecuperaListaContiDaOrigineSezione(DBData, FiltroOrigine, FiltroSezione, EscludiConti, FiltraStatoAttivi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            DBData.Close()
            Return ""
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Overload for callers that hold an open connection but no transaction.
    ''' </summary>
    Public Function RecuperaListaContiDaOrigineSezione(ByRef DBData As OdbcConnection, ByVal FiltroOrigine As String, ByVal FiltroSezione As SezConto, ByVal EscludiConti As String, Optional ByVal FiltraStatoAttivi As Boolean = True) As String
        Try
            Return RecuperaListaContiDaOrigineSezione(DBData, Nothing, FiltroOrigine, FiltroSezione, EscludiConti, FiltraStatoAttivi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Same query shape as the TipoConto variant, but it filters on SEZCONTO.
    ''' </summary>
    Public Function RecuperaListaContiDaOrigineSezione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal FiltroOrigine As String, ByVal FiltroSezione As SezConto, ByVal EscludiConti As String, Optional ByVal FiltraStatoAttivi As Boolean = True) As String
        Try
            Dim Risultato As String = ""
            ' DISTINCT makes each code appear once in the comma-separated result.
            Dim SQLString As String = "SELECT DISTINCT CODICE FROM vl_conti_coge WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"
            If FiltraStatoAttivi Then
                '-- Recupero solo le anagrafiche che non hanno lo stato disattivato
                SQLString += " AND (STATO IS NULL OR STATO = '') "
            End If
            SQLString += " AND ORIGINE='" & Utility.ValidateString(FiltroOrigine, MatchType.NoApici) & "'"
            ' The SezConto enum is concatenated as its numeric value, just as TipoConto is at the
            ' matching step of the other variant.
            SQLString += " AND SEZCONTO=" & FiltroSezione
            If (EscludiConti & "").Trim <> "" Then
                SQLString += " AND CODICE NOT IN ('" & Utility.ValidateString((EscludiConti & "").Trim, MatchType.NoApici).Replace(",", "','") & "')"
            End If
            Dim DBCommand As OdbcCommand
            If DBDataTran Is Nothing Then
                DBCommand = New OdbcCommand(SQLString, DBData)
            Else
                DBCommand = New OdbcCommand(SQLString, DBData, DBDataTran)
            End If
            Dim DbDati As New OdbcDataAdapter(DBCommand)
            Dim DTGen As New DataTable
            DbDati.Fill(DTGen)
            Dim ir As IEnumerator = DTGen.Rows.GetEnumerator
            While ir.MoveNext
                Risultato += (ir.Current("CODICE") & "").trim & ","
            End While
            If (Risultato & "").Trim.EndsWith(",") Then
                Risultato = (Risultato & "").Trim.TrimEnd(",")
            End If
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

#End Region

#Region "Anagrafiche generali e causali - Indici"

    ''' <summary>
    ''' Recupera la lista dei contigeindici per l'indice e tipologia selezionati
    ''' </summary>
    Public Function RecuperaContiIndice(ByVal Indice As String, Optional ByVal Tipologia As Nullable(Of TipologiaContoGeRiep) = Nothing) As List(Of ContoIndice)
        ' Connection is created outside Try so Finally can close it if an exception leaves it
        ' open.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Risultato As List(Of ContoIndice) = RecuperaContiIndice(DBData, Nothing, Indice, Tipologia)
            ' The inner overload returns Nothing only on error. Turning that into an exception
            ' sends control to this Catch, which logs it here as well and returns Nothing.
            If Risultato Is Nothing Then
                Throw New Exception("er_RecuperaDizionarioContiIndice")
            End If
            '-- Chiudo connessione
            DBData.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Recupera la lista dei contigeindici per l'indice e tipologia selezionati
    ''' </summary>
    Public Function RecuperaContiIndice(ByRef DBData As OdbcConnection, ByVal Indice As String, Optional ByVal Tipologia As Nullable(Of TipologiaContoGeRiep) = Nothing) As List(Of ContoIndice)
        Try
            ' Passes Nothing as the transaction, which the worker hands straight to the
            ' OdbcCommand constructor.
            Return RecuperaContiIndice(DBData, Nothing, Indice, Tipologia)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaContiIndice(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Indice As String, Optional ByVal Tipologia As Nullable(Of TipologiaContoGeRiep) = Nothing) As List(Of ContoIndice)
        Try
            ' SELECT * because ContoIndice is filled from six columns of the view.
            Dim SQLString As String = "SELECT * FROM vl_conti_indici "
            SQLString += " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"
            SQLString += " AND CODICEINDICE = '" & Utility.ValidateString(Indice, MatchType.NoApici) & "'"
            ' Tipologia is optional; without a value, rows of every TIPOLOGIACONTO are returned.
            If Tipologia.HasValue Then
                SQLString += " AND TIPOLOGIACONTO = " & Tipologia.Value
            End If
            ' Unlike the account-list methods, the transaction is passed to the constructor even
            ' when it is Nothing.
            Dim DBCommand As New OdbcCommand(SQLString, DBData, DBDataTran)
            Dim DbDati As New OdbcDataAdapter(DBCommand)
            Dim DTTemp As New DataTable
            DbDati.Fill(DTTemp)
            Dim ir As IEnumerator = DTTemp.Rows.GetEnumerator
            Dim Risultato As New List(Of ContoIndice)
            While ir.MoveNext
                ' Each row becomes one ContoIndice. Values are read late-bound from the row object
                ' and converted to the property types, with no trimming, unlike the code-string
                ' methods.
                Risultato.Add(New ContoIndice With {
                              .Codice = ir.Current("CODICE"),
                              .Descrizione = ir.Current("DESCRIZIONE"),
                              .Tipo = ir.Current("TIPOCONTO"),
                              .Tipologia = ir.Current("TIPOLOGIACONTO"),
                              .DaEscludere = ir.Current("DAESCLUDERE"),
                              .IsDestinazione = ir.Current("ISDESTINAZIONE")
                              })
            End While
            ' No matching rows gives an empty list, not Nothing; the wrapper above relies on this
            ' difference.
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera la hash dei conti di coge legati all'indice selezionato.
    ''' </summary>
    Public Function RecuperaHashContiIndice(ByVal Indice As String, Optional ByVal Tipologia As Nullable(Of TipologiaContoGeRiep) = Nothing, Optional ByVal DaEscludere As Boolean = False, Optional ByVal IsDestinazione As Boolean = False) As HashSet(Of String)
        ' Connection is created outside Try so Finally can close it if an exception leaves it
        ' open.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Risultato As HashSet(Of String) = RecuperaHashContiIndice(DBData, Nothing, Indice, Tipologia, DaEscludere, IsDestinazione)
            ' A Nothing result from the worker means an error, so it is rethrown here to be logged
            ' and returned as Nothing.
            If Risultato Is Nothing Then
                Throw New Exception("er_RecuperaDizionarioContiIndice")
            End If
            '-- Chiudo connessione
            DBData.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Recupera la hash dei conti di coge legati all'indice selezionato.
    ''' </summary>
    Public Function RecuperaHashContiIndice(ByRef DBData As OdbcConnection, ByVal Indice As String, Optional ByVal Tipologia As Nullable(Of TipologiaContoGeRiep) = Nothing, Optional ByVal DaEscludere As Boolean = False, Optional ByVal IsDestinazione As Boolean = False) As HashSet(Of String)
        Try
            ' Forwards with a Nothing transaction and the same optional flags.
            Return RecuperaHashContiIndice(DBData, Nothing, Indice, Tipologia, DaEscludere, IsDestinazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Recupera la hash dei conti di coge legati all'indice selezionato.
    ''' </summary>
    Public Function RecuperaHashContiIndice(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Indice As String, Optional ByVal Tipologia As Nullable(Of TipologiaContoGeRiep) = Nothing, Optional ByVal DaEscludere As Boolean = False, Optional ByVal IsDestinazione As Boolean = False) As HashSet(Of String)
        Try
            ' Reads the link table dt_conti_indici directly and selects only the account code.
            Dim SQLString As String = "SELECT CODICECONTO FROM dt_conti_indici "
            SQLString += " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"
            SQLString += " AND CODICEINDICE = '" & Utility.ValidateString(Indice, MatchType.NoApici) & "'"
            ' Both flags are always filtered and default to False. Rows are therefore matched only
            ' when each flag equals its converted value, and one call cannot fetch both values of
            ' a flag.
            SQLString += " AND DAESCLUDERE=" & Utility.Convert_BooleanToInt(DaEscludere)
            SQLString += " AND ISDESTINAZIONE=" & Utility.Convert_BooleanToInt(IsDestinazione)
            If Tipologia.HasValue Then
                ' This filters column TIPOCONTO of the table, whereas RecuperaContiIndice filters
                ' TIPOLOGIACONTO of the view, both with a TipologiaContoGeRiep value.
                SQLString += " AND TIPOCONTO = " & Tipologia.Value
            End If
            Dim DBCommand As New OdbcCommand(SQLString, DBData, DBDataTran)
            Dim DbDati As New OdbcDataAdapter(DBCommand)
            Dim DTTemp As New DataTable
            DbDati.Fill(DTTemp)
            Dim ir As IEnumerator = DTTemp.Rows.GetEnumerator
            Dim Risultato As New HashSet(Of String)
            While ir.MoveNext
                ' Codes are trimmed before they are added, so "C01" and "C01 " collapse into one
                ' entry of the set.
                Risultato.Add((ir.Current("CODICECONTO") & "").trim)
            End While
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera la hash degli indici di coge legati al conto selezionato di tipo &lt; Tipo &gt;.
    ''' </summary>
    Public Function RecuperaHashIndiciConto(ByVal Conto As String, ByVal TipoConto As TipologiaContoGeRiep) As HashSet(Of String)
        ' Connection is created outside Try so Finally can close it if an exception leaves it
        ' open.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Risultato As HashSet(Of String) = RecuperaHashIndiciConto(DBData, Nothing, Conto, TipoConto)
            ' A Nothing result from the worker means an error, so it is rethrown here to be logged
            ' and returned as Nothing.
            If Risultato Is Nothing Then
                Throw New Exception("er_RecuperaDizionarioContiIndice")
            End If
            '-- Chiudo connessione
            DBData.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Recupera la hash degli indici di coge legati al conto selezionato di tipo &lt; Tipo &gt;.
    ''' </summary>
    Public Function RecuperaHashIndiciConto(ByRef DBData As OdbcConnection, ByVal Conto As String, ByVal TipoConto As TipologiaContoGeRiep) As HashSet(Of String)
        Try
            ' Forwards with a Nothing transaction.
            Return RecuperaHashIndiciConto(DBData, Nothing, Conto, TipoConto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Recupera la hash degli indici di coge legati al conto selezionato di tipo &lt; Tipo &gt;.
    ''' </summary>
    Public Function RecuperaHashIndiciConto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Conto As String, ByVal TipoConto As TipologiaContoGeRiep) As HashSet(Of String)
        Try
            ' Reverse lookup of the same table: it returns the indices linked to one account
            ' instead of the accounts of one index.
            Dim SQLString As String = "SELECT CODICEINDICE FROM dt_conti_indici "
            SQLString += " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"
            SQLString += " AND CODICECONTO = '" & Utility.ValidateString(Conto, MatchType.NoApici) & "'"
            ' TipoConto is required here, so only links of that single type are returned, with no
            ' "all types" option.
            SQLString += " AND TIPOCONTO = " & TipoConto
            Dim DBCommand As New OdbcCommand(SQLString, DBData, DBDataTran)
            Dim DbDati As New OdbcDataAdapter(DBCommand)
            Dim DTTemp As New DataTable
            DbDati.Fill(DTTemp)
            Dim ir As IEnumerator = DTTemp.Rows.GetEnumerator
            Dim Risultato As New HashSet(Of String)
            While ir.MoveNext
                ' Trimmed index codes go into a set, so an index linked to the account more than
                ' once appears once.
                Risultato.Add((ir.Current("CODICEINDICE") & "").trim)
            End While
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera un dizionario di contiindice per la lista degli indici passati
    ''' </summary>
    Public Function RecuperaHashContiIndici(ByVal Indici As String) As Dictionary(Of Integer, HashSet(Of String))
        ' Connection is created outside Try so Finally can close it if an exception leaves it
        ' open.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Risultato As Dictionary(Of Integer, HashSet(Of String)) = RecuperaHashContiIndici(DBData, Nothing, Indici)
            ' A Nothing result from the worker means an error, so it is rethrown here to be logged
            ' and returned as Nothing.
            If Risultato Is Nothing Then
                Throw New Exception("er_RecuperaDizionarioContiIndice")
            End If
            '-- Chiudo connessione
            DBData.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Recupera un dizionario di contiindice per la lista degli indici passati
    ''' </summary>
    Public Function RecuperaHashContiIndici(ByRef DBData As OdbcConnection, ByVal Indici As String) As Dictionary(Of Integer, HashSet(Of String))
        Try
            ' Forwards with a Nothing transaction.
            Return RecuperaHashContiIndici(DBData, Nothing, Indici)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Recupera un dizionario di contiindice per la lista degli indici passati
    ''' </summary>
    Public Function RecuperaHashContiIndici(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Indici As String) As Dictionary(Of Integer, HashSet(Of String))
        Try
            ' Only CODICEINDICE and CODICECONTO are read from the rows.
            Dim SQLString As String = "SELECT * FROM dt_conti_indici "
            SQLString += " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"
            ' Indici is expanded into quoted IN values as EscludiConti is, so "1,2" becomes IN
            ' ('1','2').
            SQLString += " AND CODICEINDICE IN ('" & Utility.ValidateString(Indici, MatchType.NoApici).Replace(",", "','") & "')"
            Dim DBCommand As New OdbcCommand(SQLString, DBData, DBDataTran)
            Dim DbDati As New OdbcDataAdapter(DBCommand)
            Dim DTTemp As New DataTable
            DbDati.Fill(DTTemp)
            Dim ir As IEnumerator = DTTemp.Rows.GetEnumerator
            ' Rows are grouped by index code, converted to Integer for the key.
            Dim Risultato As New Dictionary(Of Integer, HashSet(Of String))
            While ir.MoveNext
                ' CODICEINDICE is converted late-bound to Integer here. A non-numeric code makes
                ' the conversion throw, and the whole call then returns Nothing.
                If Not Risultato.ContainsKey(ir.Current("CODICEINDICE")) Then
                    Risultato.Add(ir.Current("CODICEINDICE"), New HashSet(Of String))
                End If
                ' For example, rows (1,"C01"), (1,"C02") and (2,"C01") give {1: {C01, C02}, 2:
                ' {C01}}.
                Risultato(ir.Current("CODICEINDICE")).Add((ir.Current("CODICECONTO") & "").trim)
            End While
            ' An index listed in Indici with no matching rows has no key in the dictionary, so
            ' callers need ContainsKey rather than expecting an empty set.
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
