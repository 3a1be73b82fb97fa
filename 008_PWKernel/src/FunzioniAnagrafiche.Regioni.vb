' Loads records from an_province and an_regioni: all provinces into a Dictionary keyed by code,
' and regions either one by code or all at once. Region lookups come in three overloads. The
' overload without a connection opens its own from Login.DBAziendaString, and every region path
' ends in the overload that takes a transaction. Region rows are filtered by a WHERE fragment from
' Utility.SQL_DittaStato, while provinces are read without a filter. Each row is copied into its
' object by a Riempi mapper, and errors are logged with Login.Utente and returned as Nothing.
Imports System.Data.Odbc

Partial Public Class FunzioniAnagrafiche

    ''' <summary>
    ''' Uses the caller's connection and optional transaction, and applies no company filter to
    ''' an_province.
    ''' </summary>
    Public Function RecuperaHashProvince(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction) As Dictionary(Of String, Provincia)

        Try
            Dim ListaProvince As New Dictionary(Of String, Provincia)

            Dim Tabella As DataTable
            Dim sSQL As String = "SELECT * FROM an_province"
            Dim Comando As OdbcCommand
            If Not DBTran Is Nothing Then
                Comando = New OdbcCommand(sSQL, DBdata, DBTran)
            Else
                Comando = New OdbcCommand(sSQL, DBdata)
            End If
            Dim adapter As New Odbc.OdbcDataAdapter(Comando)
            Tabella = New DataTable
            adapter.Fill(Tabella)

            Dim DBRead As IDataReader = Tabella.CreateDataReader
            While DBRead.Read
                If (DBRead("CODICE") & "").Trim <> "" Then
                    ' Dictionary.Add throws on a repeated CODICE. The catch then discards
                    ' everything loaded so far and returns Nothing.
                    ListaProvince.Add(DBRead("CODICE"), RiempiStrutturaProvincia(DBRead))
                End If
            End While
            DBRead.Close()
            Return ListaProvince

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    'Blocco Gestione Regioni
    Private Function RiempiStrutturaRegione(ByVal DBRead As IDataReader) As Regione
        Try
            ' Each column is copied as read. If any assignment throws, the exception is logged and
            ' Nothing is returned instead of a partly filled Regione.
            Dim Regione As New Regione()
            With Regione
                .Codice = DBRead("CODICE")
                .Descrizione = DBRead("DESCRIZIONE")
                .Popolazione = DBRead("POPOLAZIONE")
                .Superficie = DBRead("SUPERFICIE")
                .Densita = DBRead("DENSITA")
                .NumeroComuni = DBRead("NUMEROCOMUNI")
                .NumeroProvince = DBRead("NUMEROPROVINCE")
                .AreaNielsen = DBRead("AREANIELSEN")
                .QuadroVa = DBRead("QUADROVA")
            End With
            Return Regione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaRegione(ByVal Codice As String) As FunzioniAnagrafiche.Regione
        ' This overload opens and closes its own connection, and Finally closes it if an exception
        ' left it open.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Valore As Regione = RecuperaRegione(DBdata, Nothing, Codice)
            DBdata.Close()
            Return Valore
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's connection with no transaction and leaves the connection's state as it
    ''' found it.
    ''' </summary>
    Public Function RecuperaRegione(ByRef DBdata As OdbcConnection, ByVal Codice As String) As FunzioniAnagrafiche.Regione
        Try
            Return RecuperaRegione(DBdata, Nothing, Codice)
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaRegione(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Codice As String) As Regione
        Try
            ' This object is returned empty when no row matches, so an empty Regione means no
            ' match and Nothing means an error.
            Dim CatAziendale As New Regione
            Dim strSQL As String
            ' Only one parameter is bound below. The fragment from Utility.SQL_DittaStato together
            ' with this text must therefore contain exactly one ? placeholder, the one for CODICE.
            strSQL = "SELECT * FROM an_regioni WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "")
            strSQL &= " And CODICE=?"

            Dim Comando As OdbcCommand
            ' When a transaction is active on the connection, the command has to be enlisted in
            ' it.
            If Not DBTran Is Nothing Then
                Comando = New OdbcCommand(strSQL, DBdata, DBTran)
            Else
                Comando = New OdbcCommand(strSQL, DBdata)
            End If
            Comando.Parameters.AddWithValue("CODICE", If(Codice, ""))
            Dim adapter As New Odbc.OdbcDataAdapter(Comando)
            Dim Tabella As New DataTable
            adapter.Fill(Tabella)
            Dim DBRead As IDataReader = Tabella.CreateDataReader()
            ' If several rows match, each one overwrites the previous, so the last row read is
            ' returned.
            While DBRead.Read
                CatAziendale = RiempiStrutturaRegione(DBRead)
            End While
            DBRead.Close()
            Return CatAziendale
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        End Try

    End Function

    Public Function RecuperaHashRegioni() As Dictionary(Of String, Regione)
        ' Same connection ownership as the single-region wrapper: the connection is opened here
        ' and closed on every path.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Valore As Dictionary(Of String, Regione) = RecuperaHashRegioni(DBdata, Nothing)
            DBdata.Close()
            Return Valore
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function RecuperaHashRegioni(ByRef DBdata As OdbcConnection) As Dictionary(Of String, Regione)
        Try
            Return RecuperaHashRegioni(DBdata, Nothing)
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaHashRegioni(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction) As Dictionary(Of String, Regione)
        Try
            Dim ListaRegioni As New Dictionary(Of String, Regione)
            ' Uses the same filter as the single-region lookup, but binds no parameters because
            ' there is no code condition.
            Dim sSQL As String = "SELECT * FROM an_regioni WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "")
            Dim Comando As OdbcCommand
            If Not DBTran Is Nothing Then
                Comando = New OdbcCommand(sSQL, DBdata, DBTran)
            Else
                Comando = New OdbcCommand(sSQL, DBdata)
            End If
            Dim adapter As New Odbc.OdbcDataAdapter(Comando)
            Dim Tabella As New DataTable
            adapter.Fill(Tabella)
            Dim DBRead As IDataReader = Tabella.CreateDataReader()
            While DBRead.Read
                ' Blank codes are skipped. A repeated code makes Add throw, so the caller gets
                ' Nothing rather than a partial dictionary.
                If (DBRead("CODICE") & "").Trim <> "" Then
                    ListaRegioni.Add(DBRead("CODICE"), RiempiStrutturaRegione(DBRead))
                End If
            End While
            DBRead.Close()
            Return ListaRegioni
        Catch Exc As Exception
            Utility.LogRecord(Exc, Login.Utente)
            Return Nothing
        End Try

    End Function
    'end gestione Regioni


End Class
