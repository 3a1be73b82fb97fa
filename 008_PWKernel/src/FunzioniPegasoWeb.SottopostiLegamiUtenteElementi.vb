Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.Extensions

Partial Public Class FunzioniPegasoWeb

#Region "Variabili"
#End Region


#Region " Proprietà della scheda an_utente "

#Region " Funzioni Pubbliche "

    ''' <summary>
    ''' Opens its own connection and closes it in Finally; it returns Nothing on any error,
    ''' including a failure to connect.
    ''' </summary>
    Public Function RecuperaAlberoCompletoSottopostiDaResponsabile _
        (ByVal CodiceUtenteResponsabile As String) As ArrayList
        Dim DbSys As New Odbc.OdbcConnection

        Try

            DbSys.ConnectionString = Login.DBString
            DbSys.Open()

            RecuperaAlberoCompletoSottopostiDaResponsabile = RecuperaAlberoCompletoSottopostiDaResponsabile(DbSys, CodiceUtenteResponsabile)

            DbSys.Close()

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            RecuperaAlberoCompletoSottopostiDaResponsabile = Nothing
        Finally
            If DbSys.State <> ConnectionState.Closed Then DbSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the distinct codes of every user below the manager at any depth. The list is empty
    ''' when there are none, and the result is Nothing on any error.
    ''' </summary>
    Public Function RecuperaAlberoCompletoSottopostiDaResponsabile _
        (ByRef DBsys As OdbcConnection, _
         ByVal CodiceUtenteResponsabile As String) As ArrayList

        Try
            RecuperaAlberoCompletoSottopostiDaResponsabile = New ArrayList
            Dim StrElencoCodiciUtente As String = ""

            Dim sottoposti As ArrayList = RecuperaListaUtentiSottopostiDaResponsabile(DBsys, Nothing, CodiceUtenteResponsabile)
            ' When the manager has no direct reports this loop does not run and the result stays
            ' an empty list. Every pass fills the same string starting from
            ' CodiceUtenteResponsabile; codes already in it are skipped, and the Contains check
            ' below keeps one copy of each.
            For Each s As Object In sottoposti
                RecuperaElencoSottopostiDaResponsabile(DBsys, CodiceUtenteResponsabile, StrElencoCodiciUtente)
            Next

            If (StrElencoCodiciUtente & "").Trim <> "" Then
                ' Example: "B,D,C," becomes "B,D,C", splits into three codes and yields
                ' [B, D, C].
                StrElencoCodiciUtente = StrElencoCodiciUtente.TrimEnd(",")

                Dim sp() As String = StrElencoCodiciUtente.Split(",")
                For Each el As String In sp
                    If (el & "").Trim <> "" Then
                        ' ArrayList.Contains compares the strings by value, so a user reachable
                        ' through two paths is listed once.
                        If Not RecuperaAlberoCompletoSottopostiDaResponsabile.Contains(el) Then RecuperaAlberoCompletoSottopostiDaResponsabile.Add(el)
                    End If
                Next
            End If


        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            RecuperaAlberoCompletoSottopostiDaResponsabile = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Walks the tree depth-first and appends each subordinate code followed by a comma to
    ''' StrElencoCodiciUtente, which is passed ByRef so all levels share one string.
    ''' </summary>
    Private Sub RecuperaElencoSottopostiDaResponsabile _
        (ByRef DBsys As OdbcConnection, _
         ByVal CodiceUtenteResponsabile As String, ByRef StrElencoCodiciUtente As String)

        Try

            Dim sottoposti As ArrayList = RecuperaListaUtentiSottopostiDaResponsabile(DBsys, Nothing, CodiceUtenteResponsabile)
            For Each s As String In sottoposti
                If ("," & StrElencoCodiciUtente).Contains("," & s & ",") Then Continue For
                ' Each code is appended before its own subordinates are visited. Example: A
                ' manages B and C, and B manages D; starting from A this gives "B,D,C,".
                StrElencoCodiciUtente += s & ","
                ' Recursion ends at a user with no subordinates or one already in the string, so
                ' a loop in the hierarchy is visited once. The query leaves out a user
                ' whose RESPONSABILE equals their own CODICE, so self-reference alone does not
                ' recurse.
                RecuperaElencoSottopostiDaResponsabile(DBsys, s, StrElencoCodiciUtente)
            Next


        Catch Ex As Exception
            ' The error is logged and rethrown, so the caller returns Nothing rather than a list
            ' built from a partial tree.
            Utility.LogRecord(Ex, Login.Utente)
            Throw

        End Try
    End Sub

    ''' <summary>
    ''' Direct reports only, with no recursion. The result is Nothing on error.
    ''' </summary>
    Public Function RecuperaListaUtentiSottopostiDaResponsabile _
        (ByVal CodiceUtenteResponsabile As String) As ArrayList

        Dim DbSys As New Odbc.OdbcConnection

        Try

            DbSys.ConnectionString = Login.DBString
            DbSys.Open()

            RecuperaListaUtentiSottopostiDaResponsabile = RecuperaListaUtentiSottopostiDaResponsabile(DbSys, Nothing, CodiceUtenteResponsabile)

            DbSys.Close()

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            RecuperaListaUtentiSottopostiDaResponsabile = Nothing
        Finally
            If DbSys.State <> ConnectionState.Closed Then DbSys.Close()
        End Try
    End Function

    Public Function RecuperaListaUtentiSottopostiDaResponsabile _
        (ByRef DBsys As OdbcConnection, _
         ByVal CodiceUtenteResponsabile As String) As ArrayList

        Try

            RecuperaListaUtentiSottopostiDaResponsabile = RecuperaListaUtentiSottopostiDaResponsabile(DBsys, Nothing, CodiceUtenteResponsabile)

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            RecuperaListaUtentiSottopostiDaResponsabile = Nothing
        End Try
    End Function

    Public Function RecuperaListaUtentiSottopostiDaResponsabile _
        (ByRef DBsys As OdbcConnection, _
         ByRef DBsysTran As OdbcTransaction, _
         ByVal CodiceUtenteResponsabile As String) As ArrayList

        Dim Cmd As OdbcCommand
        Dim DtReader As IDataReader
        Dim StrSQL As String
        Dim DtAdapter As Odbc.OdbcDataAdapter
        Dim DtTable As DataTable

        Try

            RecuperaListaUtentiSottopostiDaResponsabile = New ArrayList

            ' Direct reports only: rows whose RESPONSABILE is the given code, excluding the
            ' manager's own row.
            StrSQL = "SELECT * FROM an_utenti" & _
                     " WHERE RESPONSABILE='" & Utility.ValidateString(CodiceUtenteResponsabile & "", 4) & "'" & _
                     " AND CODICE<>RESPONSABILE"

            Cmd = Nothing
            ' A Nothing transaction means the overloads that open their own connection, or that
            ' receive one without a transaction, run the command outside any transaction.
            If DBsysTran Is Nothing Then
                Cmd = New OdbcCommand(StrSQL, DBsys)
            Else
                Cmd = New OdbcCommand(StrSQL, DBsys, DBsysTran)
            End If
            DtAdapter = New OdbcDataAdapter(Cmd)
            DtTable = New DataTable
            DtAdapter.Fill(DtTable)
            ' Rows are fully loaded into the DataTable first and then read from memory, so no open
            ' reader is left on the connection for other commands.
            DtReader = DtTable.CreateDataReader

            While DtReader.Read
                ' A null CODICE is concatenated with "" and becomes an empty string instead of
                ' DBNull.
                RecuperaListaUtentiSottopostiDaResponsabile.Add(DtReader("CODICE") & "")
            End While

            DtReader.Close()

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            RecuperaListaUtentiSottopostiDaResponsabile = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Permette di recuperare l'elenco degli elementi legati ad un utente
    ''' </summary>
    ''' <param name="Ditta">Ditta su cui recuperare l'elenco</param>
    ''' <param name="CodiceUtente">Utente di cui recuperare l'elenco legami</param>
    ''' <param name="TipoElementi">Tipo di elenco che devono essere richiamati</param>
    Public Function RecuperaElementiLegatiAUtente _
        (ByVal Ditta As String, ByVal CodiceUtente As String, _
         ByVal TipoElementi As TipoEleCollegato) As ArrayList

        Dim DbSys As New Odbc.OdbcConnection

        Try

            ' Each connection-owning overload closes its connection both on success and in
            ' Finally, so a thrown exception does not leave it open.
            DbSys.ConnectionString = Login.DBString
            DbSys.Open()

            RecuperaElementiLegatiAUtente = RecuperaElementiLegatiAUtente(DbSys, Nothing, Ditta, CodiceUtente, TipoElementi)

            DbSys.Close()

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            RecuperaElementiLegatiAUtente = Nothing
        Finally
            If DbSys.State <> ConnectionState.Closed Then DbSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Permette di recuperare l'elenco degli elementi legati ad un utente
    ''' </summary>
    ''' <param name="DBsys">Connessione al database.</param>
    ''' <param name="Ditta">Ditta su cui recuperare l'elenco</param>
    ''' <param name="CodiceUtente">Utente di cui recuperare l'elenco legami</param>
    ''' <param name="TipoElementi">Tipo di elenco che devono essere richiamati</param>
    Public Function RecuperaElementiLegatiAUtente _
        (ByRef DBsys As OdbcConnection, _
         ByVal Ditta As String, ByVal CodiceUtente As String, _
         ByVal TipoElementi As TipoEleCollegato) As ArrayList

        Try

            RecuperaElementiLegatiAUtente = RecuperaElementiLegatiAUtente(DBsys, Nothing, _
                                                            Ditta, CodiceUtente, TipoElementi)

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            RecuperaElementiLegatiAUtente = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Permette di recuperare l'elenco degli elementi legati ad un utente
    ''' </summary>
    ''' <param name="DBsys">Connessione al database.</param>
    ''' <param name="DBsysTran">Transazione su database.</param>
    ''' <param name="Ditta">Ditta su cui recuperare l'elenco</param>
    ''' <param name="CodiceUtente">Utente di cui recuperare l'elenco legami</param>
    ''' <param name="TipoElementi">Tipo di elenco che devono essere richiamati</param>
    Public Function RecuperaElementiLegatiAUtente _
        (ByRef DBsys As OdbcConnection, _
         ByRef DBsysTran As OdbcTransaction, _
         ByVal Ditta As String, ByVal CodiceUtente As String, _
         ByVal TipoElementi As TipoEleCollegato) As ArrayList

        Dim Cmd As OdbcCommand
        Dim DtReader As IDataReader
        Dim StrSQL As String
        Dim DtAdapter As Odbc.OdbcDataAdapter
        Dim DtTable As DataTable

        Try

            RecuperaElementiLegatiAUtente = New ArrayList

            StrSQL = "SELECT * FROM an_utenti_leel" & _
                     " WHERE CODICEUTENTE='" & Utility.ValidateString(CodiceUtente & "", 4) & "'"

            ' The "?" placeholder and the parameter added after the command is built use the same
            ' test. ODBC binds parameters by position, not by name, so the two must stay paired or
            ' the query gets the wrong number of values.
            If (Ditta & "").Trim <> "" Then
                StrSQL = StrSQL & " AND DITTA=?"
            End If

            ' The enum is concatenated into the SQL as its numeric value.
            StrSQL = StrSQL & " AND TIPOELEMENTO = " & TipoElementi

            Cmd = Nothing
            If DBsysTran Is Nothing Then
                Cmd = New OdbcCommand(StrSQL, DBsys)
            Else
                Cmd = New OdbcCommand(StrSQL, DBsys, DBsysTran)
            End If
            ' Added only when "?" was appended above; an empty or blank Ditta means the search is
            ' not limited by company.
            If (Ditta & "").Trim <> "" Then Cmd.Parameters.AddWithValue("@DITTA", Ditta)
            DtAdapter = New OdbcDataAdapter(Cmd)
            DtTable = New DataTable
            DtAdapter.Fill(DtTable)
            DtReader = DtTable.CreateDataReader

            While DtReader.Read
                RecuperaElementiLegatiAUtente.Add(DtReader("CODICEELEMENTO") & "")
            End While

            DtReader.Close()

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            RecuperaElementiLegatiAUtente = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Permette di ricercare i legami fra utente e dipendenti.
    ''' </summary>
    ''' <param name="Ditta">Ditta su cui cercare i legami.</param>
    ''' <param name="CodiceUtente">Utente di cui cercare il legame.</param>
    ''' <returns>Stringa contenente il codice utente.</returns>
    Public Function RecuperaDipendenteLegatoAdUtente _
        (ByVal Ditta As String, ByVal CodiceUtente As String) As String

        Dim DbSys As New Odbc.OdbcConnection

        Try

            DbSys.ConnectionString = Login.DBString
            DbSys.Open()

            RecuperaDipendenteLegatoAdUtente = RecuperaDipendenteLegatoAdUtente(DbSys, Nothing, Ditta, CodiceUtente)

            DbSys.Close()

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            RecuperaDipendenteLegatoAdUtente = Nothing
        Finally
            If DbSys.State <> ConnectionState.Closed Then DbSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Permette di ricercare i legami fra utente e dipendenti.
    ''' </summary>
    ''' <param name="DBsys">Connessione al database.</param>
    ''' <param name="Ditta">Ditta su cui cercare i legami.</param>
    ''' <param name="CodiceUtente">Utente di cui cercare il legame.</param>
    ''' <returns>Stringa contenente il codice utente.</returns>
    Public Function RecuperaDipendenteLegatoAdUtente _
        (ByRef DBsys As OdbcConnection, _
         ByVal Ditta As String, ByVal CodiceUtente As String) As String

        Try

            RecuperaDipendenteLegatoAdUtente = RecuperaDipendenteLegatoAdUtente(DBsys, Nothing, Ditta, CodiceUtente)

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            RecuperaDipendenteLegatoAdUtente = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Permette di ricercare i legami fra utente e dipendenti.
    ''' </summary>
    ''' <param name="DBsys">Connessione al database.</param>
    ''' <param name="DBsysTran">Transazione sul database.</param>
    ''' <param name="Ditta">Ditta su cui cercare i legami.</param>
    ''' <param name="CodiceUtente">Utente di cui cercare il legame.</param>
    ''' <returns>Stringa contenente il codice utente.</returns>
    Public Function RecuperaDipendenteLegatoAdUtente _
        (ByRef DBsys As OdbcConnection, _
         ByRef DBsysTran As OdbcTransaction, _
         ByVal Ditta As String, ByVal CodiceUtente As String) As String

        Dim Cmd As OdbcCommand
        Dim DtReader As IDataReader
        Dim StrSQL As String
        Dim DtAdapter As Odbc.OdbcDataAdapter
        Dim DtTable As DataTable

        Try

            StrSQL = "SELECT * FROM an_utenti_leel" & _
                     " WHERE CODICEUTENTE='" & Utility.ValidateString(CodiceUtente & "", 4) & "'"

            If (Ditta & "").Trim <> "" Then
                StrSQL = StrSQL & " AND DITTA=?"
            End If

            ' This overload always filters on element type 2 instead of taking a TipoEleCollegato
            ' argument.
            StrSQL = StrSQL & " AND TIPOELEMENTO = " & 2

            StrSQL += " ORDER BY CODICEUTENTE DESC "
            ' Only the first row read is used as the result.
            StrSQL += Utility.SQL_Paginate(0, 1)

            ' DBsysTran is passed even when it is Nothing, which creates the command without a
            ' transaction.
            Cmd = New OdbcCommand(StrSQL, DBsys, DBsysTran)
            If (Ditta & "").Trim <> "" Then Cmd.Parameters.AddWithValue("@DITTA", Ditta)
            DtAdapter = New OdbcDataAdapter(Cmd)
            DtTable = New DataTable
            DtAdapter.Fill(DtTable)
            DtReader = DtTable.CreateDataReader

            If DtReader.Read Then
                ' Returns the linked element code as soon as one row is found.
                RecuperaDipendenteLegatoAdUtente = DtReader("CODICEELEMENTO") & ""
                Exit Function
            End If

            DtReader.Close()

            ' An empty string means no link was found, while Nothing means an error, so callers
            ' can tell the two apart.
            RecuperaDipendenteLegatoAdUtente = ""

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            RecuperaDipendenteLegatoAdUtente = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Permette di recuperare l'elenco degli utenti legati ad un elemento
    ''' </summary>
    ''' <param name="Ditta">Ditta su cui recuperare l'elenco</param>
    ''' <param name="CodiceElemento">Elemento di cui recuperare l'elenco legami</param>
    ''' <param name="TipoElemento">Tipo di elemento su cui si vuole ricercare l'insieme degli utenti legati</param>
    Public Function RecuperaUtentiLegatiAElemento _
        (ByVal Ditta As String, ByVal CodiceElemento As String, _
         ByVal TipoElemento As TipoEleCollegato) As ArrayList

        Dim DbSys As New Odbc.OdbcConnection

        Try

            DbSys.ConnectionString = Login.DBString
            DbSys.Open()

            RecuperaUtentiLegatiAElemento = RecuperaUtentiLegatiAElemento(DbSys, Nothing, Ditta, CodiceElemento, TipoElemento)

            DbSys.Close()

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            RecuperaUtentiLegatiAElemento = Nothing
        Finally
            If DbSys.State <> ConnectionState.Closed Then DbSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Permette di recuperare l'elenco degli utenti legati ad un elemento
    ''' </summary>
    ''' <param name="DBsys">Connessione al database.</param>
    ''' <param name="Ditta">Ditta su cui recuperare l'elenco</param>
    ''' <param name="CodiceElemento">Elemento di cui recuperare l'elenco legami</param>
    ''' <param name="TipoElemento">Tipo di elemento su cui si vuole ricercare l'insieme degli utenti legati</param>
    Public Function RecuperaUtentiLegatiAElemento _
        (ByRef DBsys As OdbcConnection, _
         ByVal Ditta As String, ByVal CodiceElemento As String, _
         ByVal TipoElemento As TipoEleCollegato) As ArrayList

        Try

            RecuperaUtentiLegatiAElemento = RecuperaUtentiLegatiAElemento(DBsys, Nothing, _
                                                            Ditta, CodiceElemento, _
                                                            TipoElemento)

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            RecuperaUtentiLegatiAElemento = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Permette di recuperare l'elenco degli utenti legati ad un elemento
    ''' </summary>
    ''' <param name="DBsys">Connessione al database.</param>
    ''' <param name="DBsysTran">Transazione su database.</param>
    ''' <param name="Ditta">Ditta su cui recuperare l'elenco</param>
    ''' <param name="CodiceElemento">Elemento di cui recuperare l'elenco legami</param>
    ''' <param name="TipoElemento">Tipo di elemento su cui si vuole ricercare l'insieme degli utenti legati</param>
    Public Function RecuperaUtentiLegatiAElemento _
        (ByRef DBsys As OdbcConnection, _
         ByRef DBsysTran As OdbcTransaction, _
         ByVal Ditta As String, ByVal CodiceElemento As String, _
         ByVal TipoElemento As TipoEleCollegato) As ArrayList

        Dim Cmd As OdbcCommand
        Dim DtReader As IDataReader
        Dim StrSQL As String
        Dim DtAdapter As Odbc.OdbcDataAdapter
        Dim DtTable As DataTable

        Try

            RecuperaUtentiLegatiAElemento = New ArrayList

            ' Reverse lookup: the users linked to one element, filtered by the same optional
            ' company and the element type.
            StrSQL = "SELECT CODICEUTENTE FROM an_utenti_leel" & _
                     " WHERE CODICEELEMENTO='" & Utility.ValidateString(CodiceElemento & "", 4) & "'"

            If (Ditta & "").Trim <> "" Then
                StrSQL = StrSQL & " AND DITTA=?"
            End If

            StrSQL = StrSQL & " AND TIPOELEMENTO = " & TipoElemento

            Cmd = Nothing
            If DBsysTran Is Nothing Then
                Cmd = New OdbcCommand(StrSQL, DBsys)
            Else
                Cmd = New OdbcCommand(StrSQL, DBsys, DBsysTran)
            End If
            ' Must match the "?" that is appended only under the same test.
            If (Ditta & "").Trim <> "" Then Cmd.Parameters.AddWithValue("@DITTA", Ditta)
            DtAdapter = New OdbcDataAdapter(Cmd)
            DtTable = New DataTable
            DtAdapter.Fill(DtTable)
            DtReader = DtTable.CreateDataReader

            While DtReader.Read

                RecuperaUtentiLegatiAElemento.Add(DtReader("CODICEUTENTE") & "")

            End While

            DtReader.Close()

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            RecuperaUtentiLegatiAElemento = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Permette di forzare gli elementi legati ad un utente
    ''' </summary>
    ''' <param name="Ditta">Ditta su cui forzare l'elenco</param>
    ''' <param name="CodiceUtente">Utente di cui forzare l'elenco legami</param>
    ''' <param name="ListaElementi">Insieme degli elementi collegati</param>
    Public Function InserisciLegameUtenteElementi _
        (ByVal Ditta As String, ByVal CodiceUtente As String, ByVal ListaElementi As List(Of InsLegameUserElem)) As Boolean

        Dim DbSys As New Odbc.OdbcConnection
        ' Kept as Nothing until BeginTransaction succeeds, so the catch rolls back only a
        ' transaction that actually started.
        Dim DbSysTran As Odbc.OdbcTransaction = Nothing

        Try

            DbSys.ConnectionString = Login.DBString
            DbSys.Open()
            DbSysTran = DbSys.BeginTransaction

            ' The inner overload reports failure by returning False rather than throwing. Raising
            ' here sends control to the catch, where the delete and all inserts are rolled back
            ' together.
            If Not InserisciLegameUtenteElementi(DbSys, DbSysTran, _
                                       Ditta, CodiceUtente, ListaElementi) Then

                Throw New Exception("er_InserisciLegameUtenteElementi")

            End If

            DbSysTran.Commit()

            DbSys.Close()

            InserisciLegameUtenteElementi = True

        Catch Ex As Exception
            ' If Open failed there is no transaction, and calling Rollback on Nothing would throw
            ' inside the catch.
            If DbSysTran IsNot Nothing Then DbSysTran.Rollback()
            Utility.LogRecord(Ex, Login.Utente)
            InserisciLegameUtenteElementi = False
        Finally
            If DbSys.State <> ConnectionState.Closed Then DbSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Permette di forzare gli elementi legati ad un utente
    ''' </summary>
    ''' <param name="Ditta">Ditta su cui forzare l'elenco</param>
    ''' <param name="CodiceUtente">Utente di cui forzare l'elenco legami</param>
    ''' <param name="ListaElementi">Insieme degli elementi collegati</param>
    Public Function InserisciLegameUtenteElementi _
        (ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, _
         ByVal Ditta As String, ByVal CodiceUtente As String, ByVal ListaElementi As List(Of InsLegameUserElem)) As Boolean

        Dim StrSQL As String
        Dim Cmd As Odbc.OdbcCommand
        Dim Risultato As Integer

        Try
            '--- Cancellazione dell'elenco degli elementi già legati al Utente
            StrSQL = "DELETE FROM an_utenti_leel WHERE CODICEUTENTE='" & Utility.ValidateString(CodiceUtente & "", 4) & "'"
            ' With an empty Ditta the delete is not limited by company, so the user's links in
            ' every company are removed.
            If Ditta.IsNotEmpty Then
                StrSQL += " AND DITTA = '" & Utility.ValidateString(Ditta, 4) & "'"
            End If
            Cmd = New OdbcCommand(StrSQL, DBsys, DBsysTran)
            Risultato = Cmd.ExecuteNonQuery()

            '--- Inserimento record
            For Each itm As InsLegameUserElem In ListaElementi
                ' Items with an empty code or Tipo 0 are skipped silently and do not fail the
                ' replace.
                If (itm.Codice & "").Trim <> "" AndAlso itm.Tipo <> 0 Then
                    ' True skips the per-element delete. The DELETE above already cleared this
                    ' user's links, and deleting by element would also remove other users' links
                    ' to the same element.
                    If Not InserisciLegameElementoUtente(DBsys, DBsysTran, Ditta, CodiceUtente, itm.Codice, itm.Tipo, True) Then
                        ' Throwing makes this overload return False, so the outer overload rolls
                        ' back the delete as well.
                        Throw New Exception("er_InserisciLegameElementoUtente_" & CodiceUtente & "_" & itm.Codice)
                    End If
                End If
            Next

            InserisciLegameUtenteElementi = True

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            InserisciLegameUtenteElementi = False
        End Try
    End Function

    ''' <summary>
    ''' Permette di inserire il nuovo legame fra Utente ed Elemento
    ''' </summary>
    ''' <param name="Ditta">Ditta su cui inserire il legame</param>
    ''' <param name="CodiceUtente">Utente di cui inserire il legame</param>
    ''' <param name="CodiceElemento">Elemento con cui inserire il legame</param>
    ''' <param name="TipoElemento">Tipo di elemento su cui si vuole legare l'utente</param>
    Public Function InserisciLegameElementoUtente _
        (ByVal Ditta As String, ByVal CodiceUtente As String, ByVal CodiceElemento As String, _
         ByVal TipoElemento As TipoEleCollegato, Optional ByVal SaltaCancella As Boolean = False) As Boolean

        Dim DbSys As New Odbc.OdbcConnection
        Dim DbSysTran As Odbc.OdbcTransaction = Nothing

        Try

            DbSys.ConnectionString = Login.DBString
            DbSys.Open()
            DbSysTran = DbSys.BeginTransaction

            If Not InserisciLegameElementoUtente(DbSys, DbSysTran, _
                                       Ditta, CodiceUtente, CodiceElemento, _
                                       TipoElemento, SaltaCancella) Then

                Throw New Exception("er_InserisciLegameUtenteElementi")

            End If

            DbSysTran.Commit()

            DbSys.Close()

            InserisciLegameElementoUtente = True

        Catch Ex As Exception
            If DbSysTran IsNot Nothing Then DbSysTran.Rollback()
            Utility.LogRecord(Ex, Login.Utente)
            InserisciLegameElementoUtente = False
        Finally
            If DbSys.State <> ConnectionState.Closed Then DbSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Permette di inserire il nuovo legame fra Utente ed Elemento
    ''' </summary>
    ''' <param name="DBsys">Connessione al database</param>
    ''' <param name="DBsysTran">Transizione sul database.</param>
    ''' <param name="Ditta">Ditta su cui inserire il legame</param>
    ''' <param name="CodiceUtente">Utente di cui inserire il legame</param>
    ''' <param name="CodiceElemento">Elemento con cui inserire il legame</param>
    ''' <param name="TipoElemento">Tipo di elemento su cui si vuole legare l'utente</param>
    ''' <param name="SaltaCancella">Salta il setup della cancellazione del legame forzato</param>
    Public Function InserisciLegameElementoUtente _
        (ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, _
         ByVal Ditta As String, ByVal CodiceUtente As String, ByVal CodiceElemento As String, _
         ByVal TipoElemento As TipoEleCollegato, Optional ByVal SaltaCancella As Boolean = False) As Boolean

        Dim StrSQL As String
        Dim Cmd As Odbc.OdbcCommand

        Try

            StrSQL = ""
            Cmd = Nothing

            '--- Cancellazione dell'elenco degli elementi già legati al Elemento
            If Not SaltaCancella Then
                ' Runs in the same transaction as the insert, so when the caller rolls back the
                ' removed links come back.
                If Not EliminaLegamiElemento(DBsys, DBsysTran, Ditta, CodiceElemento) Then Throw New Exception("er_EliminaLegamiElemento")
            End If

            '--- Inserimento record
            StrSQL = "INSERT INTO an_utenti_leel (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICEUTENTE,CODICEELEMENTO,TIPOELEMENTO)"
            ' The two "?" placeholders are bound in order to PWUTENTE and PWPROGRAMMA by the
            ' parameters added below; their order must match the column list.
            StrSQL = StrSQL & " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,"
            StrSQL = StrSQL & "'" & Utility.ValidateString(Ditta & "", 4) & "',"
            StrSQL = StrSQL & "'',"
            StrSQL = StrSQL & "'" & Utility.ValidateString(CodiceUtente & "", 4) & "',"
            StrSQL = StrSQL & "'" & Utility.ValidateString(CodiceElemento & "", 4) & "',"
            StrSQL = StrSQL & TipoElemento
            StrSQL = StrSQL & ")"

            Cmd = New OdbcCommand(StrSQL, DBsys, DBsysTran)
            Cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Exactly one inserted row is expected. Any other count is treated as a failure and
            ' makes the function return False.
            If Cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciLegameUtenteElementi")

            InserisciLegameElementoUtente = True

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            InserisciLegameElementoUtente = False
        End Try
    End Function

    ''' <summary>
    ''' Permette di eliminare l'enlemento dei legami esistenti
    ''' </summary>
    ''' <param name="Ditta">Ditta su cui inserire il legame</param>
    ''' <param name="CodiceElemento">Elemento con cui inserire il legame</param>    
    Public Function EliminaLegamiElemento _
        (ByVal Ditta As String, ByVal CodiceElemento As String) As Boolean

        Dim DbSys As New Odbc.OdbcConnection
        Dim DbSysTran As Odbc.OdbcTransaction = Nothing

        Try

            DbSys.ConnectionString = Login.DBString
            DbSys.Open()
            DbSysTran = DbSys.BeginTransaction

            ' Opens its own connection and transaction, and commits only if the inner delete
            ' reports success.
            If Not EliminaLegamiElemento(DbSys, DbSysTran,
                                         Ditta, CodiceElemento) Then

                Throw New Exception("er_EliminaLegamiElemento")

            End If

            DbSysTran.Commit()

            DbSys.Close()

            EliminaLegamiElemento = True

        Catch Ex As Exception
            If DbSysTran IsNot Nothing Then DbSysTran.Rollback()
            Utility.LogRecord(Ex, Login.Utente)
            EliminaLegamiElemento = False
        Finally
            If DbSys.State <> ConnectionState.Closed Then DbSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Permette di eliminare i legami fra utente ed il singolo elemento
    ''' </summary>
    ''' <param name="DBsys">Connessione al database</param>
    ''' <param name="DBsysTran">Transizione sul database.</param>
    ''' <param name="Ditta">Ditta su cui inserire il legame</param>
    ''' <param name="CodiceElemento">Elemento con cui inserire il legame</param>    
    Public Function EliminaLegamiElemento _
        (ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, _
         ByVal Ditta As String, ByVal CodiceElemento As String) As Boolean

        Dim StrSQL As String
        Dim Cmd As Odbc.OdbcCommand

        Try

            StrSQL = ""
            Cmd = Nothing

            '--- Cancellazione dell'elenco degli elementi già legati al Elemento
            StrSQL = "DELETE FROM an_utenti_leel WHERE CODICEELEMENTO='" & Utility.ValidateString(CodiceElemento & "", 4) & "'"
            If Ditta.IsNotEmpty Then
                StrSQL += " AND DITTA = '" & Utility.ValidateString(Ditta, 4) & "'"
            End If

            Cmd = New OdbcCommand(StrSQL, DBsys, DBsysTran)
            ' The row count is not checked, so an element with no links is not an error.
            Dim Risultato As Integer = Cmd.ExecuteNonQuery

            EliminaLegamiElemento = True

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            EliminaLegamiElemento = False
        End Try
    End Function

    ''' <summary>
    ''' Permette di recuperare la lista dei magazzini esclusivi per l'utente
    ''' </summary>
    ''' <param name="Ditta">Ditta su cui operare la ricerca</param>
    ''' <param name="CodiceUtente">Utente di cui restituire la lista dei magazzini esclusivi</param>    
    Public Function RecuperaListaMagazziniEsclusivi _
        (ByVal Ditta As String, ByVal CodiceUtente As String) As String

        Dim DbSys As New Odbc.OdbcConnection

        Try

            DbSys.ConnectionString = Login.DBString
            DbSys.Open()

            RecuperaListaMagazziniEsclusivi = RecuperaListaMagazziniEsclusivi(DbSys, Nothing, Ditta, CodiceUtente)

            DbSys.Close()

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            RecuperaListaMagazziniEsclusivi = Nothing
        Finally
            If DbSys.State <> ConnectionState.Closed Then DbSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Permette di recuperare la lista dei magazzini esclusivi per l'utente
    ''' </summary>
    ''' <param name="DBsys">Connessione al database</param>
    ''' <param name="Ditta">Ditta su cui operare la ricerca</param>
    ''' <param name="CodiceUtente">Utente di cui restituire la lista dei magazzini esclusivi</param>    
    Public Function RecuperaListaMagazziniEsclusivi _
        (ByRef DBsys As OdbcConnection, _
         ByVal Ditta As String, ByVal CodiceUtente As String) As String

        Try

            RecuperaListaMagazziniEsclusivi = RecuperaListaMagazziniEsclusivi(DBsys, Nothing, Ditta, CodiceUtente)

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            RecuperaListaMagazziniEsclusivi = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Permette di recuperare la lista dei magazzini esclusivi per l'utente
    ''' </summary>
    ''' <param name="DBsys">Connessione al database</param>
    ''' <param name="DBsysTran">Transizione sul database.</param>
    ''' <param name="Ditta">Ditta su cui operare la ricerca</param>
    ''' <param name="CodiceUtente">Utente di cui restituire la lista dei magazzini esclusivi</param>    
    Public Function RecuperaListaMagazziniEsclusivi _
        (ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, _
         ByVal Ditta As String, ByVal CodiceUtente As String) As String

        Dim Cmd As OdbcCommand
        Dim StrSQL As String

        Try
            StrSQL = "SELECT LISTAMAGAAUTORIZZATI FROM an_utenti_maga WHERE UTENTE='" & Utility.ValidateString(CodiceUtente & "", 4) & "'"
            ' Same positional pairing as the parameter added below; with a blank Ditta the first
            ' matching row of any company is returned.
            If (Ditta & "").Trim <> "" Then StrSQL += " AND DITTA=?"

            Cmd = Nothing
            If DBsysTran Is Nothing Then
                Cmd = New OdbcCommand(StrSQL, DBsys)
            Else
                Cmd = New OdbcCommand(StrSQL, DBsys, DBsysTran)
            End If
            If (Ditta & "").Trim <> "" Then Cmd.Parameters.AddWithValue("@DITTA", Ditta)

            ' ExecuteScalar returns the first column of the first row only, so when several rows
            ' match, only one list is returned.
            RecuperaListaMagazziniEsclusivi = (Cmd.ExecuteScalar & "").trim

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            RecuperaListaMagazziniEsclusivi = Nothing
        End Try
    End Function

#End Region

#End Region


End Class
