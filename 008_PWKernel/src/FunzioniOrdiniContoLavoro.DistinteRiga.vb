' Reads and inserts bill-of-materials rows for contract-work orders in table dt_ordter_rows_dis,
' looking them up by their own key, by order line or by order. Each lookup has three overloads.
' One opens its own connection, one takes an open connection, and one takes a connection plus an
' optional transaction; the first two hand over to the third, which runs the SQL and maps each row
' with RiempiStrutturaDistinteRigaOrdineContoLavoro. Failures are logged with Utility.LogRecord
' and returned as Nothing, or as False for the insert.
Imports System.Data.Odbc

Partial Public Class FunzioniOrdiniContoLavoro

#Region "Metodi Pubblici"
    ''' <summary>
    ''' Opens a private connection from Login.DBAziendaString and runs without a transaction. A
    ''' failed Open also ends in Nothing.
    ''' </summary>
    Public Function RecuperaDistintaRigaOrdineContoLavoro(ByVal Chiave As Integer) As DistintaRigaOrdineContoLavoro
        Dim DBdata As New OdbcConnection()
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing
            ' Assigning to the function name sets the result but still lets the Close below run.
            RecuperaDistintaRigaOrdineContoLavoro = RecuperaDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, Chiave)
            DBdata.Close()
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            ' State 0 is ConnectionState.Closed, so this closes only a connection that an
            ' exception left open.
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' The caller owns the connection, and it is left open here. A Nothing transaction makes the
    ''' core overload build a command with no transaction.
    ''' </summary>
    Public Function RecuperaDistintaRigaOrdineContoLavoro(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As DistintaRigaOrdineContoLavoro
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Return RecuperaDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, Chiave)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaDistintaRigaOrdineContoLavoro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As DistintaRigaOrdineContoLavoro
        Try
            Dim Ritorno As DistintaRigaOrdineContoLavoro = Nothing
            ' Chiave is an Integer, so concatenating it yields a plain numeric literal. The LEFT
            ' JOIN keeps a row whose order line is missing, with NUMEROORDINE and DATAORDINE then
            ' null.
            Dim sSQL As String = "SELECT D.*, R.NUMEROORDINE, R.DATAORDINE FROM dt_ordter_rows_dis D LEFT JOIN dt_ordter_rows R ON R.CHIAVE=D.CHIAVERIGAORDINE WHERE D.DITTA=? AND D.CHIAVE=" & Chiave
            Dim DbCom As OdbcCommand = Nothing
            ' When a transaction is given, the command must be enlisted in it to run on that
            ' connection.
            If DBdataTran Is Nothing Then
                DbCom = New OdbcCommand(sSQL, DBdata)
            Else
                DbCom = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            ' ODBC binds by position to the ? marker, so the name "@DITTA" is not used and only
            ' the order of added parameters matters.
            DbCom.Parameters.AddWithValue("@DITTA", Me.Login.Azienda)
            Dim DbAdap As New OdbcDataAdapter(DbCom)
            Dim DBData_table As New DataTable
            DbAdap.Fill(DBData_table)
            ' If several rows match, the last one wins. No match returns Nothing, the same value
            ' an error returns.
            For Each DBData_row As DataRow In DBData_table.Rows
                Ritorno = RiempiStrutturaDistinteRigaOrdineContoLavoro(DBData_row)
            Next
            Return Ritorno
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Passing FiltraProd narrows the result to one product. Otherwise every row of the order line
    ''' is returned.
    ''' </summary>
    Public Function RecuperaDistinteRigaOrdineContoLavoro(ByVal ChiaveRigaOrdine As Integer, Optional ByVal FiltraProd As String = "") As ArrayList
        Dim DBdata As New OdbcConnection()
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing
            RecuperaDistinteRigaOrdineContoLavoro = RecuperaDistinteRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveRigaOrdine, FiltraProd)
            DBdata.Close()
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaDistinteRigaOrdineContoLavoro(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaOrdine As Integer, Optional ByVal FiltraProd As String = "") As ArrayList
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Return RecuperaDistinteRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveRigaOrdine, FiltraProd)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The filter is the order-line key alone, plus the product when one is given.
    ''' </summary>
    Public Function RecuperaDistinteRigaOrdineContoLavoro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaOrdine As Integer, Optional ByVal FiltraProd As String = "") As ArrayList
        Try
            Dim Ritorno As New ArrayList

            Dim sSQL As String = "SELECT * FROM dt_ordter_rows_dis WHERE CHIAVERIGAORDINE=" & ChiaveRigaOrdine
            ' Blank or whitespace-only FiltraProd adds no filter. VB's Trim turns Nothing into "",
            ' so Nothing adds none either.
            If Trim(FiltraProd) <> "" Then
                ' The product is inlined as a quoted literal after Utility.ValidateString. For
                ' example, "ABC" appends AND PRODOTTO='<validated ABC>'.
                sSQL &= " AND PRODOTTO='" & Utility.ValidateString(FiltraProd, TelnoVan.TelnoVan.MatchType.generico) & "'"
            End If

            Dim DbCom As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCom = New OdbcCommand(sSQL, DBdata)
            Else
                DbCom = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            Dim DbAdap As New OdbcDataAdapter(DbCom)
            Dim DBData_table As New DataTable
            DbAdap.Fill(DBData_table)
            For Each DBData_row As DataRow In DBData_table.Rows
                ' No matching rows gives an empty list, while an error gives Nothing, so callers
                ' can tell the two apart.
                Ritorno.Add(RiempiStrutturaDistinteRigaOrdineContoLavoro(DBData_row))
            Next

            Return Ritorno
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Looks up the rows of a whole order rather than of one line.
    ''' </summary>
    Public Function RecuperaDistinteRigaOrdineContoLavoroDaChiaveOrdine(ByVal ChiaveOrdine As Integer) As ArrayList
        Dim DBdata As New OdbcConnection()
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing
            RecuperaDistinteRigaOrdineContoLavoroDaChiaveOrdine = RecuperaDistinteRigaOrdineContoLavoroDaChiaveOrdine(DBdata, DBdataTran, ChiaveOrdine)
            DBdata.Close()
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaDistinteRigaOrdineContoLavoroDaChiaveOrdine(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer) As ArrayList
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Return RecuperaDistinteRigaOrdineContoLavoroDaChiaveOrdine(DBdata, DBdataTran, ChiaveOrdine)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaDistinteRigaOrdineContoLavoroDaChiaveOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As ArrayList
        Try
            Dim Ritorno As New ArrayList

            ' STATO='' keeps only rows with an empty state. Rows with a NULL STATO are excluded
            ' too, because NULL = '' is not true in SQL.
            Dim sSQL As String = "SELECT * FROM dt_ordter_rows_dis WHERE STATO='' AND CHIAVEORDINE=" & ChiaveOrdine
            Dim DbCom As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCom = New OdbcCommand(sSQL, DBdata)
            Else
                DbCom = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            Dim DbAdap As New OdbcDataAdapter(DbCom)
            Dim DBData_table As New DataTable
            DbAdap.Fill(DBData_table)
            For Each DBData_row As DataRow In DBData_table.Rows
                Ritorno.Add(RiempiStrutturaDistinteRigaOrdineContoLavoro(DBData_row))
            Next

            Return Ritorno
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Two connections are opened. DBdata carries the transaction, and DBdata2 is opened without
    ''' one and passed first to the inner overload.
    ''' </summary>
    Public Function InserisciDistintaRigaOrdineContoLavoro(ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal ProdottoOrigine As String, ByVal UnitaMisuraOrigine As String, ByVal QuantitaNecessaria As Double, ByVal CodiceCommessa As String, ByVal Magazzino As String, ByVal LineaProduzione As String, ByVal DataConsegna As Integer, ByVal UtilizzaSeStessoPerDistinta As Boolean) As Boolean
        Dim DBdata As New OdbcConnection()
        Dim TRANdata As OdbcTransaction = Nothing
        Dim DBdata2 As New OdbcConnection()
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            TRANdata = DBdata.BeginTransaction

            DBdata2.ConnectionString = Me.Login.DBAziendaString
            DBdata2.Open()

            ' An inner False is turned into an exception so the Catch block rolls back whatever
            ' the transaction already wrote.
            If InserisciDistintaRigaOrdineContoLavoro(DBdata2, DBdata, TRANdata, ChiaveOrdine, ChiaveRigaOrdine, ProdottoOrigine, UnitaMisuraOrigine, QuantitaNecessaria, CodiceCommessa, Magazzino, LineaProduzione, DataConsegna, UtilizzaSeStessoPerDistinta) = False Then Throw New Exception("er_InserisciDistintaRigaOrdineContoLavoro")
            ' Commit must come before Close, because closing with a pending transaction discards
            ' its work.
            TRANdata.Commit()
            DBdata.Close()

            DBdata2.Close()


            Return True
        Catch Err As Exception
            ' TRANdata is still Nothing if Open or BeginTransaction failed, so there is then
            ' nothing to roll back.
            If Not TRANdata Is Nothing Then TRANdata.Rollback()
            Utility.LogRecord(Err, Login.Utente)
            Return False
        Finally
            ' Both connections are closed on every path, including after a rollback.
            If DBdata.State <> 0 Then DBdata.Close()
            If DBdata2.State <> 0 Then DBdata2.Close()
        End Try
    End Function

#End Region	
End Class
