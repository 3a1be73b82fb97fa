' Queries a link table whose rows pair a FIGLIO code and type with a PADRE code and type, and
' walks or rebuilds those links. RecuperaLegameCodice and the connection overload of
' ListaCodiciEsistenti build the same parameterised SELECT from a set of codes, a match mode and a
' side, then filter the rows again in memory. The first returns the code on the opposite side of
' each matching row, and the second returns the matching code itself. The string overload of
' ListaCodiciEsistenti wraps the connection overload in its own open and close,
' RecuperaLegamiCompleta expands links recursively through RecuperaLegame into one shared list,
' and RicalcolaLegamiCicloAtt_OffVen deletes and reinserts offer-to-offer links inside a single
' transaction. Every public method logs failures through Utility.LogRecord and returns Nothing or
' False instead of throwing.
Imports System.Data.Odbc

Partial Public Class FunzioniLegami

    ''' <summary>
    ''' Returns the codes linked to the given ones. For each row whose FIGLIO matches, its PADRE is
    ''' added, and for each row whose PADRE matches, its FIGLIO is added. DBdataTran may be Nothing,
    ''' and then the command runs outside any transaction. Duplicates are kept unless DistinctValues
    ''' is True. On any failure, including an unrecognised Filtro, the error is logged and Nothing
    ''' is returned, so callers must test for Nothing as well as for an empty collection.
    ''' </summary>
    Public Function RecuperaLegameCodice(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Tabella As String, ByVal Codice As Specialized.StringCollection, ByVal Tipo As String, ByVal Relazione As FunzioniLegami.TipiLegami, ByVal Filtro As FiltroLegame, Optional TipoRestituito As String = "", Optional DistinctValues As Boolean = False) As System.Collections.Specialized.StringCollection

        Try

            ' Each guard throws into the Catch below, so a bad argument reaches the caller as a
            ' logged error and a Nothing result, not as an exception.
            If DBdata Is Nothing OrElse Not DBdata.State = ConnectionState.Open Then Throw New Exception("Parameter [DBdata] cannot be nothing or closed!")
            If Tabella Is Nothing OrElse Tabella.Trim = "" Then Throw New Exception("Parameter [TABELLA] cannot be nothing or empty!")
            If Codice Is Nothing OrElse Codice.Count <= 0 Then Throw New Exception("Parameter [CODICE] cannot be nothing or empty!")
            If Tipo Is Nothing OrElse Tipo.Trim = "" Then Throw New Exception("Parameter [TIPO] cannot be nothing or empty!")

            ' clausola collects the FIGLIO tests and clausola2 the PADRE tests. Each Codice entry
            ' adds one placeholder to each clause and one value to the matching parameter list, so
            ' placeholders and values stay in the same order.
            Dim Legami As New Specialized.StringCollection
            Dim clausola As String = "("
            Dim clausola2 As String = "("
            Dim ParametriClausola As New List(Of String)
            Dim ParametriClausola2 As New List(Of String)

            ' Only the bound pattern differs between the LIKE modes. With Codice = {"AB"},
            ' Contiente binds "%AB%", FinisceCon binds "%AB" and IniziaCon binds "AB%". Characters
            ' such as % or _ inside a code are passed through as they are, so they act as LIKE
            ' wildcards.
            If Filtro = FiltroLegame.Contiente Then
                For Each clausola_a_parte As String In Codice
                    clausola &= "FIGLIO LIKE ? OR "
                    clausola2 &= "PADRE LIKE ? OR "
                    ParametriClausola.Add("%" & clausola_a_parte & "%")
                    ParametriClausola2.Add("%" & clausola_a_parte & "%")
                Next
            ElseIf Filtro = FiltroLegame.FinisceCon Then
                For Each clausola_a_parte As String In Codice
                    clausola &= "FIGLIO LIKE ? OR "
                    clausola2 &= "PADRE LIKE ? OR "
                    ParametriClausola.Add("%" & clausola_a_parte)
                    ParametriClausola2.Add("%" & clausola_a_parte)
                Next
            ElseIf Filtro = FiltroLegame.IniziaCon Then
                For Each clausola_a_parte As String In Codice
                    clausola &= "FIGLIO LIKE ? OR "
                    clausola2 &= "PADRE LIKE ? OR "
                    ParametriClausola.Add(clausola_a_parte & "%")
                    ParametriClausola2.Add(clausola_a_parte & "%")
                Next
            ElseIf Filtro = FiltroLegame.Uguaglianza Then
                For Each clausola_a_parte As String In Codice
                    clausola &= "FIGLIO = ? OR "
                    clausola2 &= "PADRE = ? OR "
                    ParametriClausola.Add(clausola_a_parte)
                    ParametriClausola2.Add(clausola_a_parte)
                Next
            End If
            ' Each loop leaves a trailing "OR ", which is cut here before the bracket is closed.
            ' For two codes with Uguaglianza, "(FIGLIO = ? OR FIGLIO = ? OR " becomes "(FIGLIO = ?
            ' OR FIGLIO = ? )". If Filtro matched none of the four modes, the clause is just "("
            ' and Remove gets a negative start index, which throws and ends in the Catch.
            clausola = clausola.Remove(clausola.Length - 3, 3) & ")"
            clausola2 = clausola2.Remove(clausola2.Length - 3, 3) & ")"

            Dim Parametri As New List(Of String)
            ' Tabella is concatenated into the SQL text as it is, because a table name cannot be a
            ' parameter. STATO must be an empty string, and DITTA is bound to Login.Azienda as the
            ' first positional parameter.
            Dim cmdstring As String = "SELECT * FROM " & Tabella & " WHERE STATO = '' AND DITTA = ?"
            Parametri.Add(Login.Azienda)
            cmdstring &= " AND ("
            ' ODBC binds "?" placeholders by position, so Parametri is filled in exactly the order
            ' the placeholders are appended. That order is Login.Azienda, the FIGLIO values, Tipo
            ' and the returned types, followed by the PADRE values, Tipo and the returned types
            ' again.
            If Relazione = TipiLegami.Figlio Or Relazione = TipiLegami.Entrambi Then
                cmdstring &= " (" & clausola & " AND TIPOFIGLIO = ? "
                Parametri.AddRange(ParametriClausola)
                Parametri.Add(Tipo)
                If TipoRestituito.Trim <> "" Then
                    ' TipoRestituito is a comma-separated list that restricts the type on the
                    ' other side, and each piece gets its own placeholder. With "A,B" the text
                    ' becomes "AND TIPOPADRE IN (? , ?))", where the extra bracket closes the
                    ' FIGLIO group. Pieces are not trimmed, so "A, B" binds " B" with its leading
                    ' space.
                    Dim TipiRestituiti As String() = TipoRestituito.Split(","c)
                    cmdstring &= "AND TIPOPADRE IN (" & String.Join(" , ", Enumerable.Repeat("?", TipiRestituiti.Length)) & "))"
                    Parametri.AddRange(TipiRestituiti)
                Else
                    cmdstring &= ")"
                End If
            End If
            ' With Entrambi both groups are joined by OR, giving "( (FIGLIO tests AND TIPOFIGLIO =
            ' ?) OR (PADRE tests AND TIPOPADRE = ?) )". With only one side, the outer brackets
            ' hold a single group.
            If Relazione = TipiLegami.Entrambi Then cmdstring &= " OR"
            If Relazione = TipiLegami.Padre Or Relazione = TipiLegami.Entrambi Then
                cmdstring &= " (" & clausola2 & " AND TIPOPADRE = ? "
                Parametri.AddRange(ParametriClausola2)
                Parametri.Add(Tipo)
                If TipoRestituito.Trim <> "" Then
                    Dim TipiRestituiti As String() = TipoRestituito.Split(","c)
                    cmdstring &= "AND TIPOFIGLIO IN (" & String.Join(" , ", Enumerable.Repeat("?", TipiRestituiti.Length)) & "))"
                    Parametri.AddRange(TipiRestituiti)
                Else
                    cmdstring &= ")"
                End If
            End If
            cmdstring &= ")"

            Dim CmdSql As OdbcCommand = Nothing
            ' When a transaction is given, the command is attached to it so the read runs inside
            ' that transaction.
            If DBdataTran Is Nothing Then
                CmdSql = New OdbcCommand(cmdstring, DBdata)
            Else
                CmdSql = New OdbcCommand(cmdstring, DBdata, DBdataTran)
            End If
            For Each Parametro As String In Parametri
                ' A Nothing entry is bound as an empty string. This covers a null Login.Azienda or
                ' a Nothing element of Codice.
                CmdSql.Parameters.AddWithValue("?", If(Parametro, ""))
            Next

            ' The rows are tested again in memory, with the check chosen by Filtro, to decide
            ' which side of each row matched. The test looks only at the code, not at TIPOFIGLIO
            ' or TIPOPADRE.
            Using DtrCodici As OdbcDataReader = CmdSql.ExecuteReader()
            While DtrCodici.Read
                Select Case Filtro
                    Case FiltroLegame.Uguaglianza

                        ' Because of the ElseIf, a row whose FIGLIO and PADRE both match yields
                        ' only its PADRE. With Entrambi the FIGLIO side is always tried first,
                        ' whichever SQL group the row actually satisfied. Uguaglianza uses
                        ' Codice.Contains, which compares exactly and case-sensitively, so rows
                        ' the SQL returned with a code in a different case are not added.
                        If (Relazione = TipiLegami.Figlio OrElse Relazione = TipiLegami.Entrambi) AndAlso Codice.Contains(DtrCodici("FIGLIO")) Then
                            ' With DistinctValues, each candidate is searched linearly in Legami
                            ' before it is added, so the cost grows with the square of the result
                            ' size. Without DistinctValues, every matching row adds one entry.
                            If DistinctValues AndAlso Not Legami.Contains(DtrCodici("PADRE")) Then
                                Legami.Add(DtrCodici("PADRE"))
                            ElseIf Not DistinctValues Then
                                Legami.Add(DtrCodici("PADRE"))
                            End If
                        ElseIf (Relazione = TipiLegami.Padre OrElse Relazione = TipiLegami.Entrambi) AndAlso Codice.Contains(DtrCodici("PADRE")) Then
                            If DistinctValues AndAlso Not Legami.Contains(DtrCodici("FIGLIO")) Then
                                Legami.Add(DtrCodici("FIGLIO"))
                            ElseIf Not DistinctValues Then
                                Legami.Add(DtrCodici("FIGLIO"))
                            End If
                        End If

                    ' IniziaCon and FinisceCon pass the column value and the whole of Codice to
                    ' the Utility helpers. The branch order and DistinctValues handling are the
                    ' same as for Uguaglianza.
                    Case FiltroLegame.IniziaCon

                        If (Relazione = TipiLegami.Figlio OrElse Relazione = TipiLegami.Entrambi) AndAlso Utility.StringStartWithFromStringCollection(DtrCodici("FIGLIO"), Codice) Then
                            If DistinctValues AndAlso Not Legami.Contains(DtrCodici("PADRE")) Then
                                Legami.Add(DtrCodici("PADRE"))
                            ElseIf Not DistinctValues Then
                                Legami.Add(DtrCodici("PADRE"))
                            End If
                        ElseIf (Relazione = TipiLegami.Padre OrElse Relazione = TipiLegami.Entrambi) AndAlso Utility.StringStartWithFromStringCollection(DtrCodici("PADRE"), Codice) Then
                            If DistinctValues AndAlso Not Legami.Contains(DtrCodici("FIGLIO")) Then
                                Legami.Add(DtrCodici("FIGLIO"))
                            ElseIf Not DistinctValues Then
                                Legami.Add(DtrCodici("FIGLIO"))
                            End If
                        End If

                    Case FiltroLegame.FinisceCon

                        If (Relazione = TipiLegami.Figlio OrElse Relazione = TipiLegami.Entrambi) AndAlso Utility.StringEndWithFromStringCollection(DtrCodici("FIGLIO"), Codice) Then
                            If DistinctValues AndAlso Not Legami.Contains(DtrCodici("PADRE")) Then
                                Legami.Add(DtrCodici("PADRE"))
                            ElseIf Not DistinctValues Then
                                Legami.Add(DtrCodici("PADRE"))
                            End If
                        ElseIf (Relazione = TipiLegami.Padre OrElse Relazione = TipiLegami.Entrambi) AndAlso Utility.StringEndWithFromStringCollection(DtrCodici("PADRE"), Codice) Then
                            If DistinctValues AndAlso Not Legami.Contains(DtrCodici("FIGLIO")) Then
                                Legami.Add(DtrCodici("FIGLIO"))
                            ElseIf Not DistinctValues Then
                                Legami.Add(DtrCodici("FIGLIO"))
                            End If
                        End If

                    Case FiltroLegame.Contiente

                        ' For Contiente, a row counts as matched when the Utility helper returns
                        ' zero or more.
                        If (Relazione = TipiLegami.Figlio OrElse Relazione = TipiLegami.Entrambi) AndAlso Utility.StringIndexOfFromStringCollection(DtrCodici("FIGLIO"), Codice) >= 0 Then
                            If DistinctValues AndAlso Not Legami.Contains(DtrCodici("PADRE")) Then
                                Legami.Add(DtrCodici("PADRE"))
                            ElseIf Not DistinctValues Then
                                Legami.Add(DtrCodici("PADRE"))
                            End If
                        ElseIf (Relazione = TipiLegami.Padre OrElse Relazione = TipiLegami.Entrambi) AndAlso Utility.StringIndexOfFromStringCollection(DtrCodici("PADRE"), Codice) >= 0 Then
                            If DistinctValues AndAlso Not Legami.Contains(DtrCodici("FIGLIO")) Then
                                Legami.Add(DtrCodici("FIGLIO"))
                            ElseIf Not DistinctValues Then
                                Legami.Add(DtrCodici("FIGLIO"))
                            End If
                        End If

                End Select
            End While
            End Using

            ' An empty collection means the query ran and nothing matched, while Nothing means it
            ' failed.
            Return Legami

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Dato un insieme di codici, restituisce l'insieme dei codici che hanno un legame con il codice 
    ''' indicato dove attraverso il parametro Relazione si indica se devono guardare nella
    ''' relazione padre, nella relazione figlio oppure in entrambe.
    ''' Gli elementi in Codice vengono considerati come la totalità di codici con i quali trovare
    ''' le corrispondenze.
    ''' </summary>
    ''' <param name="DistinctValues">Indica se devono essere esclusi i codici duplicati</param>
    Public Function ListaCodiciEsistenti(ByVal DBConnString As String, ByVal Tabella As String, ByVal Codice As Specialized.StringCollection, ByVal Tipo As String, ByVal Relazione As FunzioniLegami.TipiLegami, ByVal Filtro As FiltroLegame, Optional TipoRestituito As String = "", Optional DistinctValues As Boolean = True) As System.Collections.Specialized.StringCollection

        ' The connection is created before the Try so that the Finally can always reach it, even
        ' when validation or Open fails.
        Dim DBdata As New OdbcConnection

        Try

            ' Tabella, Codice and Tipo are checked here as well as in the overload, so bad input
            ' fails before any connection is opened.
            If DBConnString Is Nothing OrElse DBConnString.Trim = "" Then Throw New Exception("Parameter [DATABASE] cannot be nothing or empty!")
            If Tabella Is Nothing OrElse Tabella.Trim = "" Then Throw New Exception("Parameter [TABELLA] cannot be nothing or empty!")
            If Codice Is Nothing OrElse Codice.Count <= 0 Then Throw New Exception("Parameter [CODICE] cannot be nothing or empty!")
            If Tipo Is Nothing OrElse Tipo.Trim = "" Then Throw New Exception("Parameter [TIPO] cannot be nothing or empty!")

            Dim Legami As New Specialized.StringCollection

            DBdata.ConnectionString = DBConnString
            DBdata.Open()

            ' A Nothing result from the connection overload is passed straight through, and the
            ' connection is closed either way.
            Dim EsitoFunzione As Specialized.StringCollection = ListaCodiciEsistenti(DBdata, Tabella, Codice, Tipo, Relazione, Filtro, TipoRestituito, DistinctValues)

            DBdata.Close()

            Return EsitoFunzione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' This covers the paths where Open or the overload threw after the connection changed
            ' state. An already closed connection is left alone.
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function
    ''' <summary>
    ''' Dato un insieme di codici, restituisce l'insieme dei codici che hanno un legame con il codice 
    ''' indicato dove attraverso il parametro Relazione si indica se devono guardare nella
    ''' relazione padre, nella relazione figlio oppure in entrambe.
    ''' Gli elementi in Codice vengono considerati come la totalità di codici con i quali trovare
    ''' le corrispondenze.
    ''' </summary>
    ''' <param name="DistinctValues">Indica se devono essere esclusi i codici duplicati</param>
    Public Function ListaCodiciEsistenti(ByRef DBdata As OdbcConnection, ByVal Tabella As String, ByVal Codice As Specialized.StringCollection, ByVal Tipo As String, ByVal Relazione As FunzioniLegami.TipiLegami, ByVal Filtro As FiltroLegame, Optional TipoRestituito As String = "", Optional DistinctValues As Boolean = True) As System.Collections.Specialized.StringCollection

        ' Builds the same query as RecuperaLegameCodice, but with no transaction and with
        ' DistinctValues defaulting to True. The only other difference is what each matching row
        ' contributes to the result.
        Try

            ' DBdata is not checked here. A closed or Nothing connection fails at ExecuteReader
            ' and comes back as a logged Nothing.
            If Tabella Is Nothing OrElse Tabella.Trim = "" Then Throw New Exception("Parameter [TABELLA] cannot be nothing or empty!")
            If Codice Is Nothing OrElse Codice.Count <= 0 Then Throw New Exception("Parameter [CODICE] cannot be nothing or empty!")
            If Tipo Is Nothing OrElse Tipo.Trim = "" Then Throw New Exception("Parameter [TIPO] cannot be nothing or empty!")

            Dim Legami As New Specialized.StringCollection
            Dim clausola As String = "("
            Dim clausola2 As String = "("
            Dim ParametriClausola As New List(Of String)
            Dim ParametriClausola2 As New List(Of String)

            If Filtro = FiltroLegame.Contiente Then
                For Each clausola_a_parte As String In Codice
                    clausola &= "FIGLIO LIKE ? OR "
                    clausola2 &= "PADRE LIKE ? OR "
                    ParametriClausola.Add("%" & clausola_a_parte & "%")
                    ParametriClausola2.Add("%" & clausola_a_parte & "%")
                Next
            ElseIf Filtro = FiltroLegame.FinisceCon Then
                For Each clausola_a_parte As String In Codice
                    clausola &= "FIGLIO LIKE ? OR "
                    clausola2 &= "PADRE LIKE ? OR "
                    ParametriClausola.Add("%" & clausola_a_parte)
                    ParametriClausola2.Add("%" & clausola_a_parte)
                Next
            ElseIf Filtro = FiltroLegame.IniziaCon Then
                For Each clausola_a_parte As String In Codice
                    clausola &= "FIGLIO LIKE ? OR "
                    clausola2 &= "PADRE LIKE ? OR "
                    ParametriClausola.Add(clausola_a_parte & "%")
                    ParametriClausola2.Add(clausola_a_parte & "%")
                Next
            ElseIf Filtro = FiltroLegame.Uguaglianza Then
                For Each clausola_a_parte As String In Codice
                    clausola &= "FIGLIO = ? OR "
                    clausola2 &= "PADRE = ? OR "
                    ParametriClausola.Add(clausola_a_parte)
                    ParametriClausola2.Add(clausola_a_parte)
                Next
            End If

            ' This is the same trailing "OR " trim as in RecuperaLegameCodice, so an unknown
            ' Filtro throws here too.
            clausola = clausola.Remove(clausola.Length - 3, 3) & ")"
            clausola2 = clausola2.Remove(clausola2.Length - 3, 3) & ")"

            Dim Parametri As New List(Of String)
            Dim cmdstring As String = "SELECT * FROM " & Tabella & " WHERE STATO = '' AND DITTA = ? AND ("
            Parametri.Add(Login.Azienda)
            If Relazione = TipiLegami.Figlio Or Relazione = TipiLegami.Entrambi Then
                cmdstring &= " (" & clausola & " AND TIPOFIGLIO = ? "
                Parametri.AddRange(ParametriClausola)
                Parametri.Add(Tipo)
                If TipoRestituito.Trim <> "" Then
                    Dim TipiRestituiti As String() = TipoRestituito.Split(","c)
                    cmdstring &= "AND TIPOPADRE IN (" & String.Join(" , ", Enumerable.Repeat("?", TipiRestituiti.Length)) & "))"
                    Parametri.AddRange(TipiRestituiti)
                Else
                    cmdstring &= ")"
                End If
            End If
            If Relazione = TipiLegami.Entrambi Then cmdstring &= " OR"
            If Relazione = TipiLegami.Padre Or Relazione = TipiLegami.Entrambi Then
                cmdstring &= " (" & clausola2 & " AND TIPOPADRE = ? "
                Parametri.AddRange(ParametriClausola2)
                Parametri.Add(Tipo)
                If TipoRestituito.Trim <> "" Then
                    Dim TipiRestituiti As String() = TipoRestituito.Split(","c)
                    cmdstring &= "AND TIPOFIGLIO IN (" & String.Join(" , ", Enumerable.Repeat("?", TipiRestituiti.Length)) & "))"
                    Parametri.AddRange(TipiRestituiti)
                Else
                    cmdstring &= ")"
                End If
            End If
            cmdstring &= ")"

            ' Unlike RecuperaLegameCodice, this command is never attached to a transaction.
            Dim CmdSql As New OdbcCommand(cmdstring, DBdata)
            For Each Parametro As String In Parametri
                CmdSql.Parameters.AddWithValue("?", If(Parametro, ""))
            Next
            Using DtrCodici As OdbcDataReader = CmdSql.ExecuteReader()
            While DtrCodici.Read

                Select Case Filtro
                    Case FiltroLegame.Uguaglianza

                        ' Here the matched side itself is returned: a row whose FIGLIO is in
                        ' Codice adds that FIGLIO. The result therefore lists which requested
                        ' codes, or for the LIKE modes which codes matching them, occur in the
                        ' table with type Tipo on that side. With Codice = {"X","Y"} and only X
                        ' present as a FIGLIO, the result is {"X"}.
                        If (Relazione = TipiLegami.Figlio OrElse Relazione = TipiLegami.Entrambi) AndAlso Codice.Contains(DtrCodici("FIGLIO")) Then
                            If DistinctValues AndAlso Not Legami.Contains(DtrCodici("FIGLIO")) Then
                                Legami.Add(DtrCodici("FIGLIO"))
                            ElseIf Not DistinctValues Then
                                Legami.Add(DtrCodici("FIGLIO"))
                            End If
                        ElseIf (Relazione = TipiLegami.Padre OrElse Relazione = TipiLegami.Entrambi) AndAlso Codice.Contains(DtrCodici("PADRE")) Then
                            If DistinctValues AndAlso Not Legami.Contains(DtrCodici("PADRE")) Then
                                Legami.Add(DtrCodici("PADRE"))
                            ElseIf Not DistinctValues Then
                                Legami.Add(DtrCodici("PADRE"))
                            End If
                        End If

                    Case FiltroLegame.IniziaCon

                        If (Relazione = TipiLegami.Figlio OrElse Relazione = TipiLegami.Entrambi) AndAlso Utility.StringStartWithFromStringCollection(DtrCodici("FIGLIO"), Codice) Then
                            If DistinctValues AndAlso Not Legami.Contains(DtrCodici("FIGLIO")) Then
                                Legami.Add(DtrCodici("FIGLIO"))
                            ElseIf Not DistinctValues Then
                                Legami.Add(DtrCodici("FIGLIO"))
                            End If
                        ElseIf (Relazione = TipiLegami.Padre OrElse Relazione = TipiLegami.Entrambi) AndAlso Utility.StringStartWithFromStringCollection(DtrCodici("PADRE"), Codice) Then
                            If DistinctValues AndAlso Not Legami.Contains(DtrCodici("PADRE")) Then
                                Legami.Add(DtrCodici("PADRE"))
                            ElseIf Not DistinctValues Then
                                Legami.Add(DtrCodici("PADRE"))
                            End If
                        End If

                    Case FiltroLegame.FinisceCon

                        If (Relazione = TipiLegami.Figlio OrElse Relazione = TipiLegami.Entrambi) AndAlso Utility.StringEndWithFromStringCollection(DtrCodici("FIGLIO"), Codice) Then
                            If DistinctValues AndAlso Not Legami.Contains(DtrCodici("FIGLIO")) Then
                                Legami.Add(DtrCodici("FIGLIO"))
                            ElseIf Not DistinctValues Then
                                Legami.Add(DtrCodici("FIGLIO"))
                            End If
                        ElseIf (Relazione = TipiLegami.Padre OrElse Relazione = TipiLegami.Entrambi) AndAlso Utility.StringEndWithFromStringCollection(DtrCodici("PADRE"), Codice) Then
                            If DistinctValues AndAlso Not Legami.Contains(DtrCodici("PADRE")) Then
                                Legami.Add(DtrCodici("PADRE"))
                            ElseIf Not DistinctValues Then
                                Legami.Add(DtrCodici("PADRE"))
                            End If
                        End If

                    Case FiltroLegame.Contiente

                        If (Relazione = TipiLegami.Figlio OrElse Relazione = TipiLegami.Entrambi) AndAlso Utility.StringIndexOfFromStringCollection(DtrCodici("FIGLIO"), Codice) >= 0 Then
                            If DistinctValues AndAlso Not Legami.Contains(DtrCodici("FIGLIO")) Then
                                Legami.Add(DtrCodici("FIGLIO"))
                            ElseIf Not DistinctValues Then
                                Legami.Add(DtrCodici("FIGLIO"))
                            End If
                        ElseIf (Relazione = TipiLegami.Padre OrElse Relazione = TipiLegami.Entrambi) AndAlso Utility.StringIndexOfFromStringCollection(DtrCodici("PADRE"), Codice) >= 0 Then
                            If DistinctValues AndAlso Not Legami.Contains(DtrCodici("PADRE")) Then
                                Legami.Add(DtrCodici("PADRE"))
                            ElseIf Not DistinctValues Then
                                Legami.Add(DtrCodici("PADRE"))
                            End If
                        End If

                End Select
            End While
            End Using

            Return Legami

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Restituisce una lista di legami ricorsivi in cascata
    ''' </summary>
    Public Function RecuperaLegamiCompleta(ByRef DBdata As OdbcConnection, ByVal Tabella As String, ByVal Codice As String, ByVal Tipo As String, ByVal Relazione As FunzioniLegami.TipiLegami, ByVal Filtro As FiltroLegame, ByVal CodOri As String, ByVal TipoOri As String, Optional TipoRestituito As String = "", Optional IncludiDocOri As Boolean = True, Optional ByRef ListaLegamiCompleta As ArrayList = Nothing) As ArrayList
        Try
            ' Delegates with no transaction. The inner overload catches and logs its own errors,
            ' so this Catch only sees errors raised outside that call.
            Return RecuperaLegamiCompleta(DBdata, Nothing, Tabella, Codice, Tipo, Relazione, Filtro, CodOri, TipoOri, TipoRestituito, IncludiDocOri, ListaLegamiCompleta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Restituisce una lista di legami ricorsivi in cascata
    ''' </summary>
    Public Function RecuperaLegamiCompleta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Tabella As String, ByVal Codice As String, ByVal Tipo As String, ByVal Relazione As FunzioniLegami.TipiLegami, ByVal Filtro As FiltroLegame, ByVal CodOri As String, ByVal TipoOri As String, Optional TipoRestituito As String = "", Optional IncludiDocOri As Boolean = True, Optional ByRef ListaLegamiCompleta As ArrayList = Nothing) As ArrayList
        Try

            ' The first call creates the accumulator. Because the parameter is ByRef, a caller
            ' that passes its own variable gets the filled list back in it, as well as in the
            ' return value.
            If ListaLegamiCompleta Is Nothing Then
                ListaLegamiCompleta = New ArrayList
            End If

            ' This fetches one level of links for Codice and Tipo. If RecuperaLegame returns
            ' Nothing, the For Each throws, and this level logs the error and returns Nothing.
            Dim ListaLegamiApp As ArrayList = RecuperaLegame(DBdata, DBdataTran, Tabella, Codice, Tipo, Relazione, Filtro, TipoRestituito)

            For Each LegamehoTrovato As Legame In ListaLegamiApp

                ' When IncludiDocOri is False, the starting document is neither added nor expanded
                ' each time it reappears in a chain. For example, with links A-B and B-A and a
                ' start at A, IncludiDocOri True gives [B, A]; the walk stops when A's expansion
                ' finds B already present. With False, the result is [B].
                If Not IncludiDocOri AndAlso LegamehoTrovato.Codice = CodOri AndAlso LegamehoTrovato.Tipo = TipoOri Then
                    ' Non includo il doc originario (se espressamente richiesto)
                Else
                    If Not ListaLegamiCompleta.Contains(LegamehoTrovato) Then
                        ListaLegamiCompleta.Add(LegamehoTrovato)
                        ' The accumulator is passed ByRef through every level of recursion. Links
                        ' already in it are not expanded again, and this check is what ends the
                        ' walk on cyclic chains, so it depends on how Legame compares for
                        ' equality. A nested failure is logged and returns Nothing at that level,
                        ' and this level then returns Nothing as well.
                        If RecuperaLegamiCompleta(DBdata, DBdataTran, Tabella, LegamehoTrovato.Codice, LegamehoTrovato.Tipo, Relazione, Filtro, CodOri, TipoOri, TipoRestituito, IncludiDocOri, ListaLegamiCompleta) Is Nothing Then Return Nothing
                    End If
                End If

            Next

            ' Links come out depth-first: each link is followed by everything reached through it
            ' before its next sibling.
            Return ListaLegamiCompleta

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Ricalcola tutta la catena dei legami di tipo Ciclo_attivo e Off_ven
    ''' </summary>
    Public Function RicalcolaLegamiCicloAtt_OffVen(ByRef DBData As OdbcConnection, ByVal ChiaveOfferta As Integer) As Boolean

        ' Declared outside the Try so that the Catch can roll back any transaction that was
        ' started.
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            Dim fnOffVen As FunzioniOfferteVendita = New FunzioniOfferteVendita(Login)
            Dim ElencoChiaviRevisioni As List(Of Integer) = Nothing

            ' Inizializzo transazione
            DBDataTran = DBData.BeginTransaction

            ' Cancello intera catena legami di tipo Ciclo_attivo e Off_ven
            Dim EsitoF As Integer = EliminaLegame(DBData, DBDataTran, "dt_legami", ChiaveOfferta, "OFFERTAVENDITA", FunzioniLegami.TipiLegami.Padre, "", "", FunzioniLegami.FiltroLegame.Uguaglianza, False)
            ' A negative result from EliminaLegame counts as failure. The thrown message carries
            ' the offer key, and the throw leads to the rollback below.
            If EsitoF < 0 Then
                Throw New Exception("er_EliminaLegame_OffertaPadre_" & ChiaveOfferta)
            End If

            ' Recupero l'elenco delle chiavi di tutte le revisioni dell'offerta passata
            ElencoChiaviRevisioni = fnOffVen.RecuperaChiaviRevisioniOfferta(DBData, DBDataTran, ChiaveOfferta)
            ' Only Nothing from RecuperaChiaviRevisioniOfferta is treated as failure. An empty
            ' list carries on and ends up with only same-project offers.
            If ElencoChiaviRevisioni Is Nothing Then
                Throw New Exception("er_RecuperaChiaviRevisioniOfferta_" & ChiaveOfferta)
            End If

            ' Controllo che non ci sia altra offerta con stessa numero progetto al di fuori dell'elenco delle revisioni
            Dim Sql As String = "SELECT CHIAVE FROM dt_offven_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND NUMEROPROGETTO <> '' AND NUMEROPROGETTO = (SELECT NUMEROPROGETTO FROM dt_offven_head WHERE CHIAVE = " & ChiaveOfferta & ") ORDER BY CHIAVE"
            Dim CmdOffVen As New OdbcCommand(Sql, DBData, DBDataTran)
            CmdOffVen.Parameters.AddWithValue("?", If(Login.Azienda, ""))
            Dim dadOffVen As New OdbcDataAdapter(CmdOffVen)
            Dim dtOffven As New DataTable
            dadOffVen.Fill(dtOffven)

            For Each myr As DataRow In dtOffven.Rows
                ' CHIAVE comes back as an Object and is converted for the Integer list. Keys
                ' already in the revision list are skipped, so each new same-project key is added
                ' once.
                If Not ElencoChiaviRevisioni.Contains(myr("CHIAVE")) Then
                    ElencoChiaviRevisioni.Add(myr("CHIAVE"))
                End If
            Next

            ' Rimuovo la chiave iniziale dall'elenco in quanto ho già cancellato quella catena sopra
            If ElencoChiaviRevisioni.Contains(ChiaveOfferta) Then
                ' Removing the starting key keeps the offer from being linked to itself. Remove
                ' drops only the first occurrence.
                ElencoChiaviRevisioni.Remove(ChiaveOfferta)
            End If

            ' Per ogni revisione ricalcolo tutta la catena di legami
            For Each ChiaveRevisioneOfferta As Integer In ElencoChiaviRevisioni

                ' Each remaining key is linked as a child of ChiaveOfferta, with both sides typed
                ' OFFERTAVENDITA. With revisions {10, 11}, offer 15 sharing the project and
                ' ChiaveOfferta = 10, the inserted links are 10-11 and 10-15. The first failed
                ' insert throws, so a partial set of links is never committed.
                If Not InserisciLegame(DBData, DBDataTran, "dt_legami", ChiaveOfferta, ChiaveRevisioneOfferta, "OFFERTAVENDITA", "OFFERTAVENDITA", False) Then
                    Throw New Exception("er_InserisciLegame OFFERTAVENDITA:" & ChiaveOfferta & " OFFERTAVENDITA:" & ChiaveRevisioneOfferta)
                End If

            Next

            ' Commit transazione
            DBDataTran.Commit()

            ' Returns True only after Commit has succeeded. The connection stays open and remains
            ' the caller's to close.
            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            If DBDataTran IsNot Nothing Then
                ' Rollback undoes the deletion and any inserts made before the failure. If
                ' BeginTransaction itself threw, DBDataTran is still Nothing and there is nothing
                ' to undo.
                DBDataTran.Rollback()
            End If

            Return False

        End Try


    End Function


End Class
