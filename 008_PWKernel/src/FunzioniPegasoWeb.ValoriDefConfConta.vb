' Reads per-company configuration from the database: single values and a full code-to-value table
' from pw_confcoge, whether delivery-date configuration rows exist in pw_setdtconsord, and entry
' points for the delivery-date calculation. Each operation has an overload that opens its own
' connection from Login.DBAziendaString and one that takes an open connection. Both delegate to an
' overload that also accepts an optional transaction. Rows for the current company (DITTA =
' Login.Azienda) and shared rows (DITTA null or empty) are both selected, and the query ordering
' decides which one wins. Errors are logged through Utility.LogRecord with Login.Utente and become
' a neutral return value ("", Nothing, ERRORE or 0) instead of being thrown.
Imports TelnoVan

Partial Public Class FunzioniPegasoWeb

#Region "Oggetti utilizzati [Astratti]"


#End Region

    ''' <summary>
    ''' The connection is opened and closed inside this call. Any failure returns "", so callers
    ''' cannot tell a database error from a code that has no value.
    ''' </summary>
    Public Function RecuperaValoreDefConfConta(ByVal Codice As String) As String
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Assigning to the function name sets the return value. If an exception follows Open,
            ' the Finally block still closes the connection.
            RecuperaValoreDefConfConta = RecuperaValoreDefConfConta(DBData, Nothing, Codice)
            DBData.Close()
        Catch Err As Exception
            Call Utility.LogRecord(Err, Login.Utente)
            Return ""
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaValoreDefConfConta(ByRef DBData As Odbc.OdbcConnection, ByVal Codice As String) As String
        Try
            Return RecuperaValoreDefConfConta(DBData, Nothing, Codice)
        Catch Err As Exception
            Call Utility.LogRecord(Err, Login.Utente)
            Return ""
        End Try
    End Function
    Public Function RecuperaValoreDefConfConta(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Codice As String) As String
        Try
            Dim DescrPred As String = ""
            ' Rows with a non-empty STATO are never considered.
            Dim SQL As String = "SELECT VALORE FROM pw_confcoge WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            ' The company's own row sorts first (0) and the shared row second (1). ExecuteScalar
            ' reads only the first row, so a company value overrides the shared one. Example: if
            ' code X has shared value 'A' and company value 'B', the result is 'B'.
            SQL &= " AND CODICE=? ORDER BY CASE WHEN DITTA IS NULL OR DITTA='' THEN 1 ELSE 0 END"
            Dim CREC2 As Odbc.OdbcCommand = Nothing
            If DBDataTran IsNot Nothing Then
                ' When a transaction is pending on the connection, the command must be enlisted in
                ' it, or ADO.NET refuses to execute it.
                CREC2 = New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
            Else
                CREC2 = New Odbc.OdbcCommand(SQL, DBData)
            End If
            ' ODBC binds parameters by position to the ? markers, so DITTA must be added before
            ' CODICE; the names are not used. Appending "" turns Nothing into an empty string.
            CREC2.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            CREC2.Parameters.AddWithValue("@CODICE", Codice & "")
            ' With no matching row, ExecuteScalar returns Nothing, and a NULL column gives DBNull;
            ' both become "" after the concatenation below.
            Dim First As Object = CREC2.ExecuteScalar
            ' A blank company value yields "" and does not fall back to the shared row, because
            ' only the first row is read.
            If (First & "").Trim <> "" Then
                DescrPred = (First & "").trim
            End If

            Return DescrPred
        Catch Err As Exception
            Call Utility.LogRecord(Err, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing on failure, which callers must distinguish from an empty table (no rows).
    ''' </summary>
    Public Function RecuperaHashValoriDefConta() As Hashtable
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaHashValoriDefConta = RecuperaHashValoriDefConta(DBData, Nothing)
            DBData.Close()
        Catch Err As Exception
            Call Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaHashValoriDefConta(ByRef DBData As Odbc.OdbcConnection) As Hashtable
        Try
            Return RecuperaHashValoriDefConta(DBData, Nothing)
        Catch Err As Exception
            Call Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaHashValoriDefConta(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction) As Hashtable
        Try
            Dim Hash As New Hashtable
            Dim SQL As String = "SELECT CODICE,VALORE FROM pw_confcoge WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            ' The sort key is the reverse of the single-value query, because here the last row
            ' written wins rather than the first.
            SQL &= " ORDER BY CASE WHEN DITTA IS NULL OR DITTA='' THEN 0 ELSE 1 END"
            Dim CREC2 As Odbc.OdbcCommand = Nothing
            If DBDataTran IsNot Nothing Then
                CREC2 = New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
            Else
                CREC2 = New Odbc.OdbcCommand(SQL, DBData)
            End If
            CREC2.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' Using disposes the reader even if reading throws.
            Using REC3 As Odbc.OdbcDataReader = CREC2.ExecuteReader
            Dim Lettera As String = ""
            Do While REC3.Read
                ' Keys are trimmed codes. Shared rows are read first, so a company row for the
                ' same code replaces the shared value.
                Hash((REC3("CODICE") & "").trim) = (REC3("VALORE") & "").trim
            Loop
            REC3.Close()
            End Using

            ' The table holds one entry per distinct trimmed code.
            Return Hash
        Catch Err As Exception
            Call Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' An ERRORE from the inner overload is turned into an exception here, so an extra record
    ''' naming the table is logged before ERRORE is returned.
    ''' </summary>
    Public Function ControllaPresenzaConfigDataCons(ByVal NomeTabella As String) As TelnoVan.TelnoVan.stResult
        Dim DBData As New Odbc.OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()
            Dim Result As TelnoVan.TelnoVan.stResult = ControllaPresenzaConfigDataCons(DBData, Nothing, NomeTabella)
            If Result = TelnoVan.TelnoVan.stResult.ERRORE Then Throw New Exception("er_ControllaPresenzaConfigDataCons " & NomeTabella)
            DBData.Close()
            Return Result
        Catch Err As Exception
            Call Utility.LogRecord(Err, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.ERRORE
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function ControllaPresenzaConfigDataCons(ByRef DBData As Odbc.OdbcConnection, ByVal NomeTabella As String) As TelnoVan.TelnoVan.stResult
        Try
            Return ControllaPresenzaConfigDataCons(DBData, Nothing, NomeTabella)
        Catch Err As Exception
            Call Utility.LogRecord(Err, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.ERRORE
        End Try
    End Function
    Public Function ControllaPresenzaConfigDataCons(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal NomeTabella As String) As TelnoVan.TelnoVan.stResult
        Try
            ' The company and status filter comes from Utility.SQL_DittaStato. NOMETABELLA is the
            ' only positional parameter added, so that fragment must contain no ? markers.
            Dim SQL As String = "SELECT COUNT(*) FROM pw_setdtconsord WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND NOMETABELLA=?"
            ' A Nothing transaction is accepted here, so this overload does not need the branch
            ' used by the pw_confcoge queries.
            Dim CREC As New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
            CREC.Parameters.AddWithValue("@NOMETABELLA", NomeTabella & "")
            ' Any matching row gives TROVATO. The scalar is compared with 0 through late binding.
            If CREC.ExecuteScalar > 0 Then
                Return TelnoVan.TelnoVan.stResult.TROVATO
            Else
                Return TelnoVan.TelnoVan.stResult.NONTROVATO
            End If
        Catch Err As Exception
            Call Utility.LogRecord(Err, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.ERRORE
        End Try
    End Function
    'Calcolo la data consegna in base alle configurazioni che sono in tabella
    Public Function CalcolaDataCons(ByVal NomeTabella As String, ByVal DataInsRiga As Integer, ByVal DataConsRich As Integer, ByVal Magazzino As String, ByVal Prodotto As String, ByVal quantita As Decimal, ByRef PresenteConfig As Boolean, Optional ByVal ChiaveRigaImpegnoVendita As Integer = 0, Optional ByRef QtaDispo As Decimal = 0, Optional ByRef DataPrimaDispo As Integer = 0) As Integer
        ' PresenteConfig, QtaDispo and DataPrimaDispo are ByRef and passed straight through, so
        ' the caller receives whatever the transaction overload sets. A failure returns 0 as the
        ' date.
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            CalcolaDataCons = CalcolaDataCons(DBData, Nothing, NomeTabella, DataInsRiga, DataConsRich, Magazzino, Prodotto, quantita, PresenteConfig, ChiaveRigaImpegnoVendita, QtaDispo, DataPrimaDispo)
            DBData.Close()
        Catch Err As Exception
            Call Utility.LogRecord(Err, Login.Utente)
            Return 0
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' The caller owns this connection, and it stays open afterwards. A failure here also returns
    ''' 0.
    ''' </summary>
    Public Function CalcolaDataCons(ByRef DBdata As Odbc.OdbcConnection, ByVal NomeTabella As String, ByVal DataInsRiga As Integer, ByVal DataConsRich As Integer, ByVal Magazzino As String, ByVal Prodotto As String, ByVal quantita As Decimal, ByRef PresenteConfig As Boolean, Optional ByVal ChiaveRigaImpegnoVendita As Integer = 0, Optional ByRef QtaDispo As Decimal = 0, Optional ByRef DataPrimaDispo As Integer = 0) As Integer
        Try
            Return CalcolaDataCons(DBdata, Nothing, NomeTabella, DataInsRiga, DataConsRich, Magazzino, Prodotto, quantita, PresenteConfig, ChiaveRigaImpegnoVendita, QtaDispo, DataPrimaDispo)
        Catch Err As Exception
            Call Utility.LogRecord(Err, Login.Utente)
            Return 0
        End Try
    End Function

#Region "Oggetti condivisi con altre parti [Astratti]"
#End Region
#Region "Funzioni condivise con altre parti [Astratti]"
#End Region
End Class
