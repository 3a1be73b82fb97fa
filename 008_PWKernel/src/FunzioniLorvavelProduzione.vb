' Manages production weighing labels and label logo attachments in the company database over ODBC,
' and copies label weights into table PESAT00W on a second connection. Each public operation comes
' in two overloads: one opens its own connections (and transactions when it writes), calls the
' overload that takes open connections, then commits or rolls back. The other overload does the
' SQL work inside the caller's transaction, so several steps can be combined under one commit.
' Every method catches its errors, passes them to Utility.LogRecord with the current user, and
' returns -1, False or a default structure, which the outer overloads check before committing.
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports Ionic.Zip

Public Class FunzioniLorvavelProduzione

    ''' <summary>
    ''' Supplies the user name for logging and audit columns, the company code, the application name
    ''' and the connection strings used by the methods below.
    ''' </summary>
    Private ReadOnly Login As StrutturaLogin
    ''' <summary>
    ''' Built from Login in the constructor. Every catch block sends its exception to LogRecord on
    ''' this instance, and the SQL builders use its ValidateString, DecryptData and DeleteRecord.
    ''' </summary>
    Private ReadOnly Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' One row of airp_label as read back by RecuperaRigaEtichetta; only these five of the table's
    ''' columns are kept.
    ''' </summary>
    Public Structure RigaEtichetta
        Public Chiave As Integer
        Public ChiaveOrdine As Integer
        Public IdPesata As String
        Public ProgressivoInterno As Integer
        Public Peso As Decimal
    End Structure

    ''' <summary>
    ''' Link between a product family and the document archived for it as a label logo, as stored in
    ''' airp_loghi.
    ''' </summary>
    Public Structure Allegato
        Public Famiglia As String
        Public CodiceDocumento As Integer
    End Structure

    Public Sub New(LoginValue As StrutturaLogin)
        Login = LoginValue
        ' Login is assigned first because the helper is constructed from the same login.
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    ''' <summary>
    ''' Copies the reader's current row into a RigaEtichetta, converting each column implicitly from
    ''' Object, so the caller must already have called Read. A column that cannot be converted
    ''' raises an error that is logged, and the function then falls out of the Try and returns the
    ''' default structure with Chiave 0.
    ''' </summary>
    Private Function RiempiStrutturaRigaEtichetta(ByRef DBRead As OdbcDataReader) As FunzioniLorvavelProduzione.RigaEtichetta
        Try
            Dim RecordToReturn As RigaEtichetta
            RecordToReturn = New RigaEtichetta With {.Chiave = DBRead("CHIAVE"),
                                                     .ChiaveOrdine = DBRead("CHIAVEORDINE"),
                                                     .IdPesata = DBRead("IDPESATA"),
                                                     .ProgressivoInterno = DBRead("PROGRESSIVOINTERNO"),
                                                     .Peso = DBRead("PESO")}
            Return RecordToReturn
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection, delegates to the overload below and closes it. On any error the
    ''' exception is logged and the default structure is returned.
    ''' </summary>
    Public Function RecuperaRigaEtichetta(ByVal Chiave As String) As RigaEtichetta
        Dim DBAzienda As New OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            Dim RecordToReturn As RigaEtichetta = RecuperaRigaEtichetta(DBAzienda, Chiave)
            DBAzienda.Close()
            Return RecordToReturn
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        Finally
            ' State is a ConnectionState whose Closed value is 0, so any non-zero state counts as
            ' True and the connection is closed here if the Try left it open after an error.
            If DBAzienda.State Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs on the caller's open connection without a transaction. Each matching row overwrites the
    ''' previous result, so with several rows the last one read wins; with none the result stays
    ''' Nothing, a RigaEtichetta with Chiave 0 and IdPesata Nothing.
    ''' </summary>
    Public Function RecuperaRigaEtichetta(ByRef DBdata As OdbcConnection, Chiave As String) As RigaEtichetta
        Try
            Dim RecordToReturn As RigaEtichetta = Nothing
            Dim SQLString As String = "SELECT * FROM airp_label WHERE CHIAVE=?"
            Dim DBCmd As New OdbcCommand(SQLString, DBdata)
            ' ODBC binds ? placeholders by position, so the parameter name is only a label; a
            ' Nothing key is sent as an empty string.
            DBCmd.Parameters.AddWithValue("@CHIAVE", If(Chiave, ""))
            Dim DBRead As OdbcDataReader = DBCmd.ExecuteReader()
            While DBRead.Read
                RecordToReturn = RiempiStrutturaRigaEtichetta(DBRead)
            End While
            DBRead.Close()
            Return RecordToReturn
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Function


    ''' <summary>
    ''' Wraps the transactional overload in its own connection and transaction. The inner overload
    ''' catches its own errors and returns -1, so the check below turns that result into an
    ''' exception that reaches the rollback. The counter update, the new label and the order
    ''' quantity increment are therefore committed together or not at all, and ChiavePesata receives
    ''' the new label key.
    ''' </summary>
    Public Function InserisciEtichetta(ChiaveOrdine As String, Peso As Decimal, ByRef ChiavePesata As Integer) As Integer
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction()
            Dim ChiaveEtichetta As Integer = InserisciEtichetta(DBAzienda, DBAziendaTran, ChiaveOrdine, Peso, ChiavePesata)
            If ChiaveEtichetta <= 0 Then Throw New Exception("er_InserisciEtichetta")
            DBAziendaTran.Commit()
            DBAzienda.Close()
            Return ChiaveEtichetta
        Catch Ex As Exception
            ' DBAziendaTran is still Nothing only if Open or BeginTransaction failed, in which
            ' case there is nothing to roll back.
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            Utility.LogRecord(Ex, Login.Utente)
            Return -1
        Finally
            If DBAzienda.State Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Must run inside DBdataTran. It reads and advances the shared label counter, inserts the
    ''' label, then updates the counter and the order, and leaves the commit or rollback of all of
    ''' it to the caller. It returns the new CHIAVE, also written to ChiavePesata, or -1 on any
    ''' error.
    ''' </summary>
    Public Function InserisciEtichetta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveOrdine As String, Peso As Decimal, ByRef ChiavePesata As Integer) As Integer
        Try
            ' FOR UPDATE locks the counter row until the transaction ends, so two concurrent
            ' inserts cannot read the same IDPESATA and hand out the same identifier.
            Dim SQLString As String = "SELECT IDPESATA FROM airp_idpesata FOR UPDATE"
            Dim DBCMD As New OdbcCommand(SQLString, DBdata, DBdataTran)
            Dim PrgIDPesata As String = DBCMD.ExecuteScalar()
            ' The identifier is one letter followed by four digits, for example A0041: the letter
            ' is kept and the digits are parsed as a number.
            Dim ActualLetter As String = PrgIDPesata.Substring(0, 1)
            Dim ActualNumber As Integer = Integer.Parse(PrgIDPesata.Substring(1, 4))
            Dim NewPrg As String = ""
            ' Rollover: when the number would reach 10000 the series moves to the next letter at
            ' 0000, so C9999 becomes D0000, and Z9999 wraps round to A0000.
            If ActualNumber + 1 = 10000 Then
                Select Case ActualLetter
                    Case "A"
                        NewPrg = "B0000"
                        Exit Select
                    Case "B"
                        NewPrg = "C0000"
                        Exit Select
                    Case "C"
                        NewPrg = "D0000"
                        Exit Select
                    Case "D"
                        NewPrg = "E0000"
                        Exit Select
                    Case "E"
                        NewPrg = "F0000"
                        Exit Select
                    Case "F"
                        NewPrg = "G0000"
                        Exit Select
                    Case "G"
                        NewPrg = "H0000"
                        Exit Select
                    Case "H"
                        NewPrg = "I0000"
                        Exit Select
                    Case "I"
                        NewPrg = "J0000"
                        Exit Select
                    Case "J"
                        NewPrg = "K0000"
                        Exit Select
                    Case "K"
                        NewPrg = "L0000"
                        Exit Select
                    Case "L"
                        NewPrg = "M0000"
                        Exit Select
                    Case "M"
                        NewPrg = "N0000"
                        Exit Select
                    Case "N"
                        NewPrg = "O0000"
                        Exit Select
                    Case "O"
                        NewPrg = "P0000"
                        Exit Select
                    Case "P"
                        NewPrg = "Q0000"
                        Exit Select
                    Case "Q"
                        NewPrg = "R0000"
                        Exit Select
                    Case "R"
                        NewPrg = "S0000"
                        Exit Select
                    Case "S"
                        NewPrg = "T0000"
                        Exit Select
                    Case "T"
                        NewPrg = "U0000"
                        Exit Select
                    Case "U"
                        NewPrg = "V0000"
                        Exit Select
                    Case "V"
                        NewPrg = "W0000"
                        Exit Select
                    Case "W"
                        NewPrg = "X0000"
                        Exit Select
                    Case "X"
                        NewPrg = "Y0000"
                        Exit Select
                    Case "Y"
                        NewPrg = "Z0000"
                        Exit Select
                    Case "Z"
                        NewPrg = "A0000"
                        Exit Select
                End Select
            Else
                ' Normal case: increment and pad back to four digits, so A0041 becomes A0042 and
                ' A0099 becomes A0100.
                NewPrg = ActualLetter & (ActualNumber + 1).ToString().PadLeft(4, "0")
            End If
            ' PROGRESSIVOINTERNO numbers the labels of one order from 1 upwards: with labels 1 to
            ' 3 already present MAX returns 3 and the new label gets 4.
            SQLString = "SELECT MAX(PROGRESSIVOINTERNO) FROM airp_label WHERE CHIAVEORDINE=?"
            DBCMD = New OdbcCommand(SQLString, DBdata, DBdataTran)
            DBCMD.Parameters.AddWithValue("@CHIAVEORDINE", If(ChiaveOrdine, ""))
            Dim PrgInterno As Object = DBCMD.ExecuteScalar()
            Dim ProgressivoInterno As Integer = 1
            ' MAX over no rows yields DBNull, so an order with no labels yet keeps the default of
            ' 1.
            If PrgInterno IsNot Nothing Then
                If PrgInterno IsNot DBNull.Value Then ProgressivoInterno = PrgInterno + 1
            End If

            ' Only CHIAVEORDINE is a bound parameter. The user, application, company, new
            ' identifier, progressive and weight are embedded as literals, and the descriptive
            ' columns used by manual labels are left empty with MANUALE false.
            SQLString = "INSERT INTO airp_label (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            SQLString &= "CHIAVEORDINE,IDPESATA,PROGRESSIVOINTERNO,PESO,CONFERMATA,DATAORA,"
            SQLString &= "MACCHINA,COMMESSA,ORDINE,CLIENTE,NOTE,UM,QUANTITA,FAMIGLIA,GRAMMATURA,ALTEZZA,LUNGHEZZA,PATELLA,SP1,AC1,AC2,AC3,MANUALE)"
            SQLString &= " VALUES(0,'','',"
            SQLString &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            SQLString &= "'" & Login.Azienda & "','',"
            SQLString &= "?,'" & NewPrg & "',"
            ' Replacing the comma keeps the decimal literal valid SQL under cultures that use a
            ' comma separator, so 12,5 becomes 12.5. DATAORA gets the local time in an invariant
            ' yyyy-MM-dd HH:mm:ss form.
            SQLString &= ProgressivoInterno & ",'" & Peso.ToString.Replace(",", ".") & "','','" & Date.Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            SQLString &= "'','','','','','',0,'','','','','','','','','',false)"

            DBCMD = New OdbcCommand(SQLString, DBdata, DBdataTran)
            DBCMD.Parameters.AddWithValue("@CHIAVEORDINE", If(ChiaveOrdine, ""))
            If DBCMD.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciEtichetta")

            ' Reads back the key of the row just inserted, identified by the new identifier and
            ' the order; MAX picks the highest key should the pair match more than one row.
            SQLString = "SELECT MAX(CHIAVE) FROM airp_label WHERE IDPESATA=? AND CHIAVEORDINE=?"
            DBCMD = New OdbcCommand(SQLString, DBdata, DBdataTran)
            DBCMD.Parameters.AddWithValue("@IDPESATA", NewPrg)
            DBCMD.Parameters.AddWithValue("@CHIAVEORDINE", If(ChiaveOrdine, ""))
            ChiavePesata = DBCMD.ExecuteScalar()

            ' The counter table is updated without a WHERE clause, so it is expected to hold
            ' exactly one row; any other affected count is treated as failure.
            SQLString = "UPDATE airp_idpesata SET IDPESATA='" & NewPrg & "'"
            DBCMD = New OdbcCommand(SQLString, DBdata, DBdataTran)
            If DBCMD.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciEtichetta")

            Dim NumeroArticolo As String = ""
            Dim PrgCommessa As String = ""
            Dim NumOrdCliente As String = ""
            Dim RigaOrdCliente As String = ""
            SQLString = "SELECT * FROM airp_ordprz WHERE CHIAVE=?"
            DBCMD = New OdbcCommand(SQLString, DBdata, DBdataTran)
            DBCMD.Parameters.AddWithValue("@CHIAVE", If(ChiaveOrdine, ""))
            Dim DBDataAdapter As New OdbcDataAdapter(DBCMD)
            Dim DBDataTable As New DataTable
            DBDataAdapter.Fill(DBDataTable)
            For Each DBRow In DBDataTable.Rows
                PrgCommessa = DBRow("COMMESSA")
                NumOrdCliente = DBRow("NUMORDCLIENTE")
                If NumOrdCliente <> "" Then NumOrdCliente = NumOrdCliente.Substring(3, NumOrdCliente.Length - 3)
                RigaOrdCliente = DBRow("RIGAORDCLIENTE")
                NumeroArticolo = DBRow("ARTICOLO")
            Next

            ' Counts one more piece produced on the order. The order row must exist, since zero
            ' affected rows aborts the whole insert.
            SQLString = "UPDATE airp_ordprz SET QUANTITAFATTA=QUANTITAFATTA + 1 WHERE CHIAVE=?"
            DBCMD = New OdbcCommand(SQLString, DBdata, DBdataTran)
            DBCMD.Parameters.AddWithValue("@CHIAVE", If(ChiaveOrdine, ""))
            If DBCMD.ExecuteNonQuery() <> 1 Then Throw New Exception("er_UPDATE")

            Return ChiavePesata
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Inserts a label not tied to a production order: CHIAVEORDINE is 0, PROGRESSIVOINTERNO 1 and
    ''' MANUALE true, and the caller supplies the identifier and all descriptive fields. Runs in the
    ''' caller's transaction and returns the new CHIAVE or -1.
    ''' </summary>
    Public Function InserisciEtichettaManuale(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Peso As Decimal, IDPesata As String, Macchina As String, Commessa As String, Ordine As String, Cliente As String, Note As String, Um As String, Quantita As Decimal, Famiglia As String, Grammatura As String, Altezza As String, Lunghezza As String, Patella As String, Sp1 As String, AC1 As String, AC2 As String, AC3 As String) As Integer
        Try
            Dim SQLString As String = "INSERT INTO airp_label (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            SQLString &= "CHIAVEORDINE,IDPESATA,PROGRESSIVOINTERNO,PESO,CONFERMATA,DATAORA,"
            SQLString &= "MACCHINA,COMMESSA,ORDINE,CLIENTE,NOTE,UM,QUANTITA,FAMIGLIA,GRAMMATURA,ALTEZZA,LUNGHEZZA,PATELLA,SP1,AC1,AC2,AC3,MANUALE)"
            SQLString &= " VALUES(0,'','',"
            SQLString &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            SQLString &= "'" & Login.Azienda & "','',"
            SQLString &= "0,?,"
            SQLString &= "1,'" & Peso.ToString.Replace(",", ".") & "','','" & Date.Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            SQLString &= "?,?,?,"
            ' CLIENTE and NOTE are not bound; they pass through Utility.ValidateString and are
            ' embedded as literals.
            SQLString &= "'" & Utility.ValidateString(Cliente, MatchType.Testo) & "',"
            SQLString &= "'" & Utility.ValidateString(Note, MatchType.Testo) & "',"
            SQLString &= "?,"
            ' QUANTITA is rounded to six decimals and given a point separator, so 2,1234567
            ' becomes 2.123457.
            SQLString &= Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            SQLString &= "?,?,?,?,?,?,?,?,?,true)"

            ' The ? markers are bound by position, so these AddWithValue calls must stay in
            ' placeholder order: IDPESATA, MACCHINA, COMMESSA, ORDINE, UM, then the nine fields
            ' from FAMIGLIA to AC3.
            Dim DBCMD As New OdbcCommand(SQLString, DBdata, DBdataTran)
            DBCMD.Parameters.AddWithValue("@IDPESATA", If(IDPesata, ""))
            DBCMD.Parameters.AddWithValue("@MACCHINA", If(Macchina, ""))
            DBCMD.Parameters.AddWithValue("@COMMESSA", If(Commessa, ""))
            DBCMD.Parameters.AddWithValue("@ORDINE", If(Ordine, ""))
            DBCMD.Parameters.AddWithValue("@UM", If(Um, ""))
            DBCMD.Parameters.AddWithValue("@FAMIGLIA", If(Famiglia, ""))
            DBCMD.Parameters.AddWithValue("@GRAMMATURA", If(Grammatura, ""))
            DBCMD.Parameters.AddWithValue("@ALTEZZA", If(Altezza, ""))
            DBCMD.Parameters.AddWithValue("@LUNGHEZZA", If(Lunghezza, ""))
            DBCMD.Parameters.AddWithValue("@PATELLA", If(Patella, ""))
            DBCMD.Parameters.AddWithValue("@SP1", If(Sp1, ""))
            DBCMD.Parameters.AddWithValue("@AC1", If(AC1, ""))
            DBCMD.Parameters.AddWithValue("@AC2", If(AC2, ""))
            DBCMD.Parameters.AddWithValue("@AC3", If(AC3, ""))
            If DBCMD.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciEtichetta")

            SQLString = "SELECT LAST_INSERT_ID()"
            DBCMD = New OdbcCommand(SQLString, DBdata, DBdataTran)
            Dim NewChiaveRecord As Object = DBCMD.ExecuteScalar()
            Return NewChiaveRecord
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Opens the company connection with a transaction and the second connection without one,
    ''' because the inner overload manages its own transaction on the second database. The label
    ''' confirmations are committed here only after the inner call has already committed the rows
    ''' sent to PESAT00W.
    ''' </summary>
    Public Function InviaAS400(ByVal ChiaveOrdine As String) As Boolean
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Dim DBAs400 As New OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction()
            DBAs400.ConnectionString = Login.DBAzienda2String
            DBAs400.Open()
            If Not InviaAS400(DBAzienda, DBAziendaTran, DBAs400, ChiaveOrdine) Then Throw New Exception("er_InviaAS400")
            DBAziendaTran.Commit()
            DBAzienda.Close()
            DBAs400.Close()
            Return True
        Catch Ex As Exception
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        Finally
            If DBAs400.State Then DBAs400.Close()
            If DBAzienda.State Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Copies each label of the order that is not yet confirmed into PESAT00W, one row per label,
    ''' then marks those labels with CONFERMATA='V' so they are not sent again. The second-database
    ''' inserts run in a transaction opened here and committed last. A failing insert or
    ''' confirmation rolls them back and returns False, leaving the caller to roll back the company
    ''' side.
    ''' </summary>
    Public Function InviaAS400(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBAs400 As OdbcConnection, ByVal ChiaveOrdine As String) As Boolean
        Dim DBAs400Tran As OdbcTransaction = Nothing
        Try
            Dim NumeroArticolo As String = ""
            Dim PrgCommessa As String = ""
            Dim NumOrdCliente As String = ""
            Dim RigaOrdCliente As String = ""
            ' Order fields repeated on each outgoing row; if several order rows match, the last
            ' one read wins.
            Dim SQLString = "SELECT * FROM airp_ordprz WHERE CHIAVE=?"
            Dim DBCMD As New OdbcCommand(SQLString, DBdata, DBdataTran)
            DBCMD.Parameters.AddWithValue("@CHIAVE", If(ChiaveOrdine, ""))
            Dim DBDataAdapter As New OdbcDataAdapter(DBCMD)
            Dim DBDataTable As New DataTable
            DBDataAdapter.Fill(DBDataTable)
            For Each DBRow As DataRow In DBDataTable.Rows
                PrgCommessa = DBRow("COMMESSA")
                NumOrdCliente = DBRow("NUMORDCLIENTE")
                ' The first three characters of the customer order number are dropped, so a value
                ' such as XYZ1234 is sent as 1234.
                If NumOrdCliente <> "" Then NumOrdCliente = NumOrdCliente.Substring(3, NumOrdCliente.Length - 3)
                RigaOrdCliente = DBRow("RIGAORDCLIENTE")
                NumeroArticolo = DBRow("ARTICOLO")
            Next

            ' The selection and the later UPDATE use the same filter, so both address the labels
            ' still pending.
            SQLString = "SELECT * FROM airp_label WHERE CHIAVEORDINE=? AND CONFERMATA<>'V'"
            DBCMD = New OdbcCommand(SQLString, DBdata, DBdataTran)
            DBCMD.Parameters.AddWithValue("@CHIAVEORDINE", If(ChiaveOrdine, ""))
            DBDataAdapter = New OdbcDataAdapter(DBCMD)
            DBDataTable = New DataTable
            DBDataAdapter.Fill(DBDataTable)
            ' The second-database transaction starts only after the company reads. A failure in
            ' those reads leaves DBAs400Tran Nothing, and the catch skips its rollback.
            DBAs400Tran = DBAs400.BeginTransaction()
            For Each DBRow As DataRow In DBDataTable.Rows
                SQLString = "INSERT INTO PESAT00W (PSGRUW,PSNRPW,PSORAW,PSRGAW,PSORCW,PSRGCW,PSPESW,PSPENW,PSPEZW,PSSTAW,PSCCOW,PSDCOW,PSTARW,PSQTVW,PSQALW,PSARTW,PSLINW,PSTURW,PSGMOW,PSDATW,PSTAAW,PSTATW,PSTETW,PSNSCW,PSMAPW,PSOMSW)"
                SQLString &= "VALUES"
                ' Weight is formatted with two decimals and an invariant point, so 12.5 becomes
                ' 12.50. NumOrdCliente and RigaOrdCliente are embedded unquoted as numbers, and
                ' the date as yyyyMMdd.
                SQLString &= "( 0 , 0 , '" & PrgCommessa & "' , 0 , " & NumOrdCliente & " , " & RigaOrdCliente & "  , " & Convert.ToDecimal(DBRow("PESO")).ToString("0.00", System.Globalization.CultureInfo.InvariantCulture) & " , 0 , 1 , '' , '' , '" & DBRow("IDPESATA") & "' , 0 ,  1 , 1 , '' , '' , '' , '' , " & Date.Now.ToString("yyyyMMdd") & " , 0 , 0 , '' , 0 , '' , 0 )"
                DBCMD = New OdbcCommand(SQLString, DBAs400, DBAs400Tran)
                If DBCMD.ExecuteNonQuery() <= 0 Then Throw New Exception("er_as400")
            Next

            SQLString = "UPDATE airp_label SET CONFERMATA='V' WHERE CHIAVEORDINE=? AND CONFERMATA<>'V'"
            DBCMD = New OdbcCommand(SQLString, DBdata, DBdataTran)
            DBCMD.Parameters.AddWithValue("@CHIAVEORDINE", If(ChiaveOrdine, ""))
            ' When no label was pending, no row is updated and this throws, so the call returns
            ' False and nothing is sent.
            If DBCMD.ExecuteNonQuery <= 0 Then Throw New Exception("er_conferma")
            DBAs400Tran.Commit()
            Return True
        Catch Ex As Exception
            If DBAs400Tran IsNot Nothing Then DBAs400Tran.Rollback()
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as RiempiStrutturaRigaEtichetta for the two airp_loghi columns; a conversion
    ''' error is logged and the default Allegato returned.
    ''' </summary>
    Private Function RiempiStrutturaAllegato(ByRef DBRead As OdbcDataReader) As FunzioniLorvavelProduzione.Allegato
        Try
            Dim RecordToReturn As Allegato
            RecordToReturn = New Allegato With {.Famiglia = DBRead("FAMIGLIA"),
                                                .CodiceDocumento = DBRead("CODICEDOCUMENTO")}
            Return RecordToReturn
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection for the lookup. EliminaAllegato also calls this overload, so its
    ''' read happens outside the caller's transaction.
    ''' </summary>
    Public Function RecuperaAllegato(ByVal Famiglia As String) As Allegato
        Dim DBAzienda As New OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            Dim RecordToReturn As Allegato = RecuperaAllegato(DBAzienda, Famiglia)
            DBAzienda.Close()
            Return RecordToReturn
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        Finally
            If DBAzienda.State Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Looks up the logo of the logged-in company for the given family. The last matching row wins,
    ''' and with none the result is an Allegato with CodiceDocumento 0.
    ''' </summary>
    Public Function RecuperaAllegato(ByRef DBdata As OdbcConnection, Famiglia As String) As Allegato
        Try
            Dim RecordToReturn As Allegato = Nothing
            Dim SQLString As String = "SELECT * FROM airp_loghi WHERE DITTA='" & Login.Azienda & "' AND FAMIGLIA=?"
            Dim DBCmd As New OdbcCommand(SQLString, DBdata)
            DBCmd.Parameters.AddWithValue("@FAMIGLIA", If(Famiglia, ""))
            Dim DBRead As OdbcDataReader = DBCmd.ExecuteReader()
            While DBRead.Read
                RecordToReturn = RiempiStrutturaAllegato(DBRead)
            End While
            DBRead.Close()
            Return RecordToReturn
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Function

    ''' <summary>
    ''' Coordinates two databases: the company one for the airp_loghi row and the archive one for
    ''' the stored file. The inner overload must succeed before either transaction is committed.
    ''' </summary>
    Public Function InserisciAllegato(ByVal Famiglia As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Boolean
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction()
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction()
            If Not InserisciAllegato(DBAzienda, DBAziendaTran, DBArchivio, DBArchivioTran, Famiglia, OriginalUploadedFile, FileTemporaneo) Then Throw New Exception("er_InserisciAllegato")
            DBAziendaTran.Commit()
            ' Cleared after its commit so that, if the archive commit then fails, the catch does
            ' not try to roll back a transaction that has already been committed.
            DBAziendaTran = Nothing
            DBArchivioTran.Commit()
            DBAzienda.Close()
            DBArchivio.Close()
            Return True
        Catch Ex As Exception
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        Finally
            If DBAzienda.State Then DBAzienda.Close()
            If DBArchivio.State Then DBArchivio.Close()
        End Try
    End Function


    ''' <summary>
    ''' Saves the uploaded file through FunzioniDocumentale, then records the family link to the
    ''' resulting document code, both inside the caller's two transactions.
    ''' </summary>
    Public Function InserisciAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal Famiglia As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Boolean
        Try
            Dim FunzioniDocumentale As New FunzioniDocumentale(Login)
            Dim TmpString As String = If(OriginalUploadedFile, "")
            ' The extension is taken only if the last dot comes after the last backslash:
            ' C:\img\logo.png gives .png and logo.png as file name, while C:\v.1\logo gives no
            ' extension. A path without a backslash gives index -1, so the whole string becomes
            ' the name.
            Dim FileExt As String = If(TmpString.LastIndexOf(".") > TmpString.LastIndexOf("\"), TmpString.Substring(TmpString.LastIndexOf("."), TmpString.Length - TmpString.LastIndexOf(".")), "")
            Dim OriginalFileName As String = TmpString.ToString.Substring(TmpString.LastIndexOf("\") + 1)

            ' FileTemporaneo is passed through Utility.DecryptData to obtain the path handed to
            ' SalvaFile.
            Dim FilePath As String = Utility.DecryptData(FileTemporaneo)
            ' The extension is passed without its dot and the date as yyyyMMdd; a returned code of
            ' 0 is treated as a failed save.
            Dim CodiceDocumento As Integer = FunzioniDocumentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, OriginalFileName, FilePath, 0, "LogoEtichetta", "LOGOETICHETTA", "", "", "", "", 0, FileExt.Replace(".", ""), Date.Today.ToString("yyyyMMdd"), FunzioniDocumentale.TipoPercorso.Database, 0, "", 0)

            If CodiceDocumento = 0 Then Throw New Exception("er_SalvaFile")
            If Not InserisciRigaAllegato(DBdata, DBdataTran, Famiglia, CodiceDocumento) Then Throw New Exception("er_inserisciallegato")
            Return True
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the airp_loghi row linking the family to the archived document for the logged-in
    ''' company; exactly one row must be inserted.
    ''' </summary>
    Public Function InserisciRigaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Famiglia As String, CodiceDocumento As Integer) As Boolean
        Try
            Dim SQLInsertString As String
            SQLInsertString = "INSERT INTO airp_loghi (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,FAMIGLIA,CODICEDOCUMENTO)"
            SQLInsertString &= " VALUES(0,'','',"
            SQLInsertString &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            SQLInsertString &= "'" & Login.Azienda & "','',"
            SQLInsertString &= "?,"
            SQLInsertString &= CodiceDocumento & ")"
            Dim DBCMD As New OdbcCommand(SQLInsertString, DBdata, DBdataTran)
            DBCMD.Parameters.AddWithValue("@FAMIGLIA", If(Famiglia, ""))
            If DBCMD.ExecuteNonQuery() <> 1 Then Throw New Exception("er_inseriscirigaallegato")
            Return True
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same sequence as InserisciAllegato: both transactions are opened and the inner overload
    ''' runs. The company and archive transactions then commit in that order, with the company
    ''' transaction cleared after its commit for the same reason.
    ''' </summary>
    Public Function EliminaAllegato(ByVal Famiglia As String) As Boolean
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction()
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction()
            If Not EliminaAllegato(DBAzienda, DBAziendaTran, DBArchivio, DBArchivioTran, Famiglia) Then Throw New Exception("er_EliminaAllegato")
            DBAziendaTran.Commit()
            DBAziendaTran = Nothing
            DBArchivioTran.Commit()
            DBAzienda.Close()
            DBArchivio.Close()
            Return True
        Catch Ex As Exception
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        Finally
            If DBAzienda.State Then DBAzienda.Close()
            If DBArchivio.State Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the company's airp_loghi rows for the family and, only if at least one was deleted,
    ''' removes the archived document. When no row exists, nothing is deleted and the call still
    ''' returns True.
    ''' </summary>
    Public Function EliminaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal Famiglia As String) As Boolean
        Try
            ' The document code must be read before the rows are deleted, since afterwards the
            ' link is gone; this read goes through its own connection.
            Dim Allegato As Allegato = Me.RecuperaAllegato(Famiglia)
            Dim RecordWhereCondition As New System.Collections.Specialized.StringCollection
            RecordWhereCondition.Add("DITTA='" & Login.Azienda & "'")
            ' Here the family is embedded as a literal after ValidateString, because DeleteRecord
            ' receives ready-made condition strings rather than bound parameters.
            RecordWhereCondition.Add("FAMIGLIA='" & Utility.ValidateString(Famiglia, MatchType.Testo) & "'")
            If Utility.DeleteRecord(DBdata, DBdataTran, "airp_loghi", RecordWhereCondition, True) > 0 Then
                Dim FunzioniDocumentale As New FunzioniDocumentale(Login)
                If Not FunzioniDocumentale.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Allegato.CodiceDocumento) Then
                    Throw New Exception("er_EliminaFile")
                End If
            End If
            Return True
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
