' Stores and edits grids kept in three tables: a header row in an_code_grgl_head, one
' an_code_grgl_str row per column or row value with a zero-based ORDINE, and one an_code_grgl_val
' cell per column/row pair holding a 'true' or 'false' PRESENZA flag. Most public operations come
' in two overloads. One opens its own connection from the login's company connection string,
' starts a transaction for writes, calls the other, and commits or rolls back. The other runs on
' the caller's connection and transaction, so several steps can share one transaction. Column and
' row positions are kept numbered from zero, and insert, move and delete all update the str, val
' and head tables in step.
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

''' <summary>
''' Every method catches its own exceptions, logs them through Utility with the login's user, and
''' returns False or Nothing instead of throwing. Callers must check the return value.
''' </summary>
Public Class FunzioniGriglia
    ''' <summary>
    ''' Helper built from the same login; used here for error logging and for escaping the text that
    ''' is concatenated into SQL.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Supplies the company connection string (DBAziendaString), the user (Utente) and the company
    ''' (Azienda) that are written into the PWUTENTE and DITTA columns.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin

    ''' <summary>
    ''' The login must be set before any call, because every method reads it for the connection
    ''' string and for logging.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    ''' <summary>
    ''' Inserts a new grid header in its own transaction. It returns True only after the commit, and
    ''' returns False after a rollback if the insert fails or reports no rows.
    ''' </summary>
    Public Function InserisciGriglia(ByVal Codice As String, ByVal Descrizione As String, ByVal VarianteColonne As String, ByVal VarianteRighe As String) As Boolean
        Dim DBGlobal As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            DBGlobal.ConnectionString = Login.DBAziendaString
            DBGlobal.Open()
            DBTran = DBGlobal.BeginTransaction
            ' The inner overload reports failure by returning False, not by throwing, so this
            ' throw is what sends control to the Catch block and its rollback.
            If Not InserisciGriglia(DBGlobal, DBTran, Codice, Descrizione, VarianteColonne, VarianteRighe) Then Throw New Exception("impossibile inserire riga")
            DBTran.Commit()
            DBGlobal.Close()
            Return True

        Catch ex As Exception
            ' DBTran stays Nothing when Open or BeginTransaction fails, so a rollback is only
            ' tried when a transaction was actually started.
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Runs on both success and failure paths and closes the connection only if the earlier
            ' Close was not reached.
            If DBGlobal.State <> ConnectionState.Closed Then DBGlobal.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts the header row inside the caller's transaction. A new grid starts with COLONNE and
    ''' RIGHE at 0 and no axis entries. Those are added later, one value at a time, by
    ''' InserisciValoreVarianteAsse.
    ''' </summary>
    Public Function InserisciGriglia(ByRef DBGlobal As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal VarianteColonne As String, ByVal VarianteRighe As String) As Boolean
        Try

            Dim SQLString As String = "INSERT INTO an_code_grgl_head(INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,"
            SQLString &= "STATO,CODICE,DESCRIZIONE,COLONNE,RIGHE,VARIANTECOLONNE,VARIANTERIGHE) VALUES"
            ' Code and description are escaped by ValidateString and written inline as quoted
            ' literals. The four remaining values are bound to the four ? placeholders.
            SQLString &= "(0,'','',?,'',?,'','" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.Stringa) & "','" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.Stringa) & "',0,0,?,?)"
            Dim CMD As New OdbcCommand(SQLString, DBGlobal, DBTran)
            ' OdbcCommand binds parameters by position, not by name, so these AddWithValue calls
            ' must stay in the same order as the ? marks: user, company, column variant, row
            ' variant. Null strings are sent as empty strings.
            CMD.Parameters.AddWithValue("@Utente", If(Login.Utente, ""))
            CMD.Parameters.AddWithValue("@Azienda", If(Login.Azienda, ""))
            CMD.Parameters.AddWithValue("@VarianteColonne", If(VarianteColonne, ""))
            CMD.Parameters.AddWithValue("@VarianteRighe", If(VarianteRighe, ""))
            ' If zero rows are affected, the method throws, which is caught below and returned as
            ' False. The caller then rolls back.
            If CMD.ExecuteNonQuery() <= 0 Then
                Throw New Exception("impossibile inserire griglia")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads a grid without a transaction, on a connection it opens and closes itself. On error it
    ''' returns Nothing, which for this structure is an instance with every field empty or zero.
    ''' </summary>
    Public Function RecuperaGriglia(ByVal Codice As String) As Griglia
        Dim DBGlobal As New OdbcConnection
        Try
            DBGlobal.ConnectionString = Login.DBAziendaString
            DBGlobal.Open()
            Dim DBTran As OdbcTransaction = Nothing
            ' Assigning to the function name sets the return value, so the following Close still
            ' runs before the function exits with that value.
            RecuperaGriglia = RecuperaGriglia(DBGlobal, DBTran, Codice)
            DBGlobal.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBGlobal.State <> ConnectionState.Closed Then DBGlobal.Close()
        End Try
    End Function
    ''' <summary>
    ''' Builds a Griglia from the header plus the ordered column and row values. The caller may pass
    ''' a transaction or Nothing, and every command is created to match, because a command issued on
    ''' a connection with an open transaction has to be enlisted in it. This lets
    ''' InserisciValoreVarianteAsse read rows it has not yet committed.
    ''' </summary>
    Public Function RecuperaGriglia(ByRef DBGlobal As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Codice As String) As Griglia
        Try


            Dim SQLString As String = "SELECT * FROM an_code_grgl_head WHERE CODICE=?"
            Dim cmd As OdbcCommand
            If DBTran Is Nothing Then
                cmd = New OdbcCommand(SQLString, DBGlobal)
            Else
                cmd = New OdbcCommand(SQLString, DBGlobal, DBTran)
            End If
            cmd.Parameters.AddWithValue("@Codice", If(Codice, ""))

            Dim da As OdbcDataAdapter = New OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            ' Only the first matching header row is used, because of the Exit While below. When no
            ' row matches, Risultato keeps its default values.
            Dim Riga As IEnumerator = dt.Rows.GetEnumerator()
            Dim Risultato As New Griglia
            While Riga.MoveNext

                ' Codice is copied from the argument and not from the row, so it is set only when
                ' a header was found. The check below relies on this.
                Risultato.Codice = Codice
                Risultato.Descrizione = Riga.Current("DESCRIZIONE")
                Risultato.Colonne = Riga.Current("COLONNE")
                Risultato.Righe = Riga.Current("RIGHE")
                Risultato.VarianteColonne = Riga.Current("VARIANTECOLONNE")
                Risultato.VarianteRighe = Riga.Current("VARIANTERIGHE")
                Exit While
            End While
            ' In VB a Nothing string compares equal to "", so a grid with no header skips both
            ' value queries. Its value lists stay Nothing, and callers treat Nothing as an empty
            ' list.
            If Risultato.Codice <> "" Then
                ' Values are read in ORDINE order, so the position of a value in the comma list
                ' equals its ORDINE. For example, ORDINE 0,1,2 with values A,B,C gives "A,B,C".
                SQLString = "SELECT * FROM an_code_grgl_str WHERE CODICEGRIGLIA=? AND TIPO='COLONNA' ORDER BY ORDINE"
                If DBTran Is Nothing Then
                    cmd = New OdbcCommand(SQLString, DBGlobal)
                Else
                    cmd = New OdbcCommand(SQLString, DBGlobal, DBTran)
                End If
                cmd.Parameters.AddWithValue("@Codice", If(Codice, ""))
                da = New OdbcDataAdapter(cmd)
                dt = New DataTable
                da.Fill(dt)
                ' The list is built by appending a comma after every value and then removing the
                ' last one. For example, "A,B," becomes "A,B", and with no rows the list stays "".
                Dim Elenco As String = ""
                Riga = dt.Rows.GetEnumerator()

                While Riga.MoveNext
                    Elenco &= Riga.Current("VALORE") & ","
                End While
                If Elenco.EndsWith(",") Then Elenco = Elenco.Substring(0, Elenco.Length - 1)
                Risultato.ElencoValoriColonne = Elenco

                ' Same procedure for the row axis: the values of TIPO='RIGA' are joined in ORDINE
                ' order into ElencoValoriRighe.
                SQLString = "SELECT * FROM an_code_grgl_str WHERE CODICEGRIGLIA=? AND TIPO='RIGA' ORDER BY ORDINE"
                If DBTran Is Nothing Then
                    cmd = New OdbcCommand(SQLString, DBGlobal)
                Else
                    cmd = New OdbcCommand(SQLString, DBGlobal, DBTran)
                End If
                cmd.Parameters.AddWithValue("@Codice", If(Codice, ""))
                da = New OdbcDataAdapter(cmd)
                dt = New DataTable
                da.Fill(dt)
                Dim ElencoRighe As String = ""
                Riga = dt.Rows.GetEnumerator()

                While Riga.MoveNext
                    ElencoRighe &= Riga.Current("VALORE") & ","
                End While
                If ElencoRighe.EndsWith(",") Then ElencoRighe = ElencoRighe.Substring(0, ElencoRighe.Length - 1)
                Risultato.ElencoValoriRighe = ElencoRighe

            End If

            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Any failure, in the header query or in either value query, discards the partly
            ' filled result and returns the default structure.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' One grid as read from the database. Colonne and Righe are the counts stored in the header.
    ''' The two Elenco fields are the axis values joined with commas in display order.
    ''' </summary>
    Public Structure Griglia
        Dim Codice As String
        Dim Descrizione As String
        Dim Colonne As Integer
        Dim Righe As Integer
        Dim VarianteColonne As String
        Dim VarianteRighe As String
        ''' <summary>
        ''' Comma-separated column values. Their index in the list is the COLONNA coordinate used by
        ''' the cells in an_code_grgl_val.
        ''' </summary>
        Dim ElencoValoriColonne As String
        Dim ElencoValoriRighe As String
    End Structure
    ''' <summary>
    ''' Chooses both the TIPO literal ('COLONNA' or 'RIGA') in an_code_grgl_str and which coordinate
    ''' (COLONNA or RIGA) of an_code_grgl_val an operation changes.
    ''' </summary>
    Public Enum Asse
        Colonna
        Riga
    End Enum
    ''' <summary>
    ''' Avanti swaps a position with the next one (+1). Indietro swaps it with the previous one
    ''' (-1).
    ''' </summary>
    Public Enum DirezioneSpostamento
        Avanti
        Indietro
    End Enum
    ''' <summary>
    ''' An axis variant read from an_griglia_var. Tabella holds the row's TABELLACOLLEGATA column.
    ''' </summary>
    Public Structure VarianteAsse
        Dim Codice As String
        Dim Descrizione As String
        Dim Tabella As String
    End Structure

    ''' <summary>
    ''' Reads a variant on its own connection without a transaction. On error it returns the default
    ''' structure, with all fields Nothing.
    ''' </summary>
    Public Function RecuperaVarianteAsse(ByVal Codice As String) As VarianteAsse
        Dim DBGlobal As New OdbcConnection
        Try
            DBGlobal.ConnectionString = Login.DBAziendaString
            DBGlobal.Open()
            Dim DBTran As OdbcTransaction = Nothing
            RecuperaVarianteAsse = RecuperaVarianteAsse(DBGlobal, DBTran, Codice)
            DBGlobal.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBGlobal.State <> ConnectionState.Closed Then DBGlobal.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the first an_griglia_var row with the given code. When no row matches, all three
    ''' fields stay Nothing, and Codice is only filled in when a row exists.
    ''' </summary>
    Public Function RecuperaVarianteAsse(ByRef DBGlobal As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Codice As String) As VarianteAsse
        Try


            Dim SQLString As String = "SELECT * FROM an_griglia_var WHERE CODICE=?"
            Dim cmd As OdbcCommand
            If DBTran Is Nothing Then
                cmd = New OdbcCommand(SQLString, DBGlobal)
            Else
                cmd = New OdbcCommand(SQLString, DBGlobal, DBTran)
            End If
            cmd.Parameters.AddWithValue("@Codice", If(Codice, ""))

            Dim da As OdbcDataAdapter = New OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            Dim Riga As IEnumerator = dt.Rows.GetEnumerator()
            Dim Risultato As New VarianteAsse
            While Riga.MoveNext

                Risultato.Codice = Codice
                Risultato.Descrizione = Riga.Current("DESCRIZIONE")
                Risultato.Tabella = Riga.Current("TABELLACOLLEGATA")
                Exit While
            End While

            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Rewrites the header's description, counts and variants inside the caller's transaction. The
    ''' command is always created with DBTran, so the caller is expected to have started a
    ''' transaction.
    ''' </summary>
    Public Function ModificaGriglia(ByRef DBGlobal As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal CodiceGriglia As String, ByVal DescrizioneGriglia As String, ByVal NumeroColonne As Integer, ByVal NumeroRighe As Integer, ByVal VarianteColonne As String, ByVal VarianteRighe As String) As Boolean

        Try

            ' Description is escaped and inlined, and the two counts are inlined as integers. The
            ' remaining values bind positionally to the three ? marks in the order column variant,
            ' row variant, code.
            Dim SQLString As String = "UPDATE an_code_grgl_head SET DESCRIZIONE='" & Utility.ValidateString(DescrizioneGriglia, TelnoVan.TelnoVan.MatchType.Stringa) & "',COLONNE=" & NumeroColonne & ",RIGHE=" & NumeroRighe & ",VARIANTECOLONNE=?,VARIANTERIGHE=? WHERE CODICE=?"
            Dim CMD As New OdbcCommand(SQLString, DBGlobal, DBTran)
            CMD.Parameters.AddWithValue("@VarianteColonne", If(VarianteColonne, ""))
            CMD.Parameters.AddWithValue("@VarianteRighe", If(VarianteRighe, ""))
            CMD.Parameters.AddWithValue("@CodiceGriglia", If(CodiceGriglia, ""))
            ' A code that matches no header affects zero rows and is reported as False.
            If CMD.ExecuteNonQuery() <= 0 Then
                Throw New Exception("impossibile modificare testata")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function



    ''' <summary>
    ''' Adds one value to a grid axis in its own transaction. The header update, the axis entry and
    ''' the new default cells are committed together or rolled back together.
    ''' </summary>
    Public Function InserisciValoreVarianteAsse(ByVal Asse As Asse, ByVal CodiceGriglia As String, ByVal ValoreVariante As String) As Boolean
        Dim DBGlobal As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            DBGlobal.ConnectionString = Login.DBAziendaString
            DBGlobal.Open()
            ' All writes of the inner overload, including its read of the current grid, go through
            ' this single transaction.
            DBTran = DBGlobal.BeginTransaction
            If Not InserisciValoreVarianteAsse(DBGlobal, DBTran, Asse, CodiceGriglia, ValoreVariante) Then Throw New Exception("impossibile inserire variante")
            DBTran.Commit()
            DBGlobal.Close()
            Return True

        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBGlobal.State <> ConnectionState.Closed Then DBGlobal.Close()
        End Try

    End Function
    ''' <summary>
    ''' Appends a value at the end of one axis. It writes the axis entry, updates the header counts
    ''' and creates one 'false' cell for each position on the other axis. Counts come from the comma
    ''' lists read back from the database, not from the header's COLONNE/RIGHE.
    ''' </summary>
    Public Function InserisciValoreVarianteAsse(ByRef DBGlobal As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Asse As Asse, ByVal CodiceGriglia As String, ByVal ValoreVariante As String) As Boolean
        Try
            ' Read inside the same transaction, so entries added earlier in this transaction are
            ' counted.
            Dim GrigliaCompleta As Griglia = RecuperaGriglia(DBGlobal, DBTran, CodiceGriglia)
            Dim ElencoValoriColonne As String = GrigliaCompleta.ElencoValoriColonne
            ' A missing grid or an empty axis gives Nothing here. Treating it as "" makes the
            ' first value start a list without a leading comma.
            If ElencoValoriColonne Is Nothing Then ElencoValoriColonne = ""

            Dim ElencoValoriRighe As String = GrigliaCompleta.ElencoValoriRighe
            If ElencoValoriRighe Is Nothing Then ElencoValoriRighe = ""

            ' Example: columns "A,B" plus new value "C" give "A,B,C". NumeroColonne becomes 3 and
            ' the new entry gets ORDINE 2.
            If Asse = FunzioniGriglia.Asse.Colonna Then
                If ElencoValoriColonne <> "" Then ElencoValoriColonne = ElencoValoriColonne & ","
                ElencoValoriColonne = ElencoValoriColonne & ValoreVariante
            Else
                If ElencoValoriRighe <> "" Then ElencoValoriRighe = ElencoValoriRighe & ","
                ElencoValoriRighe = ElencoValoriRighe & ValoreVariante
            End If

            Dim NumeroColonne As Integer = 0
            Dim NumeroRighe As Integer = 0

            ' The counts are taken after the append, so for the axis being extended each count is
            ' one more than the highest existing ORDINE. An empty list counts as 0.
            If ElencoValoriColonne <> "" Then NumeroColonne = ElencoValoriColonne.Split(",").Count
            If ElencoValoriRighe <> "" Then NumeroRighe = ElencoValoriRighe.Split(",").Count

            Dim SQLString As String = "INSERT INTO an_code_grgl_str (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,"
            SQLString &= "DITTA,STATO,CODICEGRIGLIA,TIPO,ORDINE,VALORE) VALUES ("
            SQLString &= "0,'','',?,'',?,'',?,"

            If Asse = FunzioniGriglia.Asse.Colonna Then
                ' The new entry's ORDINE is count minus one, which is the last zero-based position
                ' on this axis. It is written as a quoted literal.
                SQLString &= "'COLONNA','" & NumeroColonne - 1 & "',?)"
            Else
                SQLString &= "'RIGA','" & NumeroRighe - 1 & "',?)"
            End If
            ' Positional binding order: user, company, grid code, value. This matches the four ?
            ' marks built above.
            Dim CMD As New OdbcCommand(SQLString, DBGlobal, DBTran)
            CMD.Parameters.AddWithValue("@Utente", If(Login.Utente, ""))
            CMD.Parameters.AddWithValue("@Azienda", If(Login.Azienda, ""))
            CMD.Parameters.AddWithValue("@CodiceGriglia", If(CodiceGriglia, ""))
            CMD.Parameters.AddWithValue("@ValoreVariante", If(ValoreVariante, ""))
            If CMD.ExecuteNonQuery() <= 0 Then
                Throw New Exception("impossibile inserire nuovo valore variante")
            End If
            ' Stores the new counts and keeps the existing description and variants. This runs in
            ' the same transaction, so a failure here rolls back the axis entry as well.
            If Not ModificaGriglia(DBGlobal, DBTran, CodiceGriglia, GrigliaCompleta.Descrizione, NumeroColonne, NumeroRighe, GrigliaCompleta.VarianteColonne, GrigliaCompleta.VarianteRighe) Then
                Throw New Exception("impossibile aggiornare testata griglia")
            End If

            ' Passes the last zero-based index of each axis. For the new column in the example
            ' above, that is column 2, and if the grid has rows "X,Y" it is row 1. If the other
            ' axis is empty, its index is -1 and no cells are created.
            If Not AggiungiRigaColonnaDefault(DBGlobal, DBTran, Asse, CodiceGriglia, NumeroColonne - 1, NumeroRighe - 1) Then
                Throw New Exception("impossibile inserire valori default")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates the cells for a newly added column or row, all with PRESENZA 'false'. For a column,
    ''' it inserts (NumeroColonne, i) for each row i from 0 to NumeroRighe. For a row, it inserts
    ''' (i, NumeroRighe) for each column i from 0 to NumeroColonne. The two numbers are indexes, not
    ''' counts.
    ''' </summary>
    Private Function AggiungiRigaColonnaDefault(ByRef DBGlobal As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Asse As Asse, ByVal CodiceGriglia As String, ByVal NumeroColonne As Integer, ByVal NumeroRighe As Integer) As Boolean
        Try
            Dim SQLString As String = ""
            Dim CMD As OdbcCommand
            If Asse = FunzioniGriglia.Asse.Colonna Then
                ' Inclusive bounds: with last row index 1, this inserts cells (c,0) and (c,1).
                ' With -1 the loop does not run.
                For i = 0 To NumeroRighe Step 1
                    SQLString = "INSERT INTO an_code_grgl_val (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,"
                    SQLString &= "DITTA,STATO,CODICEGRIGLIA,COLONNA,RIGA,PRESENZA) VALUES ("
                    ' Company and grid code are bound in that order. The coordinates are inlined
                    ' as integers, and PWUTENTE is written as an empty string here.
                    SQLString &= "0,'','','','',?,'',?," & NumeroColonne & "," & i & ",'false');"
                    CMD = New OdbcCommand(SQLString, DBGlobal, DBTran)
                    CMD.Parameters.AddWithValue("@Azienda", If(Login.Azienda, ""))
                    CMD.Parameters.AddWithValue("@CodiceGriglia", If(CodiceGriglia, ""))
                    If CMD.ExecuteNonQuery() <= 0 Then
                        Throw New Exception("impossibile inserire valore default")
                    End If
                Next
            Else
                ' Row case: one cell for each existing column index, all sharing the new row
                ' index.
                For i = 0 To NumeroColonne Step 1
                    SQLString = "INSERT INTO an_code_grgl_val (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,"
                    SQLString &= "DITTA,STATO,CODICEGRIGLIA,COLONNA,RIGA,PRESENZA) VALUES ("
                    SQLString &= "0,'','','','',?,'',?," & i & "," & NumeroRighe & ",'false');"
                    CMD = New OdbcCommand(SQLString, DBGlobal, DBTran)
                    CMD.Parameters.AddWithValue("@Azienda", If(Login.Azienda, ""))
                    CMD.Parameters.AddWithValue("@CodiceGriglia", If(CodiceGriglia, ""))
                    If CMD.ExecuteNonQuery() <= 0 Then
                        Throw New Exception("impossibile inserire valore default")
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
    ''' Convenience overload with no transaction. It just forwards to the three-argument version
    ''' with Nothing, on the caller's already open connection.
    ''' </summary>
    Public Function RecuperaValoriGriglia(ByRef DBGlobal As OdbcConnection, ByVal CodiceGriglia As String) As Hashtable
        Try
            Return RecuperaValoriGriglia(DBGlobal, Nothing, CodiceGriglia)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns every cell of a grid as a Hashtable keyed "COLONNA-RIGA" with a Boolean value. For
    ''' example, column 2 row 0 becomes key "2-0". This is the same coordinate format that
    ''' ImpostaValoriGriglia accepts.
    ''' </summary>
    Public Function RecuperaValoriGriglia(ByRef DBGlobal As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal CodiceGriglia As String) As Hashtable
        Try
            Dim Risultato As New Hashtable

            Dim SQLString As String = "SELECT * FROM an_code_grgl_val WHERE CODICEGRIGLIA=?"
            Dim CMD As OdbcCommand = Nothing
            If DBTran Is Nothing Then
                CMD = New OdbcCommand(SQLString, DBGlobal)
            Else
                CMD = New OdbcCommand(SQLString, DBGlobal, DBTran)
            End If
            CMD.Parameters.AddWithValue("@CodiceGriglia", If(CodiceGriglia, ""))
            Dim DataAdapter As New OdbcDataAdapter(CMD)
            Dim DataTable As New DataTable()
            DataAdapter.Fill(DataTable)
            Dim Riga As IEnumerator = DataTable.Rows.GetEnumerator
            Dim Elenco As String = ""
            While Riga.MoveNext
                ' PRESENZA is parsed with Boolean.Parse, so it must hold text such as 'true' or
                ' 'false'. A duplicate coordinate makes Hashtable.Add throw, and the method then
                ' returns Nothing.
                Risultato.Add(Riga.Current("COLONNA") & "-" & Riga.Current("RIGA"), Boolean.Parse(Riga.Current("PRESENZA")))
            End While


            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Replaces the selected cells of a grid in one transaction. If any coordinate fails, every
    ''' change, including the reset to 'false', is rolled back.
    ''' </summary>
    Public Function ImpostaValoriGriglia(ByVal CodiceGriglia As String, ByVal ElencoCordinateSelezionate As String) As Boolean

        Dim DBGlobal As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            DBGlobal.ConnectionString = Login.DBAziendaString
            DBGlobal.Open()
            DBTran = DBGlobal.BeginTransaction
            If Not ImpostaValoriGriglia(DBGlobal, DBTran, CodiceGriglia, ElencoCordinateSelezionate) Then Throw New Exception("impossibile aggiornare griglia")
            DBTran.Commit()
            DBGlobal.Close()
            Return True

        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBGlobal.State <> ConnectionState.Closed Then DBGlobal.Close()
        End Try
    End Function

    ''' <summary>
    ''' Removes one column or row at a zero-based position and renumbers the later positions, all in
    ''' its own transaction.
    ''' </summary>
    Public Function EliminaAsse(ByVal CodiceGriglia As String, ByVal Asse As Asse, ByVal PosizioneVariante As Integer) As Boolean

        Dim DBGlobal As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            DBGlobal.ConnectionString = Login.DBAziendaString
            DBGlobal.Open()
            DBTran = DBGlobal.BeginTransaction
            If Not EliminaAsse(DBGlobal, DBTran, CodiceGriglia, Asse, PosizioneVariante) Then Throw New Exception("impossibile EliminaVarianteColonna")
            DBTran.Commit()
            DBGlobal.Close()
            Return True

        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBGlobal.State <> ConnectionState.Closed Then DBGlobal.Close()
        End Try
    End Function

    ''' <summary>
    ''' Swaps the column or row at a position with its neighbour in the given direction, in its own
    ''' transaction.
    ''' </summary>
    Public Function SpostaAsse(ByVal CodiceGriglia As String, ByVal Asse As Asse, ByVal PosizioneVariante As Integer, ByVal Direzione As DirezioneSpostamento) As Boolean
        Dim DBGlobal As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            DBGlobal.ConnectionString = Login.DBAziendaString
            DBGlobal.Open()
            DBTran = DBGlobal.BeginTransaction
            If Not SpostaAsse(DBGlobal, DBTran, CodiceGriglia, Asse, PosizioneVariante, Direzione) Then Throw New Exception("impossibile SPOSTARE VarianteColonna")
            DBTran.Commit()
            DBGlobal.Close()
            Return True

        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBGlobal.State <> ConnectionState.Closed Then DBGlobal.Close()
        End Try
    End Function
    ''' <summary>
    ''' Swaps position P with its neighbour N (P+1 for Avanti, P-1 for Indietro) in both the cell
    ''' table and the axis table. It uses -1 as a temporary position: P becomes -1, then N becomes
    ''' P, then -1 becomes N. Example for Avanti with P=1: column 1 goes to -1, column 2 goes to 1,
    ''' and -1 goes to 2. The row counts of these updates are not checked.
    ''' </summary>
    Public Function SpostaAsse(ByRef DBGlobal As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal CodiceGriglia As String, ByVal Asse As Asse, ByVal PosizioneVariante As Integer, ByVal Direzione As DirezioneSpostamento) As Boolean
        Try

            Dim SQLString As String = ""
            Dim CMD As OdbcCommand

            ' Step one on the cells: park every cell at P on -1. Positions are zero-based, so -1
            ' does not clash with a real position.
            If Asse = FunzioniGriglia.Asse.Colonna Then
                SQLString = "UPDATE an_code_grgl_val SET COLONNA =-1 where CODICEGRIGLIA=? AND COLONNA =" & PosizioneVariante
            ElseIf Asse = FunzioniGriglia.Asse.Riga Then
                SQLString = "UPDATE an_code_grgl_val SET RIGA = -1 where CODICEGRIGLIA=? AND RIGA =" & PosizioneVariante
            End If
            CMD = New OdbcCommand(SQLString, DBGlobal, DBTran)
            CMD.Parameters.AddWithValue("@CodiceGriglia", If(CodiceGriglia, ""))
            CMD.ExecuteNonQuery()

            ' Step two: move the neighbour's cells into P, which is now free.
            If Asse = FunzioniGriglia.Asse.Colonna Then
                If Direzione = DirezioneSpostamento.Avanti Then
                    SQLString = "UPDATE an_code_grgl_val SET COLONNA =" & PosizioneVariante & " where CODICEGRIGLIA=? AND COLONNA =" & PosizioneVariante + 1
                Else
                    SQLString = "UPDATE an_code_grgl_val SET COLONNA =" & PosizioneVariante & " where CODICEGRIGLIA=? AND COLONNA =" & PosizioneVariante - 1
                End If
            ElseIf Asse = FunzioniGriglia.Asse.Riga Then
                If Direzione = DirezioneSpostamento.Avanti Then
                    SQLString = "UPDATE an_code_grgl_val SET RIGA =" & PosizioneVariante & " where CODICEGRIGLIA=? AND RIGA =" & PosizioneVariante + 1
                Else
                    SQLString = "UPDATE an_code_grgl_val SET RIGA =" & PosizioneVariante & " where CODICEGRIGLIA=? AND RIGA =" & PosizioneVariante - 1
                End If

            End If

            CMD = New OdbcCommand(SQLString, DBGlobal, DBTran)
            CMD.Parameters.AddWithValue("@CodiceGriglia", If(CodiceGriglia, ""))
            CMD.ExecuteNonQuery()

            ' Step three: move the parked cells from -1 to the neighbour's old position, which
            ' completes the swap.
            If Asse = FunzioniGriglia.Asse.Colonna Then
                If Direzione = DirezioneSpostamento.Avanti Then
                    SQLString = "UPDATE an_code_grgl_val SET COLONNA =" & PosizioneVariante + 1 & " where CODICEGRIGLIA=? AND COLONNA =-1"
                Else
                    SQLString = "UPDATE an_code_grgl_val SET COLONNA =" & PosizioneVariante - 1 & " where CODICEGRIGLIA=? AND COLONNA =-1"
                End If
            ElseIf Asse = FunzioniGriglia.Asse.Riga Then
                If Direzione = DirezioneSpostamento.Avanti Then
                    SQLString = "UPDATE an_code_grgl_val SET RIGA =" & PosizioneVariante + 1 & " where CODICEGRIGLIA=? AND RIGA =-1"
                Else
                    SQLString = "UPDATE an_code_grgl_val SET RIGA =" & PosizioneVariante - 1 & " where CODICEGRIGLIA=? AND RIGA =-1"
                End If
            End If
            CMD = New OdbcCommand(SQLString, DBGlobal, DBTran)
            CMD.Parameters.AddWithValue("@CodiceGriglia", If(CodiceGriglia, ""))
            CMD.ExecuteNonQuery()



            ' The same three steps are repeated for the axis entry, so the value list read by
            ' RecuperaGriglia stays in line with the cell coordinates.
            If Asse = FunzioniGriglia.Asse.Colonna Then
                SQLString = "UPDATE an_code_grgl_str SET ORDINE =-1 where CODICEGRIGLIA=? AND TIPO='COLONNA' AND ORDINE =" & PosizioneVariante
            ElseIf Asse = FunzioniGriglia.Asse.Riga Then
                SQLString = "UPDATE an_code_grgl_str SET ORDINE =-1 where CODICEGRIGLIA=? AND TIPO='RIGA' AND ORDINE =" & PosizioneVariante
            End If
            CMD = New OdbcCommand(SQLString, DBGlobal, DBTran)
            CMD.Parameters.AddWithValue("@CodiceGriglia", If(CodiceGriglia, ""))
            CMD.ExecuteNonQuery()

            ' Neighbour's entry takes ORDINE P.
            If Asse = FunzioniGriglia.Asse.Colonna Then
                If Direzione = DirezioneSpostamento.Avanti Then
                    SQLString = "UPDATE an_code_grgl_str SET ORDINE =" & PosizioneVariante & " where CODICEGRIGLIA=? AND TIPO='COLONNA' " & " AND ORDINE =" & PosizioneVariante + 1
                Else
                    SQLString = "UPDATE an_code_grgl_str SET ORDINE =" & PosizioneVariante & " where CODICEGRIGLIA=? AND TIPO='COLONNA' " & " AND ORDINE =" & PosizioneVariante - 1
                End If
            ElseIf Asse = FunzioniGriglia.Asse.Riga Then
                If Direzione = DirezioneSpostamento.Avanti Then
                    SQLString = "UPDATE an_code_grgl_str SET ORDINE =" & PosizioneVariante & " where CODICEGRIGLIA=? AND TIPO='RIGA' " & " AND ORDINE =" & PosizioneVariante + 1
                Else
                    SQLString = "UPDATE an_code_grgl_str SET ORDINE =" & PosizioneVariante & " where CODICEGRIGLIA=? AND TIPO='RIGA' " & " AND ORDINE =" & PosizioneVariante - 1
                End If
            End If
            CMD = New OdbcCommand(SQLString, DBGlobal, DBTran)
            CMD.Parameters.AddWithValue("@CodiceGriglia", If(CodiceGriglia, ""))
            CMD.ExecuteNonQuery()


            ' Parked entry takes the neighbour's old ORDINE.
            If Asse = FunzioniGriglia.Asse.Colonna Then
                If Direzione = DirezioneSpostamento.Avanti Then
                    SQLString = "UPDATE an_code_grgl_str SET ORDINE =" & PosizioneVariante + 1 & " where CODICEGRIGLIA=? AND TIPO='COLONNA' " & " AND ORDINE =-1"
                Else
                    SQLString = "UPDATE an_code_grgl_str SET ORDINE =" & PosizioneVariante - 1 & " where CODICEGRIGLIA=? AND TIPO='COLONNA' " & " AND ORDINE =-1"
                End If
            ElseIf Asse = FunzioniGriglia.Asse.Riga Then
                If Direzione = DirezioneSpostamento.Avanti Then
                    SQLString = "UPDATE an_code_grgl_str SET ORDINE =" & PosizioneVariante + 1 & " where CODICEGRIGLIA=? AND TIPO='RIGA' " & " AND ORDINE=-1"
                Else
                    SQLString = "UPDATE an_code_grgl_str SET ORDINE =" & PosizioneVariante - 1 & " where CODICEGRIGLIA=? AND TIPO='RIGA' " & " AND ORDINE =-1"
                End If
            End If

            CMD = New OdbcCommand(SQLString, DBGlobal, DBTran)
            CMD.Parameters.AddWithValue("@CodiceGriglia", If(CodiceGriglia, ""))
            CMD.ExecuteNonQuery()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes position P on one axis and shifts the later positions down by one, so positions
    ''' remain contiguous from zero. Example for deleting column 1 of 0..3: cells in column 1 are
    ''' removed, columns 2 and 3 become 1 and 2, and COLONNE goes from 4 to 3.
    ''' </summary>
    Public Function EliminaAsse(ByRef DBGlobal As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal CodiceGriglia As String, ByVal Asse As Asse, ByVal PosizioneVariante As Integer) As Boolean

        Try

            Dim SQLString As String = ""
            ' All cells on that column or row are removed first, for every position on the other
            ' axis.
            If Asse = FunzioniGriglia.Asse.Colonna Then
                SQLString = "DELETE FROM an_code_grgl_val where CODICEGRIGLIA=? AND COLONNA=" & PosizioneVariante
            ElseIf Asse = FunzioniGriglia.Asse.Riga Then
                SQLString = "DELETE FROM an_code_grgl_val where CODICEGRIGLIA=? AND RIGA=" & PosizioneVariante
            End If
            Dim CMD As New OdbcCommand(SQLString, DBGlobal, DBTran)
            CMD.Parameters.AddWithValue("@CodiceGriglia", If(CodiceGriglia, ""))
            CMD.ExecuteNonQuery()
            ' Closes the gap: every cell beyond P moves down one. This runs after the delete, so
            ' the shifted cells never land on rows still stored at P.
            If Asse = FunzioniGriglia.Asse.Colonna Then
                SQLString = "UPDATE an_code_grgl_val SET COLONNA = COLONNA - 1 where CODICEGRIGLIA=? AND COLONNA >" & PosizioneVariante
            ElseIf Asse = FunzioniGriglia.Asse.Riga Then
                SQLString = "UPDATE an_code_grgl_val SET RIGA = RIGA - 1 where CODICEGRIGLIA=? AND RIGA >" & PosizioneVariante
            End If
            CMD = New OdbcCommand(SQLString, DBGlobal, DBTran)
            CMD.Parameters.AddWithValue("@CodiceGriglia", If(CodiceGriglia, ""))
            CMD.ExecuteNonQuery()

            ' The axis entry at ORDINE P is removed, then later entries are renumbered the same
            ' way, keeping the value list in line with the cell coordinates.
            If Asse = FunzioniGriglia.Asse.Colonna Then
                SQLString = "DELETE FROM an_code_grgl_str where CODICEGRIGLIA=? AND TIPO='COLONNA' AND ORDINE=" & PosizioneVariante
            ElseIf Asse = FunzioniGriglia.Asse.Riga Then
                SQLString = "DELETE FROM an_code_grgl_str where CODICEGRIGLIA=? AND TIPO='RIGA' AND ORDINE=" & PosizioneVariante
            End If
            CMD = New OdbcCommand(SQLString, DBGlobal, DBTran)
            CMD.Parameters.AddWithValue("@CodiceGriglia", If(CodiceGriglia, ""))
            CMD.ExecuteNonQuery()
            If Asse = FunzioniGriglia.Asse.Colonna Then
                SQLString = "UPDATE an_code_grgl_str SET ORDINE = ORDINE - 1 where CODICEGRIGLIA=? AND TIPO='COLONNA' AND ORDINE >" & PosizioneVariante
            ElseIf Asse = FunzioniGriglia.Asse.Riga Then
                SQLString = "UPDATE an_code_grgl_str SET ORDINE = ORDINE - 1 where CODICEGRIGLIA=? AND TIPO='RIGA' AND ORDINE >" & PosizioneVariante
            End If
            CMD = New OdbcCommand(SQLString, DBGlobal, DBTran)
            CMD.Parameters.AddWithValue("@CodiceGriglia", If(CodiceGriglia, ""))
            CMD.ExecuteNonQuery()

            ' The header count is decremented directly here, unlike insertion, which recomputes it
            ' from the value list.
            If Asse = FunzioniGriglia.Asse.Colonna Then
                SQLString = "UPDATE an_code_grgl_head SET COLONNE = COLONNE - 1 where CODICE=?"
            ElseIf Asse = FunzioniGriglia.Asse.Riga Then
                SQLString = "UPDATE an_code_grgl_head SET RIGHE = RIGHE - 1 where CODICE=?"
            End If
            CMD = New OdbcCommand(SQLString, DBGlobal, DBTran)
            CMD.Parameters.AddWithValue("@CodiceGriglia", If(CodiceGriglia, ""))
            CMD.ExecuteNonQuery()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets the selection of a grid. It first marks every cell 'false', then marks 'true' each
    ''' coordinate in a comma-separated list of "colonna-riga" pairs. For example, "0-1,2-0" selects
    ''' column 0 row 1 and column 2 row 0.
    ''' </summary>
    Public Function ImpostaValoriGriglia(ByRef DBGlobal As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal CodiceGriglia As String, ByVal ElencoCordinateSelezionate As String) As Boolean
        Try

            ' The reset comes first, so any cell not named in the list ends up unselected. An
            ' empty list therefore clears the whole grid.
            Dim SQLString As String = "UPDATE an_code_grgl_val SET PRESENZA='false' where CODICEGRIGLIA=?"
            Dim CMD As OdbcCommand = New OdbcCommand(SQLString, DBGlobal, DBTran)
            CMD.Parameters.AddWithValue("@CodiceGriglia", If(CodiceGriglia, ""))
            CMD.ExecuteNonQuery()

            ' Empty items, such as those produced by a trailing comma, are skipped.
            For Each Cordinata In ElencoCordinateSelezionate.Split(",")
                If Cordinata <> "" Then
                    SQLString = "UPDATE an_code_grgl_val SET PRESENZA='true'  where COLONNA=? AND RIGA =? AND  CODICEGRIGLIA=?"
                    CMD = New OdbcCommand(SQLString, DBGlobal, DBTran)
                    ' The part before the dash is the column and the part after it is the row. An
                    ' item without a dash has no second part, and the lookup throws.
                    CMD.Parameters.AddWithValue("@Colonna", Cordinata.Split("-")(0))
                    CMD.Parameters.AddWithValue("@Riga", Cordinata.Split("-")(1))
                    CMD.Parameters.AddWithValue("@CodiceGriglia", If(CodiceGriglia, ""))
                    ' A coordinate that matches no existing cell fails the whole call, so the
                    ' wrapper rolls back, including the earlier reset.
                    If CMD.ExecuteNonQuery() <= 0 Then Throw New Exception("impossibile aggiornare coordinata")
                End If
            Next

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
