' Reads, checks, inserts, updates and deletes the quality-control level rows kept per product and
' supplier in table an_prod_coqu_lf. Each operation comes in layers: a short overload opens its
' own connection from Login.DBAziendaString, and for writes a transaction that it commits or rolls
' back. It then delegates to an overload that works on a caller's already open connection and
' optional transaction. Every query sees only rows whose DITTA is null, empty or equal to
' Login.Azienda, and binds its "?" placeholders strictly in order through AggiungiParametro.
' Failures are logged through Utility.LogRecord and reported as Nothing or False instead of being
' thrown.
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports TelnoVan.TelnoVan
Imports Ionic.Zip
Imports FileManager
Imports System.IO
Imports System.Web
Partial Public Class FunzioniProdotti
#Region "Funzioni di gestione del Controllo della Qualita"


#Region "General Function"


#Region "Function for table 'an_prod_coqu_lf'"
    ''' <summary>
    ''' Opens a private connection, runs the lookup by key outside any transaction and closes it,
    ''' returning Nothing if anything fails.
    ''' </summary>
    Function RecuperaCOQU_LivelFor(ByVal Chiave As Integer) As COQU_LivelFor
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim str As COQU_LivelFor
            str = RecuperaCOQU_LivelFor(DBdata, Nothing, Chiave)
            DBdata.Close()
            Return str
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's connection, which must already be open, and leaves it open.
    ''' </summary>
    Function RecuperaCOQU_LivelFor(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As COQU_LivelFor
        Try
            Dim str As COQU_LivelFor
            str = RecuperaCOQU_LivelFor(DBdata, Nothing, Chiave)
            Return str
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Nothing means an error occurred, not that no row was found: when no row matches, the fresh
    ''' COQU_LivelFor created below is returned unchanged. If several rows share the key, the loop
    ''' keeps the last one read.
    ''' </summary>
    Function RecuperaCOQU_LivelFor(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As COQU_LivelFor
        Try
            Dim str As New COQU_LivelFor
            Dim rec As IDataReader
            Dim sSQL As String = "SELECT * FROM an_prod_coqu_lf"
            ' Rows with a null or empty DITTA are shared and match any company. Chiave is an
            ' Integer, so it is written into the text and only the company is bound.
            sSQL = sSQL & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVE=" & Chiave
            Dim myCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                myCmd = New OdbcCommand(sSQL, DBdata)
            Else
                myCmd = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            AggiungiParametro(myCmd, Login.Azienda)
            Dim AdapterCliFor As New OdbcDataAdapter(myCmd)
            Dim TabClifor As New DataTable
            ' The rows are first copied into a DataTable. Reading then happens from memory, and
            ' the open connection stays usable by the caller afterwards.
            AdapterCliFor.Fill(TabClifor)
            rec = TabClifor.CreateDataReader
            While rec.Read
                str = RiempiStrutturaCOQU_LivelFor(rec)
            End While
            rec.Close()
            Return str
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as the key lookup, but selecting by product code and supplier.
    ''' </summary>
    Function RecuperaCOQU_LivelFor(ByVal CodiceProdotto As String, ByVal Fornitore As String) As COQU_LivelFor
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim str As COQU_LivelFor
            str = RecuperaCOQU_LivelFor(DBdata, Nothing, CodiceProdotto, Fornitore)
            DBdata.Close()
            Return str
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente & " " & Login.ApplicazioneDelTab)
            Return Nothing
        End Try
    End Function
    Function RecuperaCOQU_LivelFor(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String, ByVal Fornitore As String) As COQU_LivelFor
        Try
            Dim str As COQU_LivelFor
            str = RecuperaCOQU_LivelFor(DBdata, Nothing, CodiceProdotto, Fornitore)
            Return str
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente & " " & Login.ApplicazioneDelTab)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The three placeholders are bound in this order: company, product, supplier. A Nothing
    ''' product or supplier becomes "" and so matches only rows holding an empty value. When several
    ''' rows match, the last one read is returned.
    ''' </summary>
    Function RecuperaCOQU_LivelFor(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal fornitore As String) As COQU_LivelFor
        Dim sSQL As String = ""
        Try
            Dim str As New COQU_LivelFor
            Dim rec As IDataReader
            sSQL = "SELECT * FROM an_prod_coqu_lf"
            sSQL = sSQL & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            sSQL = sSQL & " AND CODICEPRODOTTO=?"
            sSQL = sSQL & " AND FORNITORE=?"
            Dim myCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                myCmd = New OdbcCommand(sSQL, DBdata)
            Else
                myCmd = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            AggiungiParametro(myCmd, Login.Azienda)
            AggiungiParametro(myCmd, If(CodiceProdotto, ""))
            AggiungiParametro(myCmd, If(fornitore, ""))
            Dim AdapterCliFor As New OdbcDataAdapter(myCmd)
            Dim TabClifor As New DataTable
            AdapterCliFor.Fill(TabClifor)
            rec = TabClifor.CreateDataReader
            While rec.Read
                str = RiempiStrutturaCOQU_LivelFor(rec)
            End While
            rec.Close()
            Return str
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente & " " & Login.ApplicazioneDelTab & "CodProd_" & CodiceProdotto)
            Utility.LogRecord("er_StrSql", sSQL, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Wrapper that opens and closes its own connection around the list query.
    ''' </summary>
    Function RecuperaListaCOQU_LivelFor(ByVal CodiceProdotto As String, ByVal CodFornitore As String) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim str As ArrayList
            str = RecuperaListaCOQU_LivelFor(DBdata, Nothing, CodiceProdotto, CodFornitore)
            DBdata.Close()
            Return str
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente & " " & Login.ApplicazioneDelTab)
            Return Nothing
        End Try
    End Function
    Function RecuperaListaCOQU_LivelFor(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String, ByVal CodFornitore As String) As ArrayList
        Try
            Dim str As ArrayList
            str = RecuperaListaCOQU_LivelFor(DBdata, Nothing, CodiceProdotto, CodFornitore)
            Return str
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente & " " & Login.ApplicazioneDelTab)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Product and supplier are optional filters: a Nothing, empty or all-blank value drops its
    ''' condition, so passing both blank lists every row visible to the company. The result is
    ''' ordered by product, then supplier. It is an empty ArrayList when nothing matches and Nothing
    ''' only on error.
    ''' </summary>
    Function RecuperaListaCOQU_LivelFor(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal CodFornitore As String) As ArrayList
        Dim sSQL As String = ""
        Try
            Dim str As COQU_LivelFor
            Dim rec As IDataReader
            Dim Lista As New ArrayList
            sSQL = "SELECT * FROM an_prod_coqu_lf"
            sSQL = sSQL & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            ' The trimmed value decides whether the condition is added, but the untrimmed value is
            ' what gets bound.
            If (If(CodiceProdotto, "")).Trim <> "" Then
                sSQL = sSQL & " AND CODICEPRODOTTO=?"
            End If
            If (If(CodFornitore, "")).Trim <> "" Then
                sSQL = sSQL & " AND FORNITORE=?"
            End If
            sSQL = sSQL & " ORDER BY CODICEPRODOTTO,FORNITORE"
            Dim myCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                myCmd = New OdbcCommand(sSQL, DBdata)
            Else
                myCmd = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            AggiungiParametro(myCmd, Login.Azienda)
            ' These tests must mirror the ones that built the WHERE clause, because placeholders
            ' are positional. For example, product "A1" with a blank supplier gives two "?" and
            ' two parameters: the company, then "A1".
            If (If(CodiceProdotto, "")).Trim <> "" Then
                AggiungiParametro(myCmd, If(CodiceProdotto, ""))
            End If
            If (If(CodFornitore, "")).Trim <> "" Then
                AggiungiParametro(myCmd, If(CodFornitore, ""))
            End If
            Dim AdapterCliFor As New OdbcDataAdapter(myCmd)
            Dim TabClifor As New DataTable
            AdapterCliFor.Fill(TabClifor)
            rec = TabClifor.CreateDataReader
            While rec.Read
                str = RiempiStrutturaCOQU_LivelFor(rec)
                Lista.Add(str)
            End While
            rec.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente & " " & Login.ApplicazioneDelTab & "CodProd_" & CodiceProdotto)
            Utility.LogRecord("er_StrSql", sSQL, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' True only when the combination is unique. A duplicate and a database error both come back as
    ''' False, and the duplicate case is logged through the thrown exception.
    ''' </summary>
    Function ControllaUnivocitaCOQU_LivelFor(ByVal KeyLivello As Integer, ByVal CodiceProdotto As String, ByVal CodiceFornitore As String) As Boolean
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            If Not ControllaUnivocitaCOQU_LivelFor(DBdata, KeyLivello, CodiceProdotto, CodiceFornitore) Then Throw New Exception("er_ControllaUnivocitaCOQU_LivelFor")
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Counts other visible rows with the same product and supplier. A KeyLivello above 0 excludes
    ''' that row, so an edit does not collide with itself. Pass 0 for a new row. Example: editing
    ''' key 5 while key 8 has the same pair gives a count of 1 and returns False.
    ''' </summary>
    Function ControllaUnivocitaCOQU_LivelFor(ByRef DBdata As OdbcConnection, ByVal KeyLivello As Integer, ByVal CodiceProdotto As String, ByVal CodiceFornitore As String) As Boolean
        Try
            Dim sSQL As String = "SELECT COUNT(*) FROM an_prod_coqu_lf"
            sSQL = sSQL & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            sSQL = sSQL & " AND CODICEPRODOTTO=?"
            sSQL = sSQL & " AND FORNITORE=?"
            If KeyLivello > 0 Then
                sSQL = sSQL & " AND CHIAVE<>" & KeyLivello
            End If
            Dim myCmd As New OdbcCommand(sSQL, DBdata)
            AggiungiParametro(myCmd, Login.Azienda)
            AggiungiParametro(myCmd, If(CodiceProdotto, ""))
            AggiungiParametro(myCmd, If(CodiceFornitore, ""))
            ' A null or DBNull result is treated as no duplicates.
            Dim Retv As Object = myCmd.ExecuteScalar
            If Retv IsNot Nothing AndAlso Retv IsNot System.DBNull.Value Then
                If Integer.Parse(Retv) > 0 Then
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Wraps the insert in its own transaction. A False from the inner call is turned into an
    ''' exception so the catch block rolls back, and Finally closes the connection on every path.
    ''' </summary>
    Function InserisciCOQU_LivelFor(ByVal CodiceProdotto As String, ByVal Fornitore As String, ByVal CoAcquisti_Liv As String,
                            ByVal CoAcquisti_AQL As Decimal, ByVal CoAcquisti_Pia As FunzioniControlloQualita.PianoIspezione, ByVal CoTerzisti_Liv As String,
                            ByVal CoTerzisti_AQL As Decimal, ByVal CoTerzisti_PIA As FunzioniControlloQualita.PianoIspezione, ByVal pianoMinACQ As FunzioniControlloQualita.PianoIspezione,
                            ByVal pianoMinTER As FunzioniControlloQualita.PianoIspezione, ByVal usaDitta As Boolean, Optional ByVal NumeroControlliTer As Integer = 0,
                            Optional ByVal NumeroControlliAcq As Integer = 0) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not InserisciCOQU_LivelFor(DBdata, DBdataTran, CodiceProdotto, Fornitore, CoAcquisti_Liv, CoAcquisti_AQL, CoAcquisti_Pia,
                                  CoTerzisti_Liv, CoTerzisti_AQL, CoTerzisti_PIA, pianoMinACQ, pianoMinTER, usaDitta, NumeroControlliTer,
                                  NumeroControlliAcq) Then Throw New Exception("er_InserisciCOQU_LivelFor")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Only the text columns, the session data and the company are bound. The AQL values,
    ''' inspection plans, dates and counters are written into the SQL text. The order of the
    ''' AggiungiParametro calls below must follow the "?" sequence exactly.
    ''' </summary>
    Function InserisciCOQU_LivelFor(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal Fornitore As String, ByVal CoAcquisti_Liv As String,
                            ByVal CoAcquisti_AQL As Decimal, ByVal CoAcquisti_Pia As FunzioniControlloQualita.PianoIspezione, ByVal CoTerzisti_Liv As String,
                            ByVal CoTerzisti_AQL As Decimal, ByVal CoTerzisti_PIA As FunzioniControlloQualita.PianoIspezione, ByVal pianoMinACQ As FunzioniControlloQualita.PianoIspezione,
                            ByVal pianoMinTER As FunzioniControlloQualita.PianoIspezione, ByVal usaDitta As Boolean, Optional ByVal NumeroControlliTer As Integer = 0,
                            Optional ByVal NumeroControlliAcq As Integer = 0) As Boolean
        Try
            Dim sSQL As String = "INSERT INTO an_prod_coqu_lf (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            sSQL = sSQL & "CHIAVE,CODICEPRODOTTO,FORNITORE,"
            sSQL = sSQL & "COACQLIV,COACQAQL,COACQPIA,COTERLIV,COTERAQL,COTERPIA,"
            sSQL = sSQL & "PIAMINACQ,PIAMINTER,DATAINIZIOCONTROLLO,DATAULTIMOCONTROLLO,NUMEROCONTROLLITER,NUMEROCONTROLLIACQ)"
            ' The row starts not in use (INUSE 0), with USERINUSE bound to Login.SessionID and an
            ' empty PRGINUSE.
            sSQL = sSQL & " VALUES(0,?,''," 'INUSE,USERINUSE,PRGINUSE,
            sSQL = sSQL & "CURRENT_TIMESTAMP,?,?," 'PWDATA,PWUTENTE,PWPROGRAMMA,
            ' With usaDitta False, DITTA is stored empty. The row then counts as shared and is
            ' matched by every company's filter.
            If usaDitta Then
                sSQL = sSQL & "?," 'DITTA
            Else
                sSQL = sSQL & "''," 'DITTA
            End If
            sSQL = sSQL & "''," 'STATO
            ' The new key is computed in the statement as the highest CHIAVE in the whole table,
            ' across all companies, plus one. It is 1 when the table is empty.
            sSQL = sSQL & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM an_prod_coqu_lf AS NEWK)," 'CHIAVE
            sSQL = sSQL & "?," 'CODICEPRODOTTO
            sSQL = sSQL & "?," 'FORNITORE
            sSQL = sSQL & "?," 'COACQLIV
            ' Rounded to six decimals, and any comma is replaced with a dot. A culture that writes
            ' 1.5 as "1,5" still produces the SQL literal 1.5.
            sSQL = sSQL & Math.Round(CoAcquisti_AQL, 6).ToString.Replace(",", ".") & "," 'COACQAQL
            sSQL = sSQL & CoAcquisti_Pia & "," 'COACQPIA
            sSQL = sSQL & "?," 'COTERLIV
            sSQL = sSQL & Math.Round(CoTerzisti_AQL, 6).ToString.Replace(",", ".") & "," 'COTERAQL
            sSQL = sSQL & CoTerzisti_PIA & "," 'COTERPIA
            sSQL = sSQL & pianoMinACQ & "," 'PIAMINACQ
            sSQL = sSQL & pianoMinTER & "," 'PIAMINTER
            ' Both the control start date and the last control date are set to today, written as a
            ' yyyyMMdd number such as 20240131.
            sSQL = sSQL & Date.Now.ToString("yyyyMMdd") & "," 'DATAINIZIOCONTROLLO
            sSQL = sSQL & Date.Now.ToString("yyyyMMdd") & "," 'DATAULTIMOCONTROLLO
            sSQL = sSQL & NumeroControlliTer & "," 'numerocontrolliter
            sSQL = sSQL & NumeroControlliAcq & ")" 'numerocontrolliacq
            Dim myCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                myCmd = New OdbcCommand(sSQL, DBdata)
            Else
                myCmd = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            AggiungiParametro(myCmd, Login.SessionID)
            AggiungiParametro(myCmd, Login.Utente)
            AggiungiParametro(myCmd, Login.ApplicazioneDelTab)
            If usaDitta Then
                AggiungiParametro(myCmd, Login.Azienda)
            End If
            AggiungiParametro(myCmd, If(CodiceProdotto, ""))
            AggiungiParametro(myCmd, If(Fornitore, ""))
            AggiungiParametro(myCmd, If(CoAcquisti_Liv, ""))
            AggiungiParametro(myCmd, If(CoTerzisti_Liv, ""))
            Dim RigheInserite As Integer
            RigheInserite = myCmd.ExecuteNonQuery
            ' Any count other than exactly one row is treated as a failure.
            If RigheInserite <> 1 Then
                Throw New Exception("er_insert_an_prod_coqu_lf")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The parameter order differs from the insert: here the purchase plan comes before the
    ''' purchase level.
    ''' </summary>
    Function ModificaCOQU_LivelFor(ByVal Chiave As Integer, ByVal Fornitore As String, ByVal CoAcquisti_Pia As FunzioniControlloQualita.PianoIspezione, ByVal CoAcquisti_Liv As String, ByVal CoAcquisti_AQL As Decimal, ByVal CoTerzisti_Liv As String, ByVal CoTerzisti_AQL As Decimal, ByVal CoTerzisti_Pia As FunzioniControlloQualita.PianoIspezione, ByVal pianoMinAcq As FunzioniControlloQualita.PianoIspezione, ByVal pianoMinTer As FunzioniControlloQualita.PianoIspezione, ByVal NumeroControlliTer As Integer, ByVal NumeroControlliAcq As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not ModificaCOQU_LivelFor(DBdata, DBdataTran, Chiave, Fornitore, CoAcquisti_Pia, CoAcquisti_Liv, CoAcquisti_AQL,
                                  CoTerzisti_Liv, CoTerzisti_AQL, CoTerzisti_Pia, pianoMinAcq, pianoMinTer, NumeroControlliTer,
                                  NumeroControlliAcq) Then Throw New Exception("er_ModificaControlloQualita")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Updates one row by key. The product code is left unchanged, while the supplier can be
    ''' rewritten. The five placeholders are bound as user, supplier, purchase level, subcontractor
    ''' level and company, the last one sitting in the WHERE clause.
    ''' </summary>
    Function ModificaCOQU_LivelFor(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Fornitore As String, ByVal CoAcquisti_Pia As FunzioniControlloQualita.PianoIspezione, ByVal CoAcquisti_Liv As String, ByVal CoAcquisti_AQL As Decimal, ByVal CoTerzisti_Liv As String, ByVal CoTerzisti_AQL As Decimal, ByVal CoTerzisti_Pia As FunzioniControlloQualita.PianoIspezione, ByVal pianoMinAcq As FunzioniControlloQualita.PianoIspezione, ByVal pianoMinTer As FunzioniControlloQualita.PianoIspezione, ByVal NumeroControlliTer As Integer, ByVal NumeroControlliAcq As Integer) As Boolean
        Try
            Dim sSQL As String = "UPDATE an_prod_coqu_lf"
            sSQL = sSQL & " SET PWUTENTE=?,"
            sSQL = sSQL & " PWDATA=CURRENT_TIMESTAMP,"
            sSQL = sSQL & " FORNITORE=?,"
            sSQL = sSQL & " COACQLIV=?,"
            ' Uses the same rounding and dot separator as the insert, so the literal does not
            ' depend on culture.
            sSQL = sSQL & " COACQAQL=" & Math.Round(CoAcquisti_AQL, 6).ToString.Replace(",", ".") & ","
            sSQL = sSQL & " COACQPIA=" & CoAcquisti_Pia & ","
            sSQL = sSQL & " COTERLIV=?,"
            sSQL = sSQL & " COTERAQL=" & Math.Round(CoTerzisti_AQL, 6).ToString.Replace(",", ".") & ","
            sSQL = sSQL & " COTERPIA=" & CoTerzisti_Pia & ","
            sSQL = sSQL & " PIAMINACQ=" & pianoMinAcq & ","
            sSQL = sSQL & " PIAMINTER=" & pianoMinTer & ","
            sSQL = sSQL & " NUMEROCONTROLLITER=" & NumeroControlliTer & ","
            sSQL = sSQL & " NUMEROCONTROLLIACQ=" & NumeroControlliAcq
            sSQL = sSQL & " WHERE (DITTA Is NULL Or DITTA='' OR DITTA=?) AND CHIAVE=" & Chiave
            Dim myCmd As New OdbcCommand(sSQL, DBdata, DBdataTran)
            AggiungiParametro(myCmd, Login.Utente)
            AggiungiParametro(myCmd, Fornitore)
            AggiungiParametro(myCmd, If(CoAcquisti_Liv, ""))
            AggiungiParametro(myCmd, If(CoTerzisti_Liv, ""))
            AggiungiParametro(myCmd, Login.Azienda)
            Dim RigheModificate As Integer
            RigheModificate = myCmd.ExecuteNonQuery
            ' Zero rows, such as a key outside the company's visible rows, is reported as a
            ' failure, and the wrapper rolls back.
            If RigheModificate <> 1 Then
                Throw New Exception("er_update_an_prod_coqu_lf")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same transaction wrapper as insert and update, around the delete by key.
    ''' </summary>
    Function EliminaCOQU_LivelFor(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not EliminaCOQU_LivelFor(DBdata, DBdataTran, Chiave) Then Throw New Exception("er_EliminaCOQU_LivelFor")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' The key list holds only the CHIAVE condition. The call must report exactly one deleted row,
    ''' otherwise the result is False.
    ''' </summary>
    Function EliminaCOQU_LivelFor(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim myKey As New StringCollection
            myKey.Add("CHIAVE=" & Chiave)
            Dim RigheCancellate As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "an_prod_coqu_lf", myKey, _
                False)
            If RigheCancellate <> 1 Then Throw New Exception("er_EliminaCOQU_LivelFor")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets the minimum inspection plans on every row of one supplier inside a single transaction.
    ''' </summary>
    Public Function ImpostaLivelliMinProdottoCoqDaFornitore(ByVal Fornitore As String, ByVal pianoMinAcq As String, ByVal pianoMinTer As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not ImpostaLivelliMinProdottoCoqDaFornitore(DBData, DBDataTran, Fornitore, pianoMinAcq, pianoMinTer) Then Throw New Exception("er_ModificaControlloQualita")
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Bulk update by supplier. A blank plan string leaves its column unchanged. A non-numeric one
    ''' makes CInt throw, which is logged and returns False.
    ''' </summary>
    Public Function ImpostaLivelliMinProdottoCoqDaFornitore(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Fornitore As String, ByVal pianoMinAcq As String, ByVal pianoMinTer As String) As Boolean
        Try
            Dim sSql As String = "UPDATE an_prod_coqu_lf"
            sSql = sSql & " SET PWUTENTE=?,"
            sSql = sSql & " PWDATA=CURRENT_TIMESTAMP,"
            If (If(pianoMinAcq, "")).Trim <> "" Then
                sSql = sSql & " PIAMINACQ=" & CInt(pianoMinAcq) & ","
            End If
            If (If(pianoMinTer, "")).Trim <> "" Then
                sSql = sSql & " PIAMINTER=" & CInt(pianoMinTer) & ","
            End If
            ' Removes the trailing comma of the last SET item. Example: acquisition "2" and
            ' subcontract "" yield "... PIAMINACQ=2," and end as "... PIAMINACQ=2". With both
            ' blank, only PWUTENTE and PWDATA are set.
            If sSql.Trim.EndsWith(",") Then sSql = sSql.Trim.TrimEnd(CType(",", Char))
            sSql = sSql & " WHERE (DITTA Is NULL Or DITTA='' OR DITTA=?)  "
            sSql = sSql & " AND  FORNITORE=?"
            Dim myCmd As New OdbcCommand(sSql, DBData, DBDataTran)
            AggiungiParametro(myCmd, Login.Utente)
            AggiungiParametro(myCmd, Login.Azienda)
            AggiungiParametro(myCmd, Fornitore)
            Dim RigheModificate As Integer
            RigheModificate = myCmd.ExecuteNonQuery
            ' Unlike the single-row update, zero affected rows is accepted, so a supplier with no
            ' rows still returns True.
            If RigheModificate < 0 Then Throw New Exception("er_update_an_prod_coqu_lf")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' ODBC binds "?" by position, so the P0, P1… names are only labels and the order of the calls
    ''' sets the binding. Nothing is turned into "" and is never bound as null.
    ''' </summary>
    Private Sub AggiungiParametro(ByVal myCmd As OdbcCommand, ByVal Valore As Object)
        If Valore Is Nothing Then Valore = ""
        myCmd.Parameters.AddWithValue("P" & myCmd.Parameters.Count, Valore)
    End Sub

#End Region

#End Region


#End Region

End Class
