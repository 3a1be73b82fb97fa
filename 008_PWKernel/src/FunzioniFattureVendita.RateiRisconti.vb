' Reads and writes the rows of table dt_fatven_ratris that belong to sales invoices, and reads one
' EsenzioneConaiFTVE row by key. Each operation comes in layers. A public entry point opens its
' own connection from Login.DBAziendaString; for writes it also begins a transaction, commits on
' success and rolls back on failure. Overloads that take an open connection and an optional
' transaction let several steps share one unit of work, as the modify path does when it deletes
' and then inserts. Errors are logged through Utility.LogRecord and turned into return values
' (Nothing, -1 or False), so callers must check results instead of catching exceptions.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.IO
Imports Siberix.ReportWriter

Partial Public Class FunzioniFattureVendita

#Region " Rateo Risconto "

    ''' <summary>
    ''' Copies the columns of the DataRow the enumerator currently points at, so the caller must
    ''' already have called MoveNext successfully. Any conversion failure, such as CInt on a DBNull
    ''' CHIAVE, is logged and returns Nothing instead of throwing, so a list built from this method
    ''' can contain Nothing entries.
    ''' </summary>
    Private Function RiempiStrutturaRateoRiscontoFatVen(ByVal RigheDati As System.Collections.IEnumerator) As RateoRiscontoFatVen
        Try
            Dim RigaRateoRiscontoFatVen As New RateoRiscontoFatVen

            RigaRateoRiscontoFatVen.Chiave = CInt(RigheDati.Current("CHIAVE"))
            RigaRateoRiscontoFatVen.KFatt = CInt(RigheDati.Current("KFATTURA"))
            ' The integer TIPO column is cast straight to the enum; CType does not check it, so a
            ' stored value with no matching enum member passes through unchanged.
            RigaRateoRiscontoFatVen.Tipo = CType(RigheDati.Current("TIPO"), FunzioniContabilita.TipoRateoRisconto)
            RigaRateoRiscontoFatVen.Conto = RigheDati.Current("CONTO")
            ' Competence dates are kept as integers, not Date values, matching the integer
            ' parameters used on insert.
            RigaRateoRiscontoFatVen.DataIniComp = CInt(RigheDati.Current("DATAINICOMP"))
            RigaRateoRiscontoFatVen.DataFineComp = CInt(RigheDati.Current("DATAFINECOMP"))
            RigaRateoRiscontoFatVen.Valuta = RigheDati.Current("VALUTA")
            RigaRateoRiscontoFatVen.Cambio = CDec(RigheDati.Current("CAMBIO"))
            RigaRateoRiscontoFatVen.Importo = CDec(RigheDati.Current("IMPORTO"))
            RigaRateoRiscontoFatVen.ImportoVA = CDec(RigheDati.Current("IMPORTOVA"))
            RigaRateoRiscontoFatVen.Descrizione = RigheDati.Current("DESCRIZIONE")
            RigaRateoRiscontoFatVen.UsaAnalitica = CBool(RigheDati.Current("ANALITICA"))

            Return RigaRateoRiscontoFatVen

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens and closes its own connection without a transaction. If an exception skips the early
    ''' Close, the Finally block still closes the connection.
    ''' </summary>
    Public Function RecuperaRateoRisconto(ByVal Chiave As Integer) As RateoRiscontoFatVen
        Dim DBdata As New Odbc.OdbcConnection()
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Lista As RateoRiscontoFatVen = RecuperaRateoRisconto(DBdata, Chiave)
            DBdata.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Passes Nothing as the transaction, so the query runs outside any transaction on the given
    ''' connection.
    ''' </summary>
    Public Function RecuperaRateoRisconto(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As RateoRiscontoFatVen
        Try
            Return RecuperaRateoRisconto(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Filters on CHIAVE and on the current company, where rows with a null or empty DITTA match
    ''' every company. The loop keeps only the last row read. When nothing matches, the result is
    ''' the freshly constructed, empty RateoRiscontoFatVen, not Nothing, so Nothing here means only
    ''' that an error occurred.
    ''' </summary>
    Public Function RecuperaRateoRisconto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As RateoRiscontoFatVen
        Try

            Dim RigbRateoRisconto As New RateoRiscontoFatVen
            Dim SelectString As String
            SelectString = "SELECT * FROM dt_fatven_ratris WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?) AND CHIAVE=" & Chiave
            Dim CmdRateoRisconto As Odbc.OdbcCommand
            CmdRateoRisconto = Nothing
            ' An ADO.NET command on a connection with a pending local transaction must be enlisted
            ' in that transaction or it throws, so the transaction is attached whenever one is
            ' supplied.
            If DBdataTran Is Nothing Then
                CmdRateoRisconto = New Odbc.OdbcCommand(SelectString, DBdata)
            Else
                CmdRateoRisconto = New Odbc.OdbcCommand(SelectString, DBdata, DBdataTran)
            End If
            ' ODBC binds ? markers by position, not by name, so this single parameter fills the
            ' one DITTA placeholder. Appending "" turns a Nothing company into an empty string.
            CmdRateoRisconto.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim MyDataAdapter As New Odbc.OdbcDataAdapter(CmdRateoRisconto)
            Dim MyData As New DataTable
            MyDataAdapter.Fill(MyData)
            Dim Iteratore As System.Collections.IEnumerator = MyData.Rows.GetEnumerator
            While Iteratore.MoveNext = True
                RigbRateoRisconto = RiempiStrutturaRateoRiscontoFatVen(Iteratore)
            End While

            Return RigbRateoRisconto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Connection-owning wrapper that returns every row linked to one invoice key.
    ''' </summary>
    Public Function RecuperaListaRateiRiscontiDaKFatt(ByVal KFatt As Integer) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection()
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Lista As ArrayList = RecuperaListaRateiRiscontiDaKFatt(DBdata, KFatt)
            DBdata.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    Public Function RecuperaListaRateiRiscontiDaKFatt(ByRef DBdata As Odbc.OdbcConnection, ByVal KFatt As Integer) As ArrayList
        Try
            Return RecuperaListaRateiRiscontiDaKFatt(DBdata, Nothing, KFatt)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns an empty ArrayList when the invoice has no rows and Nothing only when an error
    ''' occurs. EliminaRateoRiscontroDaKFatt relies on that difference to tell "nothing to delete"
    ''' from failure.
    ''' </summary>
    Public Function RecuperaListaRateiRiscontiDaKFatt(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KFatt As Integer) As ArrayList
        Try
            Dim ListaRigRateoRisconto As New ArrayList
            Dim SelectString As String
            SelectString = "SELECT * FROM dt_fatven_ratris WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?) AND KFATTURA=" & KFatt
            Dim CmdRateoRisconto As Odbc.OdbcCommand
            CmdRateoRisconto = Nothing
            If DBdataTran Is Nothing Then
                CmdRateoRisconto = New Odbc.OdbcCommand(SelectString, DBdata)
            Else
                CmdRateoRisconto = New Odbc.OdbcCommand(SelectString, DBdata, DBdataTran)
            End If
            CmdRateoRisconto.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim MyDataAdapter As New Odbc.OdbcDataAdapter(CmdRateoRisconto)
            Dim MyData As New DataTable
            MyDataAdapter.Fill(MyData)
            Dim Iteratore As System.Collections.IEnumerator = MyData.Rows.GetEnumerator
            While Iteratore.MoveNext = True
                ListaRigRateoRisconto.Add(RiempiStrutturaRateoRiscontoFatVen(Iteratore))
            End While
            Return ListaRigRateoRisconto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the insert in its own transaction and commits only when the returned key is positive.
    ''' A key of 0 or -1 raises an exception, which rolls back and makes the method return -1.
    ''' </summary>
    Public Function InserisciRateoRiscontoFattVen(ByVal KFatt As Integer, ByVal Tipo As FunzioniContabilita.TipoRateoRisconto, ByVal Conto As String, ByVal DataIniComp As Integer, ByVal DataFineComp As Integer, ByVal Valuta As String, ByVal Cambio As Decimal, ByVal Importo As Decimal, ByVal ImportoVA As Decimal, ByVal Descrizione As String, ByVal UsaAnalitica As Boolean) As Integer
        Dim DBdata As New Odbc.OdbcConnection()
        Dim DBdataTransaction As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTransaction = DBdata.BeginTransaction

            Dim Chiave As Integer = InserisciRateoRiscontoFattVen(DBdata, DBdataTransaction, KFatt, Tipo, Conto, DataIniComp, DataFineComp, Valuta, Cambio, Importo, ImportoVA, Descrizione, UsaAnalitica)
            If Chiave <= 0 Then
                Throw New Exception("er_InserisciRateoRiscontoFattVen_" & KFatt)
            End If

            DBdataTransaction.Commit()

            DBdata.Close()

            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTransaction Is Nothing = False Then
                DBdataTransaction.Rollback()
            End If
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Inserts one row and returns its new CHIAVE, 0 if the key cannot be read back, or -1 on any
    ''' error, including an invalid license, which is checked before any SQL runs.
    ''' </summary>
    Public Function InserisciRateoRiscontoFattVen(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KFatt As Integer, ByVal Tipo As FunzioniContabilita.TipoRateoRisconto, ByVal Conto As String, ByVal DataIniComp As Integer, ByVal DataFineComp As Integer, ByVal Valuta As String, ByVal Cambio As Decimal, ByVal Importo As Decimal, ByVal ImportoVA As Decimal, ByVal Descrizione As String, ByVal UsaAnalitica As Boolean) As Integer
        Try
            If Login.validLicense = False Then
                Throw New Exception("er_validLicense")
            End If
            Dim SQLStr As String
            Dim cmd As Odbc.OdbcCommand

            ' The three ? markers fill USERINUSE, PWUTENTE and PWPROGRAMMA in that order. This is
            ' the same order in which the parameters are added below, which ODBC positional
            ' binding requires.
            SQLStr = "INSERT INTO dt_fatven_ratris (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,KFATTURA,TIPO,CONTO,DATAINICOMP,DATAFINECOMP,VALUTA,CAMBIO,IMPORTO,IMPORTOVA,DESCRIZIONE,ANALITICA)"
            SQLStr = SQLStr & " VALUES(0,?,'', CURRENT_TIMESTAMP,?,?,"
            SQLStr = SQLStr & "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.NotAllowed) & "','',"
            ' The new key is one more than the largest CHIAVE in the whole table, across every
            ' company, or 1 when the table is empty. For example, if the current maximum is 41,
            ' the new row gets 42.
            SQLStr = SQLStr & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_fatven_ratris AS NEWK),"
            SQLStr = SQLStr & KFatt & ","
            SQLStr = SQLStr & Tipo & ","
            SQLStr = SQLStr & "'" & Utility.ValidateString(Conto, TelnoVan.TelnoVan.MatchType.NotAllowed) & "',"
            SQLStr = SQLStr & DataIniComp & ","
            SQLStr = SQLStr & DataFineComp & ","
            SQLStr = SQLStr & "'" & Utility.ValidateString(Valuta, TelnoVan.TelnoVan.MatchType.NotAllowed) & "',"
            ' Cambio is rounded to 6 decimals and the amounts to 2. The comma is replaced so that
            ' cultures with a comma decimal separator still produce a SQL numeric literal:
            ' 1,2345678 becomes 1,234568 and then 1.234568.
            SQLStr = SQLStr & System.Math.Round(Cambio, 6).ToString.Replace(",", ".") & ","
            SQLStr = SQLStr & System.Math.Round(Importo, 2).ToString.Replace(",", ".") & ","
            SQLStr = SQLStr & System.Math.Round(ImportoVA, 2).ToString.Replace(",", ".") & ","
            SQLStr = SQLStr & "'" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.NotAllowed) & "',"
            SQLStr = SQLStr & Utility.Convert_BooleanToInt(UsaAnalitica) & ")"
            cmd = New Odbc.OdbcCommand(SQLStr, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")

            ' Exactly one affected row counts as success; any other count raises an exception.
            If cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciRateoRiscontoFattFor_" & KFatt)
            End If


            ' Reads back the highest CHIAVE among rows stamped with this session's ID in
            ' USERINUSE. Because the new key was just set to the table maximum plus one inside the
            ' same transaction, this is normally the row inserted above.
            Dim MaxChiave As Integer
            MaxChiave = 0
            SQLStr = "SELECT MAX(CHIAVE) FROM dt_fatven_ratris WHERE USERINUSE=?"
            cmd = New Odbc.OdbcCommand(SQLStr, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            ' Concatenating with "" turns a null scalar into an empty string, which leaves
            ' MaxChiave at 0. Both wrappers treat a result of 0 or less as failure.
            Dim MaxChiaveStr As String = cmd.ExecuteScalar & ""
            If MaxChiaveStr <> "" Then MaxChiave = Integer.Parse(MaxChiaveStr)

            Return MaxChiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Replaces an invoice's rows in one transaction. If the delete succeeds but the insert fails,
    ''' the rollback restores the deleted rows.
    ''' </summary>
    Public Function ModificaRateoRiscontoFattVen(ByVal KFattura As Integer, ByVal Tipo As FunzioniContabilita.TipoRateoRisconto, ByVal Conto As String, ByVal DataIniComp As Integer, ByVal DataFineComp As Integer, ByVal Valuta As String, ByVal Cambio As Decimal, ByVal Importo As Decimal, ByVal ImportoVA As Decimal, ByVal Descrizione As String, ByVal UsaAnalitica As Boolean) As Boolean
        Dim DBdata As New Odbc.OdbcConnection()
        Dim DBdataTransaction As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTransaction = DBdata.BeginTransaction

            If ModificaRateoRiscontoFattVen(DBdata, DBdataTransaction, KFattura, Tipo, Conto, DataIniComp, DataFineComp, Valuta, Cambio, Importo, ImportoVA, Descrizione, UsaAnalitica) = False Then
                Throw New Exception("er_ModificaRateoRiscontoFattFor_" & KFattura)
            End If

            DBdataTransaction.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTransaction Is Nothing = False Then
                DBdataTransaction.Rollback()
            End If
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' KFattura identifies the invoice, not a single row. Every row of the invoice is deleted and
    ''' then exactly one new row is inserted with a new CHIAVE, so an invoice that had several rows
    ''' ends with one. The delete must succeed before the insert is attempted. Any failure returns
    ''' False and leaves the rollback to the caller's transaction.
    ''' </summary>
    Public Function ModificaRateoRiscontoFattVen(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KFattura As Integer, ByVal Tipo As FunzioniContabilita.TipoRateoRisconto, ByVal Conto As String, ByVal DataIniComp As Integer, ByVal DataFineComp As Integer, ByVal Valuta As String, ByVal Cambio As Decimal, ByVal Importo As Decimal, ByVal ImportoVA As Decimal, ByVal Descrizione As String, ByVal UsaAnalitica As Boolean) As Boolean
        Try

            If EliminaRateoRiscontroDaKFatt(DBdata, DBdataTran, KFattura) = False Then
                Throw New Exception("er_EliminaRateoRiscontroDaKFatt_" & KFattura)
            End If

            Dim Chiave As Integer = InserisciRateoRiscontoFattVen(DBdata, DBdataTran, KFattura, Tipo, Conto, DataIniComp, DataFineComp, Valuta, Cambio, Importo, ImportoVA, Descrizione, UsaAnalitica)
            If Chiave <= 0 Then
                Throw New Exception("er_InserisciRateoRiscontoFattVen_" & KFattura)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one row by key inside its own transaction, committing only when the inner delete
    ''' reports success.
    ''' </summary>
    Public Function EliminaRateoRiscontro(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection()
        Dim DBdataTransaction As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTransaction = DBdata.BeginTransaction

            If EliminaRateoRiscontro(DBdata, DBdataTransaction, Chiave) = False Then
                Throw New Exception("er_EliminaRateoRiscontro_" & Chiave)
            End If

            DBdataTransaction.Commit()

            DBdata.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTransaction Is Nothing = False Then
                DBdataTransaction.Rollback()
            End If
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Builds a single CHIAVE filter for Utility.DeleteRecord. Only a negative result counts as
    ''' failure; any other result returns True.
    ''' </summary>
    Public Function EliminaRateoRiscontro(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try

            Dim SqlFiltroStr As New System.Collections.Specialized.StringCollection
            SqlFiltroStr.Add("CHIAVE=" & Chiave)
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_fatven_ratris", SqlFiltroStr, True) < 0 Then
                Throw New Exception("er_DeleteRecord")
            Else
                Return True
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Connection- and transaction-owning wrapper around the per-invoice delete, so that all of an
    ''' invoice's rows go or none do.
    ''' </summary>
    Public Function EliminaRateoRiscontroDaKFatt(ByVal KFatt As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection()
        Dim DBdataTransaction As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTransaction = DBdata.BeginTransaction

            If EliminaRateoRiscontroDaKFatt(DBdata, DBdataTransaction, KFatt) = False Then
                Throw New Exception("er_EliminaRateoRiscontroKFatt_" & KFatt)
            End If

            DBdataTransaction.Commit()

            DBdata.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTransaction Is Nothing = False Then
                DBdataTransaction.Rollback()
            End If
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' If the lookup returns an empty list, nothing is deleted and True is returned. If the lookup
    ''' fails and returns Nothing, False is returned.
    ''' </summary>
    Public Function EliminaRateoRiscontroDaKFatt(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KFatt As Integer) As Boolean

        ' Rows are found with the same connection and transaction, so the lookup sees changes not
        ' yet committed. They are then deleted one key at a time. The first failing delete stops
        ' the loop, and earlier deletes are undone only if the caller rolls back.
        Try

            Dim ListaRateiRisconti As ArrayList
            ListaRateiRisconti = RecuperaListaRateiRiscontiDaKFatt(DBdata, DBdataTran, KFatt)
            If ListaRateiRisconti Is Nothing Then
                Throw New Exception("er_RecuperaListaRateiRiscontiDaKFatt_" & KFatt)
            End If
            If ListaRateiRisconti Is Nothing = False AndAlso ListaRateiRisconti.Count > 0 Then
                ' If the list holds a Nothing entry from a failed row fill, reading RR.Chiave
                ' raises an exception, which is caught, logged and reported as False.
                For Each RR As RateoRiscontoFatVen In ListaRateiRisconti
                    If EliminaRateoRiscontro(DBdata, DBdataTran, RR.Chiave) = False Then
                        Throw New Exception("er_EliminaRateoRiscontro_" & RR.Chiave)
                    End If
                Next
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes a caller-supplied list of rows in one transaction, so either every listed key is
    ''' removed or the rollback restores them all.
    ''' </summary>
    Public Function EliminaRateoRiscontroDaLista(ByVal ListaRateiRisconti As ArrayList) As Boolean
        Dim DBdata As New Odbc.OdbcConnection()
        Dim DBdataTransaction As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTransaction = DBdata.BeginTransaction

            If EliminaRateoRiscontroDaLista(DBdata, DBdataTransaction, ListaRateiRisconti) = False Then
                Throw New Exception("er_EliminaRateoRiscontroDaLista")
            End If

            DBdataTransaction.Commit()

            DBdata.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTransaction Is Nothing = False Then
                DBdataTransaction.Rollback()
            End If
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' A Nothing or empty list deletes nothing and returns True. Each element must be a
    ''' RateoRiscontoFatVen; any other element type makes the For Each cast throw, which is logged
    ''' and returns False. Only the Chiave of each element is used.
    ''' </summary>
    Public Function EliminaRateoRiscontroDaLista(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ListaRateiRisconti As ArrayList) As Boolean

        Try
            If ListaRateiRisconti Is Nothing = False AndAlso ListaRateiRisconti.Count > 0 Then
                For Each RR As RateoRiscontoFatVen In ListaRateiRisconti
                    If EliminaRateoRiscontro(DBdata, DBdataTran, RR.Chiave) = False Then
                        Throw New Exception("er_EliminaRateoRiscontro_" & RR.Chiave)
                    End If
                Next
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region " Esenzione Conai "

    ''' <summary>
    ''' Same pattern as the row filler above. Note that the ELEMENTO column fills the Cliente field,
    ''' and any conversion failure is logged and returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaEsenzioneConai(ByVal RigheDati As System.Collections.IEnumerator) As EsenzioneConaiFTVE
        Try
            Dim RigaEsenzioneConai As New EsenzioneConaiFTVE

            RigaEsenzioneConai.Chiave = CInt(RigheDati.Current("CHIAVE"))
            RigaEsenzioneConai.ChiaveFattura = CInt(RigheDati.Current("CHIAVEFATTURA"))
            RigaEsenzioneConai.ChiaveRigaFattura = CInt(RigheDati.Current("CHIAVERIGAFATTURA"))
            RigaEsenzioneConai.Cliente = RigheDati.Current("ELEMENTO")
            RigaEsenzioneConai.ClasseConai = RigheDati.Current("CLASSECONAI")
            RigaEsenzioneConai.PercEsenzione = CDec(RigheDati.Current("PERCESENZIONE"))
            RigaEsenzioneConai.PesoConai = CDec(RigheDati.Current("PESOCONAI"))
            RigaEsenzioneConai.ValoreNetto = CDec(RigheDati.Current("VALORENETTO"))
            RigaEsenzioneConai.ValoreTotale = CDec(RigheDati.Current("VALORETOTALE"))
            RigaEsenzioneConai.ValoreTotaleValuta = CDec(RigheDati.Current("VALORETOTALEVALUTA"))
            RigaEsenzioneConai.CodiceVoceSpesa = RigheDati.Current("CODICEVOCESPESA")
            RigaEsenzioneConai.Cambio = CDec(RigheDati.Current("CAMBIO"))

            Return RigaEsenzioneConai

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection and passes a Nothing transaction to the three-argument overload, so
    ''' the read runs outside any transaction. The Finally block closes the connection if an
    ''' exception skipped the early Close.
    ''' </summary>
    Public Function RecuperaEsenzioneConai(ByVal Chiave As Integer) As EsenzioneConaiFTVE
        Dim DBdata As New Odbc.OdbcConnection()
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim EsenzioneConai As EsenzioneConaiFTVE
            Dim DBdataTransaction As Odbc.OdbcTransaction = Nothing
            EsenzioneConai = RecuperaEsenzioneConai(DBdata, DBdataTransaction, Chiave)
            DBdata.Close()
            Return EsenzioneConai
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

#End Region

End Class
