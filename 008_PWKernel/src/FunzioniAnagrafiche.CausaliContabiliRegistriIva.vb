' Reads accounting causali from an_causalicont and VAT registers from an_registriiva and returns
' them as CausaleContabile and RegistroIVA objects, either singly, as collections keyed by CODICE,
' or as lists. Most operations come as a set of overloads: one opens its own connection from
' Login.DBAziendaString, one takes an open connection, and one takes a connection plus an optional
' transaction and does the real work; the first two pass Nothing for the transaction. Every query
' keeps rows whose DITTA is NULL, empty or equal to Login.Azienda, so shared rows and the current
' company's rows are read together. Errors are logged with Login.Utente and turned into a Nothing
' result, so callers must check for Nothing.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAnagrafiche

#Region " Causali Contabili "

    ''' <summary>
    ''' Owns its connection: it opens it, delegates with no transaction, and closes it both on
    ''' success and in Finally, so the connection is released even when the delegated call throws.
    ''' </summary>
    Public Function RecuperaCausaleContDaConf(cicloAttPass As TipoCausale, TipoCausale As Object, Elemento As String, ByVal LocaleEstero As LocaEst,
                                              ByVal FattEle As FunzioniAnagraficheCoge.StatoPresenzaFattEle, NoIva As Boolean) As CausaleContabile
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            RecuperaCausaleContDaConf = RecuperaCausaleContDaConf(DBdata, Nothing, cicloAttPass, TipoCausale, Elemento, LocaleEstero, FattEle, NoIva)

            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' When an exception skips the Close in the Try block, the connection is still open
            ' here and this closes it; on the normal path it is already closed and nothing
            ' happens.
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' The caller owns the open connection; it is neither opened nor closed here.
    ''' </summary>
    Public Function RecuperaCausaleContDaConf(ByRef DBdata As OdbcConnection, cicloAttPass As TipoCausale,
                                   TipoCausale As Object, Elemento As String, ByVal LocaleEstero As LocaEst,
                                   ByVal FattEle As FunzioniAnagraficheCoge.StatoPresenzaFattEle, NoIva As Boolean) As CausaleContabile
        Try
            RecuperaCausaleContDaConf = RecuperaCausaleContDaConf(DBdata, Nothing, cicloAttPass, TipoCausale, Elemento, LocaleEstero, FattEle, NoIva)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Resolves the configured causale in two steps: first the code, from
    ''' RecuperaCodiceCausaleContDaConf, then the full record, from RecuperaCausaleContabile, both
    ''' on the same connection and transaction.
    ''' </summary>
    Public Function RecuperaCausaleContDaConf(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, cicloAttPass As TipoCausale,
                                   TipoCausale As Object, Elemento As String, ByVal LocaleEstero As LocaEst,
                                   ByVal FattEle As FunzioniAnagraficheCoge.StatoPresenzaFattEle, NoIva As Boolean) As CausaleContabile
        Try
            Dim tmpCausale As New CausaleContabile
            ' Concatenating with "" turns a Nothing TipoCausale into "" and any other object into
            ' its string form before trimming, so " V " is passed on as "V".
            Dim tmpCodCau As String = RecuperaCodiceCausaleContDaConf(DBdata, DBTran, cicloAttPass, (TipoCausale & "").trim, Elemento, LocaleEstero, FattEle, NoIva)
            ' With no configured code, the empty CausaleContabile created above is returned
            ' instead of Nothing, so an empty object means "not configured" and Nothing means an
            ' error occurred.
            If (tmpCodCau & "").Trim <> "" Then
                tmpCausale = RecuperaCausaleContabile(DBdata, DBTran, (tmpCodCau & "").Trim)
            End If
            Return tmpCausale
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaHashCausaliContabili() As Dictionary(Of String, CausaleContabile)
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            RecuperaHashCausaliContabili = RecuperaHashCausaliContabili(DBdata, Nothing)

            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaHashCausaliContabili(ByRef DBdata As OdbcConnection) As Dictionary(Of String, CausaleContabile)
        Try
            RecuperaHashCausaliContabili = RecuperaHashCausaliContabili(DBdata, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaHashCausaliContabili(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction) As Dictionary(Of String, CausaleContabile)
        Dim tmpDBRead As IDataReader = Nothing
        Dim tmpDBCommand As OdbcCommand = Nothing

        Try
            Dim tmpHash As New Dictionary(Of String, CausaleContabile)
            ' With Login.Azienda equal to "01", rows with DITTA NULL, '' or '01' are all loaded;
            ' rows belonging to other companies are excluded.
            Dim tmpSQL As String = "SELECT * FROM an_causalicont WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"

            ' A command on a connection with a pending transaction must carry that transaction,
            ' otherwise execution fails, so the transaction is attached whenever one is supplied.
            If Not DBTran Is Nothing Then
                tmpDBCommand = New OdbcCommand(tmpSQL, DBdata, DBTran)
            Else
                tmpDBCommand = New OdbcCommand(tmpSQL, DBdata)
            End If

            Dim tmpDBAdapter As OdbcDataAdapter = New OdbcDataAdapter(tmpDBCommand)
            Dim tmpDataTable As New DataTable
            ' The whole result is copied into a DataTable and read back through its own reader, so
            ' the connection holds no open reader while the rows are processed.
            tmpDBAdapter.Fill(tmpDataTable)
            tmpDBRead = tmpDataTable.CreateDataReader

            While tmpDBRead.Read
                ' Rows with a blank CODICE are skipped, and the key is kept as stored, without
                ' trimming. If the same code appears twice, for example once as a shared row and
                ' once for the company, Add throws and the whole call returns Nothing.
                If (tmpDBRead("CODICE") & "").TRIM <> "" Then tmpHash.Add(tmpDBRead("CODICE"), RiempiStrutturaCausaleFiscale(tmpDBRead))
            End While
            tmpDBRead.Close()

            RecuperaHashCausaliContabili = tmpHash
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaCausaliContabiliEsterometro(ByVal EseguiEsterometro As Boolean) As Hashtable
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            RecuperaCausaliContabiliEsterometro = RecuperaCausaliContabiliEsterometro(DBdata, Nothing, EseguiEsterometro)

            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaCausaliContabiliEsterometro(ByRef DBdata As OdbcConnection, ByVal EseguiEsterometro As Boolean) As Hashtable
        Try
            RecuperaCausaliContabiliEsterometro = RecuperaCausaliContabiliEsterometro(DBdata, Nothing, EseguiEsterometro)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same company filter as the full list, restricted to causali whose ESTEROMETRO column matches
    ''' the requested flag.
    ''' </summary>
    Public Function RecuperaCausaliContabiliEsterometro(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal EseguiEsterometro As Boolean) As Hashtable
        Dim tmpDBRead As IDataReader = Nothing
        Dim tmpDBCommand As OdbcCommand = Nothing

        Try
            Dim tmpHash As New Hashtable
            Dim tmpSQL As String = "SELECT * FROM an_causalicont WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            ' The Boolean is written into the SQL as the integer that Utility.Convert_BooleanToInt
            ' produces for it.
            tmpSQL = tmpSQL & " AND ESTEROMETRO=" & Utility.Convert_BooleanToInt(EseguiEsterometro)

            If Not DBTran Is Nothing Then
                tmpDBCommand = New OdbcCommand(tmpSQL, DBdata, DBTran)
            Else
                tmpDBCommand = New OdbcCommand(tmpSQL, DBdata)
            End If

            Dim tmpDBAdapter As OdbcDataAdapter = New OdbcDataAdapter(tmpDBCommand)
            Dim tmpDataTable As New DataTable
            tmpDBAdapter.Fill(tmpDataTable)
            tmpDBRead = tmpDataTable.CreateDataReader

            While tmpDBRead.Read
                ' Unlike the dictionary version, keys are trimmed and blank codes are not skipped,
                ' so a blank code becomes the key "". A repeated code makes Hashtable.Add throw,
                ' and the result becomes Nothing.
                tmpHash.Add((tmpDBRead("CODICE") & "").trim, RiempiStrutturaCausaleFiscale(tmpDBRead))
            End While
            tmpDBRead.Close()

            RecuperaCausaliContabiliEsterometro = tmpHash
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaCausaliContabiliDaRegistroIva(ByVal FiltraRegistro As String) As ArrayList
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            RecuperaCausaliContabiliDaRegistroIva = RecuperaCausaliContabiliDaRegistroIva(DBdata, Nothing, FiltraRegistro)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaCausaliContabiliDaRegistroIva(ByRef DBdata As OdbcConnection, ByVal FiltraRegistro As String) As ArrayList
        Try
            RecuperaCausaliContabiliDaRegistroIva = RecuperaCausaliContabiliDaRegistroIva(DBdata, Nothing, FiltraRegistro)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Selects only the codes and then loads each causale in full with RecuperaCausaleContabile,
    ''' which means one extra query per matching row.
    ''' </summary>
    Public Function RecuperaCausaliContabiliDaRegistroIva(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal FiltraRegistro As String) As ArrayList
        Dim tmpDBRead As IDataReader = Nothing
        Dim tmpDBCommand As OdbcCommand

        Try
            ' Carica dentro all'arraylist le Causali Contabili dal DB
            Dim tmpHash As New ArrayList
            Dim tmpSQL As String = "SELECT CODICE FROM an_causalicont WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            ' The register filter is applied only when it is non-blank (Nothing counts as blank);
            ' otherwise every causale of the company is returned. The value passes through
            ' Utility.ValidateString with MatchType.SQL before being placed between quotes.
            If (FiltraRegistro & "").Trim() <> "" Then tmpSQL = tmpSQL & " AND CODREGIVA='" & Utility.ValidateString(FiltraRegistro & "", MatchType.SQL) & "'"

            tmpDBCommand = New OdbcCommand(tmpSQL, DBdata)
            ' The command built without a transaction is replaced when one is supplied, for the
            ' same reason as in the other full overloads.
            If Not DBTran Is Nothing Then tmpDBCommand = New OdbcCommand(tmpSQL, DBdata, DBTran)

            Dim tmpDBAdapter As OdbcDataAdapter = New OdbcDataAdapter(tmpDBCommand)
            Dim tmpDataTable As New DataTable
            tmpDBAdapter.Fill(tmpDataTable)
            tmpDBRead = tmpDataTable.CreateDataReader

            While tmpDBRead.Read
                ' The nested lookup can reuse DBdata while looping only because the rows were
                ' already buffered into the DataTable. Whatever RecuperaCausaleContabile returns
                ' is added as is, including Nothing if that lookup failed.
                tmpHash.Add(RecuperaCausaleContabile(DBdata, DBTran, (tmpDBRead("CODICE") & "").trim))
            End While
            tmpDBRead.Close()

            RecuperaCausaliContabiliDaRegistroIva = tmpHash

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region " Registri IVA "

    ''' <summary>
    ''' Copies the register columns into a new RegistroIVA by direct assignment. A missing column,
    ''' or a value that cannot be converted to its property's type, throws; the exception is logged
    ''' and the caller gets Nothing rather than a partly filled object.
    ''' </summary>
    Private Function RiempiStrutturaRegistroIVA(DBRead As IDataReader) As RegistroIVA
        Dim tmpRegistroIVA As RegistroIVA

        Try
            tmpRegistroIVA = New RegistroIVA
            tmpRegistroIVA.Codice = DBRead("CODICE")
            tmpRegistroIVA.Descrizione = DBRead("DESCRIZIONE")
            tmpRegistroIVA.SentContabilita = DBRead("SENTCONTABILITA")
            tmpRegistroIVA.TipoRegistro = DBRead("TIPOREGISTRO")
            tmpRegistroIVA.DataUltimaStampa = DBRead("DATAULTIMASTAMPA")
            tmpRegistroIVA.UltimaPagStampata = DBRead("ULTIMAPAGSTAMPATA")
            tmpRegistroIVA.UltimaRigaStampata = DBRead("ULTIMARIGASTAMPATA")
            tmpRegistroIVA.ProgIvaVendite = DBRead("PROGIVAVENDITE")
            tmpRegistroIVA.ProgIvaAcquisti = DBRead("PROGIVAACQUISTI")
            tmpRegistroIVA.Esterometro = DBRead("ESTEROMETRO")

            Return tmpRegistroIVA
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#Region " RecuperaRegistroIVA "

    Public Function RecuperaRegistroIVA(ByVal Codice As String) As RegistroIVA
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            RecuperaRegistroIVA = RecuperaRegistroIVA(DBdata, Nothing, Codice)

            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaRegistroIVA(ByRef DBdata As OdbcConnection, ByVal Codice As String) As RegistroIVA
        Try
            RecuperaRegistroIVA = RecuperaRegistroIVA(DBdata, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Looks up one register by code within the company filter; the code passes through
    ''' Utility.ValidateString before being quoted into the SQL.
    ''' </summary>
    Public Function RecuperaRegistroIVA(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Codice As String) As RegistroIVA
        Dim tmpDBRead As IDataReader = Nothing
        Dim tmpDBCommand As OdbcCommand

        Try
            ' If no row matches, this empty RegistroIVA is returned instead of Nothing.
            Dim tmpRegIva As New RegistroIVA
            Dim tmpSQL As String = "SELECT * FROM an_registriiva WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            tmpSQL = tmpSQL & " AND CODICE='" & Utility.ValidateString(Codice & "", MatchType.SQL) & "'"

            tmpDBCommand = New OdbcCommand(tmpSQL, DBdata)
            If Not DBTran Is Nothing Then tmpDBCommand = New OdbcCommand(tmpSQL, DBdata, DBTran)

            Dim tmpDBAdapter As OdbcDataAdapter = New OdbcDataAdapter(tmpDBCommand)
            Dim tmpDataTable As New DataTable
            tmpDBAdapter.Fill(tmpDataTable)
            tmpDBRead = tmpDataTable.CreateDataReader

            ' When several rows match, such as a shared row and a company row with the same code,
            ' each overwrites the previous one and the last row read wins; with no ORDER BY, that
            ' order is left to the database.
            While tmpDBRead.Read
                tmpRegIva = RiempiStrutturaRegistroIVA(tmpDBRead)
            End While
            tmpDBRead.Close()

            RecuperaRegistroIVA = tmpRegIva
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region " RecuperaHashRegIva "

    Public Function RecuperaHashRegIva(ByVal FiltroRegIva As String) As Dictionary(Of String, RegistroIVA)
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            RecuperaHashRegIva = RecuperaHashRegIva(DBdata, Nothing, FiltroRegIva)

            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaHashRegIva(ByRef DBdata As OdbcConnection, ByVal FiltroRegIva As String) As Dictionary(Of String, RegistroIVA)
        Try
            RecuperaHashRegIva = RecuperaHashRegIva(DBdata, Nothing, FiltroRegIva)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns every company register keyed by CODICE, or only the one whose code equals
    ''' FiltroRegIva when a filter is given.
    ''' </summary>
    Public Function RecuperaHashRegIva(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal FiltroRegIva As String) As Dictionary(Of String, RegistroIVA)
        Dim tmpDBRead As IDataReader = Nothing
        Dim tmpDBCommand As OdbcCommand

        Try
            ' Carica dentro all'arraylist di registri iva dal DB
            Dim tmpHash As New Dictionary(Of String, RegistroIVA)
            Dim tmpSQL As String = "SELECT * FROM an_registriiva WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            ' In VB a Nothing string equals "", so passing Nothing also means no filter.
            If FiltroRegIva <> "" Then tmpSQL = tmpSQL & " AND CODICE=?"

            tmpDBCommand = New OdbcCommand(tmpSQL, DBdata)
            If Not DBTran Is Nothing Then tmpDBCommand = New OdbcCommand(tmpSQL, DBdata, DBTran)
            ' ODBC binds "?" placeholders by position and ignores the parameter name. The
            ' parameter is added only when the placeholder was appended, so the number of
            ' placeholders and parameters always matches.
            If FiltroRegIva <> "" Then tmpDBCommand.Parameters.AddWithValue("CODICE", FiltroRegIva)

            Dim tmpDBAdapter As OdbcDataAdapter = New OdbcDataAdapter(tmpDBCommand)
            Dim tmpDataTable As New DataTable
            tmpDBAdapter.Fill(tmpDataTable)
            tmpDBRead = tmpDataTable.CreateDataReader

            While tmpDBRead.Read
                ' The key is the untrimmed CODICE. A code that occurs twice within the company
                ' filter makes Add throw, so the call returns Nothing instead of a partial
                ' dictionary.
                tmpHash.Add(tmpDBRead("CODICE"), RiempiStrutturaRegistroIVA(tmpDBRead))
            End While

            RecuperaHashRegIva = tmpHash
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

    '''<summary> Funzione per estrarre solo la lista dei codici registri iva dal sistema.</summary>
    Public Function RecuperaListaCodiciRegistriIva() As ArrayList
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            RecuperaListaCodiciRegistriIva = RecuperaListaCodiciRegistriIva(DBdata, Nothing)

            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    '''<summary> Funzione per estrarre solo la lista dei codici registri iva dal sistema.</summary>
    Public Function RecuperaListaCodiciRegistriIva(ByRef DBdata As OdbcConnection) As ArrayList
        Try
            RecuperaListaCodiciRegistriIva = RecuperaListaCodiciRegistriIva(DBdata, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    '''<summary> Funzione per estrarre solo la lista dei codici registri iva dal sistema.</summary>
    Public Function RecuperaListaCodiciRegistriIva(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction) As ArrayList
        Dim tmpDBRead As IDataReader = Nothing
        Dim tmpDBCommand As OdbcCommand

        Try
            Dim tmpArray As New ArrayList
            ' The STATO condition sits alongside the company filter, so a shared register with a
            ' non-empty STATO is excluded as well.
            Dim tmpSQL As String = "SELECT CODICE FROM an_registriiva WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"

            tmpDBCommand = New OdbcCommand(tmpSQL, DBdata)
            If Not DBTran Is Nothing Then tmpDBCommand = New OdbcCommand(tmpSQL, DBdata, DBTran)

            Dim tmpDBAdapter As OdbcDataAdapter = New OdbcDataAdapter(tmpDBCommand)
            Dim tmpDataTable As New DataTable
            tmpDBAdapter.Fill(tmpDataTable)
            tmpDBRead = tmpDataTable.CreateDataReader

            While tmpDBRead.Read
                ' Codes are trimmed, so a code stored as "A1 " is returned as "A1".
                tmpArray.Add((tmpDBRead("CODICE") & "").trim)
            End While

            RecuperaListaCodiciRegistriIva = tmpArray
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection, delegates with no transaction and the requested Esterometro flag,
    ''' and closes the connection in Finally when an exception left it open.
    ''' </summary>
    Public Function RecuperaRegistriIvaEsterometro(ByVal EseguiEsterometro As Boolean) As Hashtable
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            RecuperaRegistriIvaEsterometro = RecuperaRegistriIvaEsterometro(DBdata, Nothing, EseguiEsterometro)

            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection, delegates with no transaction, and leaves the connection
    ''' open.
    ''' </summary>
    Public Function RecuperaRegistriIvaEsterometro(ByRef DBdata As OdbcConnection, ByVal EseguiEsterometro As Boolean) As Hashtable
        Try
            RecuperaRegistriIvaEsterometro = RecuperaRegistriIvaEsterometro(DBdata, Nothing, EseguiEsterometro)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
