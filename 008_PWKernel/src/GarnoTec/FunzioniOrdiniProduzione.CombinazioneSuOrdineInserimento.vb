' Reads and writes rows of dt_ordprz_prstme and of its child table dt_ordprz_prstme_para, scoping
' the reads and the inserts to the company in Login.Azienda. Each operation has up to three
' overloads. One opens its own connection from Login.DBAziendaString and, for writes, its own
' transaction, which it commits or rolls back. One takes an already open connection. One takes a
' connection plus an optional transaction and does the real work. Failures are logged with
' Utility.LogRecord and returned as Nothing, -1 or False instead of being rethrown, so callers
' must test the return value; the write workers never commit, leaving that to whoever owns the
' transaction.
Imports PWKernel
Imports System.Data.Odbc

Namespace Global.PWKernel
    Partial Public Class FunzioniOrdiniProduzione
        ''' <summary>
        ''' Binds each value, in order, as a VarChar parameter; ODBC matches "?" markers by
        ''' position, so Valori must list values in the same order as the markers appear in
        ''' SQLQuery. A Nothing value is sent as an empty string, and the read overloads pass
        ''' Nothing as the transaction when none is open.
        ''' </summary>
        Private Function CreaComando(ByVal DBdata As OdbcConnection, ByVal DBdataTran As OdbcTransaction, ByVal SQLQuery As String, ByVal ParamArray Valori() As String) As OdbcCommand
            Dim Comando As OdbcCommand = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            For Each Valore As String In Valori
                Comando.Parameters.Add("?", OdbcType.VarChar).Value = If(Valore, "")
            Next
            Return Comando
        End Function
        ''' <summary>
        ''' Returns the Rows of a freshly filled DataTable, so a query with no matches yields an
        ''' empty collection rather than Nothing. The connection is expected to be open already and
        ''' is left open for the caller to close.
        ''' </summary>
        Private Function LeggiRighe(ByVal DBdata As OdbcConnection, ByVal DBdataTran As OdbcTransaction, ByVal SQLQuery As String, ByVal ParamArray Valori() As String) As DataRowCollection
            Dim DS As DataTable = New DataTable
            Using DataA As OdbcDataAdapter = New OdbcDataAdapter(CreaComando(DBdata, DBdataTran, SQLQuery, Valori))
                DataA.Fill(DS)
            End Using
            Return DS.Rows
        End Function
        ''' <summary>
        ''' Self-contained overload: it owns the connection for the duration of a single lookup. The
        ''' Finally closes it even when Open or the lookup fails, and a failure to connect comes
        ''' back as Nothing.
        ''' </summary>
        Public Function RecuperaCombinazionePresseStampiMescoleSuOrdine(ByVal Chiave As String) As CombinazionePresseStampiMescoleSuOrdine
            Dim DBdata As New OdbcConnection
            Try
                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()
                ' The inner overloads swallow their own errors, so a failed query reaches this
                ' point as a Nothing result rather than as an exception.
                Dim Temp As CombinazionePresseStampiMescoleSuOrdine = RecuperaCombinazionePresseStampiMescoleSuOrdine(DBdata, Chiave)
                DBdata.Close()
                Return Temp
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            Finally
                If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            End Try
        End Function
        ''' <summary>
        ''' Same lookup on a caller-owned connection with no transaction; the caller stays
        ''' responsible for opening and closing it.
        ''' </summary>
        Public Function RecuperaCombinazionePresseStampiMescoleSuOrdine(ByRef DBdata As OdbcConnection, ByVal Chiave As String) As CombinazionePresseStampiMescoleSuOrdine
            Try
                Return RecuperaCombinazionePresseStampiMescoleSuOrdine(DBdata, Nothing, Chiave)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Worker lookup by DITTA and CHIAVE. With no matching row it returns a new, empty instance
        ''' rather than Nothing, so Nothing means an error occurred. If several rows matched, each
        ''' iteration overwrites Temp and the last row read wins.
        ''' </summary>
        Public Function RecuperaCombinazionePresseStampiMescoleSuOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As String) As CombinazionePresseStampiMescoleSuOrdine
            Try
                Dim Temp As New CombinazionePresseStampiMescoleSuOrdine
                Dim SQLQuery As String = "SELECT * FROM dt_ordprz_prstme WHERE DITTA=? AND CHIAVE=?"
                ' Concatenating with "" turns a Nothing company code into an empty string before
                ' binding; the order DITTA then CHIAVE matches the two markers.
                For Each myrow As DataRow In LeggiRighe(DBdata, DBdataTran, SQLQuery, Login.Azienda & "", Chiave)
                    Temp = RiempiStrutturaCombinazionePresseStampiMescoleSuOrdine(myrow)
                Next
                Return Temp
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Self-contained lookup by CHIAVEORDINE instead of CHIAVE, with the same open, delegate,
        ''' close and Nothing-on-error pattern.
        ''' </summary>
        Public Function RecuperaCombinazionePresseStampiMescoleSuOrdine_DaChiaveOrdine(ByVal ChiaveOrdine As String) As CombinazionePresseStampiMescoleSuOrdine
            Dim DBdata As New OdbcConnection
            Try
                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()
                Dim Temp As CombinazionePresseStampiMescoleSuOrdine = RecuperaCombinazionePresseStampiMescoleSuOrdine_DaChiaveOrdine(DBdata, Nothing, ChiaveOrdine)
                DBdata.Close()
                Return Temp
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            Finally
                If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            End Try
        End Function
        Public Function RecuperaCombinazionePresseStampiMescoleSuOrdine_DaChiaveOrdine(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As String) As CombinazionePresseStampiMescoleSuOrdine
            Try
                Return RecuperaCombinazionePresseStampiMescoleSuOrdine_DaChiaveOrdine(DBdata, Nothing, ChiaveOrdine)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Builds its command inline instead of through LeggiRighe, but gives the same result: the
        ''' last matching row, or an empty instance when none match. Here both the command and the
        ''' adapter are disposed once the table is filled.
        ''' </summary>
        Public Function RecuperaCombinazionePresseStampiMescoleSuOrdine_DaChiaveOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As String) As CombinazionePresseStampiMescoleSuOrdine
            Try
                Dim Temp As New CombinazionePresseStampiMescoleSuOrdine
                Dim SQLQuery As String = "SELECT * FROM dt_ordprz_prstme WHERE DITTA=? AND CHIAVEORDINE=?"
                Dim Comando As OdbcCommand = Nothing
                ' OdbcCommand has separate constructors with and without a transaction; this
                ' branch picks the one that fits the argument.
                If DBdataTran IsNot Nothing Then
                    Comando = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
                Else
                    Comando = New OdbcCommand(SQLQuery, DBdata)
                End If
                ' Parameters are added in the same order as the markers: company first, then the
                ' order key.
                Comando.Parameters.Add("?", OdbcType.VarChar).Value = Login.Azienda & ""
                Comando.Parameters.Add("?", OdbcType.VarChar).Value = If(ChiaveOrdine, "")
                Dim DS As DataTable = New DataTable
                Using Comando
                    Using DataA As OdbcDataAdapter = New OdbcDataAdapter(Comando)
                        DataA.Fill(DS)
                    End Using
                End Using
                For Each myrow As DataRow In DS.Rows
                    Temp = RiempiStrutturaCombinazionePresseStampiMescoleSuOrdine(myrow)
                Next
                Return Temp
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Opens a connection and a transaction, delegates the insert, and commits only when a
        ''' positive key comes back. The new CHIAVE is returned; any failure is rolled back and
        ''' reported as -1.
        ''' </summary>
        Public Function InserisciCombinazionePresseStampiMescoleSuOrdine(ByVal Pressa As String,
                                                                         ByVal Stampo As String,
                                                                         ByVal Mescola As String,
                                                                         ByVal Prodotto As String,
                                                                         ByVal Fornitore As String,
                                                                         ByVal ChiaveDettaglioStampo As Integer,
                                                                         ByVal Domanda1 As Boolean,
                                                                         ByVal Domanda2 As Boolean,
                                                                         ByVal Domanda3 As Boolean,
                                                                         ByVal AttivaSegnalazione As Boolean,
                                                                         ByVal NumeroEsitiNegativi As Integer) As Integer
            Dim DBdata As New OdbcConnection
            Dim DBdataTran As OdbcTransaction = Nothing
            Try
                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()
                DBdataTran = DBdata.BeginTransaction()
                Dim Temp As Integer = InserisciCombinazionePresseStampiMescoleSuOrdine(DBdata, DBdataTran, Pressa, Stampo, Mescola, Prodotto, Fornitore, ChiaveDettaglioStampo, Domanda1, Domanda2, Domanda3, AttivaSegnalazione, NumeroEsitiNegativi)
                ' The worker returns -1 instead of throwing when it fails, so this test is what
                ' sends a failed insert to the rollback in the Catch.
                If Temp <= 0 Then Throw New Exception("er_InserisciCombinazionePresseStampiMescoleSuOrdine")
                DBdataTran.Commit()
                DBdata.Close()
                Return Temp
            Catch ex As Exception
                If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
                Utility.LogRecord(ex, Login.Utente)
                Return -1
            Finally
                If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            End Try
        End Function
        ''' <summary>
        ''' Worker insert inside the caller's transaction. It computes the next key, copies the
        ''' order number and date from the production order row, and writes the combination with the
        ''' confirmation fields at their starting values. It returns the new key, or -1 when
        ''' anything fails; nothing is committed here.
        ''' </summary>
        Public Function InserisciCombinazionePresseStampiMescoleSuOrdine(ByRef DBdata As OdbcConnection,
                                                                         ByRef DBdataTran As OdbcTransaction,
                                                                         ByVal ChiaveOrdineProduzione As Integer,
                                                                         ByVal Pressa As String,
                                                                         ByVal Stampo As String,
                                                                         ByVal Mescola As String,
                                                                         ByVal Prodotto As String,
                                                                         ByVal ChiaveDettaglioStampo As Integer,
                                                                         ByVal Domanda1 As Boolean,
                                                                         ByVal Domanda2 As Boolean,
                                                                         ByVal Domanda3 As Boolean,
                                                                         ByVal AttivaSegnalazione As Boolean,
                                                                         ByVal NumeroEsitiNegativi As Integer) As Integer
            Try
                Dim NewK As Integer = 1
                ' The maximum is taken over the whole table, not per company, so keys are unique
                ' across all companies. For example, with a current maximum of 41 the new row gets
                ' 42.
                Dim SQLQuery As String = "SELECT MAX(CHIAVE) FROM dt_ordprz_prstme"
                Dim Comando As OdbcCommand = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
                ' The scalar is turned into text; if that text is empty, as when the table has no
                ' rows, NewK stays at 1 and numbering starts there.
                Dim tmp As String = Comando.ExecuteScalar & ""
                If tmp <> "" Then NewK = Integer.Parse(tmp) + 1
                ' Only NumeroOrdine and DataOrdine are used from this row. If the lookup yields
                ' Nothing, reading either member throws, and the Catch returns -1.
                Dim ORDPRZ As OrdineProduzione = RecuperaRigaOrdineProduzione(DBdata, DBdataTran, ChiaveOrdineProduzione, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                Dim ConfermaAvvio As Integer = 0
                ' ATTIVASEGNALAZIONE is stored as the integer 1 or 0 rather than as a boolean
                ' literal.
                If AttivaSegnalazione Then ConfermaAvvio = 1
                ' The eight "?" markers are, in order, PWUTENTE, PWPROGRAMMA, DITTA, NUMEROORDINE,
                ' PRESSA, STAMPO, MESCOLA and PRODOTTO; they must stay aligned with the eight
                ' values passed to CreaComando below. Every other column is written as a literal.
                SQLQuery = "INSERT INTO dt_ordprz_prstme (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
                SQLQuery += "CHIAVE,CHIAVEORDINE,NUMEROORDINE,DATAORDINE,PRESSA,STAMPO,MESCOLA,PRODOTTO,CHIAVEDETTAGLIOSTAMPO,DOMANDA1,DOMANDA2,DOMANDA3,"
                SQLQuery += "INIZIOCONFERMATO,DATAINIZIOCONFERMATO,UTENTEINIZIOCONFERMATO,"
                SQLQuery += "DIPENDENTEBENESTAREAVVIO,DATAORABENESTAREAVVIO,ATTIVASEGNALAZIONE,NUMEROESITINEGATIVI)"
                SQLQuery += " VALUES(0,'','',"
                SQLQuery += "CURRENT_TIMESTAMP,?,?,"
                ' STATO starts as an empty string, while CHIAVE and CHIAVEORDINE are written as
                ' unquoted integers.
                SQLQuery += "?,''," & NewK & "," & ChiaveOrdineProduzione & ","
                ' DataOrdine is concatenated without quotes, so its text form must already be a
                ' literal the DATAORDINE column accepts.
                SQLQuery += "?," & ORDPRZ.DataOrdine & ","
                SQLQuery += "?,"
                SQLQuery += "?,"
                SQLQuery += "?,"
                SQLQuery += "?,"
                SQLQuery += "" & ChiaveDettaglioStampo & ","
                ' Booleans are stored as the text 'true' or 'false', the lowercase form of
                ' Boolean.ToString, after passing through Utility.ValidateString.
                SQLQuery += "'" & Utility.ValidateString(Domanda1.ToString.ToLower, TelnoVan.TelnoVan.MatchType.CostantString) & "',"
                SQLQuery += "'" & Utility.ValidateString(Domanda2.ToString.ToLower, TelnoVan.TelnoVan.MatchType.CostantString) & "',"
                SQLQuery += "'" & Utility.ValidateString(Domanda3.ToString.ToLower, TelnoVan.TelnoVan.MatchType.CostantString) & "',"
                ' The confirmation block starts unconfirmed: INIZIOCONFERMATO 'false',
                ' DATAINIZIOCONFERMATO 0 and an empty confirming user, followed by an empty
                ' approving employee and a null approval timestamp.
                SQLQuery += "'false',0,'',"
                SQLQuery += "'',null,"
                SQLQuery += "" & ConfermaAvvio & "," & NumeroEsitiNegativi & ")"
                Comando = CreaComando(DBdata, DBdataTran, SQLQuery, Login.Utente & "", Login.ApplicazioneDelTab & "", Login.Azienda & "", ORDPRZ.NumeroOrdine & "", Pressa, Stampo, Mescola, Prodotto)
                ' Exactly one affected row is required; any other count is treated as a failure.
                If Comando.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciCombinazionePresseStampiMescoleSuOrdine")
                Return NewK
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return -1
            End Try
        End Function
        ''' <summary>
        ''' Transactional wrapper for the answers update. It commits only when the worker returns
        ''' True and rolls back on any exception, including the one raised when the worker reports
        ''' False.
        ''' </summary>
        Public Function ModificaDomandeCombinazionePressaStampiMescoleSuOrdine(ByVal ChiaveOrdine As Integer, ByVal Domanda1 As Boolean, ByVal Domanda2 As Boolean, ByVal Domanda3 As Boolean,
                                                                               ByVal InizioConfermato As Boolean) As Boolean
            Dim DBdata As New OdbcConnection
            Dim DBdataTran As OdbcTransaction = Nothing
            Try
                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()
                DBdataTran = DBdata.BeginTransaction()
                If ModificaDomandeCombinazionePressaStampiMescoleSuOrdine(DBdata, DBdataTran, ChiaveOrdine, Domanda1, Domanda2, Domanda3, InizioConfermato) = False Then Throw New Exception("er_ModificaDomandeCombinazionePressaStampiMescoleSuOrdine")
                DBdataTran.Commit()
                DBdata.Close()
                Return True
            Catch ex As Exception
                If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
                Utility.LogRecord(ex, Login.Utente)
                Return False
            Finally
                If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            End Try
        End Function
        ''' <summary>
        ''' Worker update that writes the three answers and the confirmation flag for the row with
        ''' the given CHIAVEORDINE. Parameter values are collected in Valori in the same order as
        ''' their markers are appended, so the list and the SQL must grow together.
        ''' </summary>
        Public Function ModificaDomandeCombinazionePressaStampiMescoleSuOrdine(ByRef DBdata As OdbcConnection,
                                                                         ByRef DBdataTran As OdbcTransaction,
                                                                         ByVal ChiaveOrdine As Integer,
                                                                         ByVal Domanda1 As Boolean,
                                                                         ByVal Domanda2 As Boolean,
                                                                         ByVal Domanda3 As Boolean,
                                                                         ByVal InizioConfermato As Boolean) As Boolean
            Try

                Dim Valori As New List(Of String)
                Dim SQLQuery As String = "UPDATE dt_ordprz_prstme"
                SQLQuery += " SET PWDATA=CURRENT_TIMESTAMP,"
                SQLQuery += " PWUTENTE=?,"
                Valori.Add(Login.Utente & "")
                SQLQuery += " PWPROGRAMMA=?,"
                Valori.Add(Login.ApplicazioneDelTab & "")
                SQLQuery += " DOMANDA1='" & Domanda1.ToString.ToLower & "',"
                SQLQuery += " DOMANDA2='" & Domanda2.ToString.ToLower & "',"
                SQLQuery += " DOMANDA3='" & Domanda3.ToString.ToLower & "',"
                SQLQuery += " INIZIOCONFERMATO='" & InizioConfermato.ToString.ToLower & "',"
                ' When InizioConfermato is False, the confirmation date and user and the approval
                ' date and employee are left out of the SET list, so their stored values stay
                ' unchanged.
                If InizioConfermato Then
                    ' The date is written as an unquoted eight-digit year-month-day number, while
                    ' the approval timestamp below is a quoted invariant-culture string, so each
                    ' matches its own column format.
                    SQLQuery += " DATAINIZIOCONFERMATO=" & Date.Now.ToString("yyyyMMdd") & ","
                    SQLQuery += " UTENTEINIZIOCONFERMATO=?,"
                    Valori.Add(Login.Utente & "")

                    SQLQuery += " DATAORABENESTAREAVVIO='" & Date.Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
                    SQLQuery += " DIPENDENTEBENESTAREAVVIO=?,"
                    Valori.Add(Login.ElementoCollegato & "")

                End If
                ' Every SET fragment ends with a comma, so the final one is removed before WHERE
                ' to keep the SQL valid whichever branch ran.
                If SQLQuery.EndsWith(",") Then SQLQuery = SQLQuery.Remove(SQLQuery.Length - 1, 1)
                ' The row is matched on CHIAVEORDINE alone. Because exactly one affected row is
                ' required below, no match or several matches both make the method return False.
                SQLQuery += " WHERE CHIAVEORDINE=" & ChiaveOrdine
                Dim Comando As OdbcCommand = CreaComando(DBdata, DBdataTran, SQLQuery, Valori.ToArray())
                If Comando.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciRigaLiberaOrdineAcquisto_Dati")
                Return True
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Self-contained read of one parameter row by CHIAVE, with the same connection handling as
        ''' the other read wrappers.
        ''' </summary>
        Public Function RecuperaCombinazionePresseStampiMescoleSuordine_Parametro(ByVal Chiave As String) As CombinazionePresseStampiMescole_Parametro
            Dim DBdata As New OdbcConnection
            Try
                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()
                Dim Temp As CombinazionePresseStampiMescole_Parametro = RecuperaCombinazionePresseStampiMescoleSuordine_Parametro(DBdata, Nothing, Chiave)
                DBdata.Close()
                Return Temp
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            Finally
                If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            End Try
        End Function
        ''' <summary>
        ''' Parameter lookup on a caller-owned connection with no transaction.
        ''' </summary>
        Public Function RecuperaCombinazionePresseStampiMescoleSuordine_Parametro(ByRef DBdata As OdbcConnection, ByVal Chiave As String) As CombinazionePresseStampiMescole_Parametro
            Try
                Return RecuperaCombinazionePresseStampiMescoleSuordine_Parametro(DBdata, Nothing, Chiave)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Worker for dt_ordprz_prstme_para by DITTA and CHIAVE. It returns the last matching row,
        ''' an empty instance when there is no match, or Nothing on error.
        ''' </summary>
        Public Function RecuperaCombinazionePresseStampiMescoleSuordine_Parametro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As String) As CombinazionePresseStampiMescole_Parametro
            Try
                Dim Temp As New CombinazionePresseStampiMescole_Parametro
                Dim SQLQuery As String = "SELECT * FROM dt_ordprz_prstme_para WHERE DITTA=? AND CHIAVE=?"
                For Each myrow As DataRow In LeggiRighe(DBdata, DBdataTran, SQLQuery, Login.Azienda & "", Chiave)
                    Temp = RiempiStrutturaCombinazionePresseStampiMescole_Parametro(myrow)
                Next
                Return Temp
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Self-contained read of every parameter row that belongs to one combination.
        ''' </summary>
        Public Function RecuperaCombinazionePresseStampiMescoleSuOrdine_Parametri_DaChiaveCombinazione(ByVal ChiaveCombinazione As String) As List(Of CombinazionePresseStampiMescole_Parametro)
            Dim DBdata As New OdbcConnection
            Try
                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()
                Dim Temp As List(Of CombinazionePresseStampiMescole_Parametro) = RecuperaCombinazionePresseStampiMescoleSuOrdine_Parametri_DaChiaveCombinazione(DBdata, Nothing, ChiaveCombinazione)
                DBdata.Close()
                Return Temp
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            Finally
                If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            End Try
        End Function
        ''' <summary>
        ''' List lookup on a caller-owned connection with no transaction.
        ''' </summary>
        Public Function RecuperaCombinazionePresseStampiMescoleSuOrdine_Parametri_DaChiaveCombinazione(ByRef DBdata As OdbcConnection, ByVal ChiaveCombinazione As String) As List(Of CombinazionePresseStampiMescole_Parametro)
            Try
                Return RecuperaCombinazionePresseStampiMescoleSuOrdine_Parametri_DaChiaveCombinazione(DBdata, Nothing, ChiaveCombinazione)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Collects every row for the combination into a list. No match gives an empty list, while
        ''' Nothing is returned only on error, so callers can tell the two apart.
        ''' </summary>
        Public Function RecuperaCombinazionePresseStampiMescoleSuOrdine_Parametri_DaChiaveCombinazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveCombinazione As String) As List(Of CombinazionePresseStampiMescole_Parametro)
            Try
                Dim Temp As New List(Of CombinazionePresseStampiMescole_Parametro)
                Dim SQLQuery As String = "SELECT * FROM dt_ordprz_prstme_para WHERE DITTA=? AND CHIAVECOMBINAZIONE=?"
                For Each myrow As DataRow In LeggiRighe(DBdata, DBdataTran, SQLQuery, Login.Azienda & "", ChiaveCombinazione)
                    Temp.Add(RiempiStrutturaCombinazionePresseStampiMescole_Parametro(myrow))
                Next
                Return Temp
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Transactional wrapper for adding one parameter to a combination. It commits only when
        ''' the worker returns True and otherwise rolls back and returns False.
        ''' </summary>
        Public Function InserisciCombinazionePresseStampiMescoleSuOrdine_Parametri(ByVal ChiaveCombinazione As Integer, ByVal CodiceParametro As String, ByVal ValoreTestuale As String,
                                                                                   ByVal ValoreNumerico1 As Decimal, ByVal ValoreNumerico2 As Decimal, ByVal TipoTolleranza As TipoTolleranza, ByVal Tolleranza As Decimal) As Boolean
            Dim DBdata As New OdbcConnection
            Dim DBdataTran As OdbcTransaction = Nothing
            Try
                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()
                DBdataTran = DBdata.BeginTransaction()
                If InserisciCombinazionePresseStampiMescoleSuOrdine_Parametri(DBdata, DBdataTran, ChiaveCombinazione, CodiceParametro, ValoreTestuale, ValoreNumerico1, ValoreNumerico2, TipoTolleranza, Tolleranza) = False Then Throw New Exception("er_InserisciCombinazionePresseStampiMescoleSuOrdine_Parametri")
                DBdataTran.Commit()
                DBdata.Close()
                Return True
            Catch ex As Exception
                If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
                Utility.LogRecord(ex, Login.Utente)
                Return False
            Finally
                If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            End Try
        End Function
        ''' <summary>
        ''' Worker insert that looks up the technical specification for CodiceParametro and copies
        ''' its description, type, comparison type, unit and decimals into the new row. The numeric
        ''' values are rounded to that number of decimals before being written.
        ''' </summary>
        Public Function InserisciCombinazionePresseStampiMescoleSuOrdine_Parametri(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveCombinazione As Integer, ByVal CodiceParametro As String, ByVal ValoreTestuale As String,
                                                                                   ByVal ValoreNumerico1 As Decimal, ByVal ValoreNumerico2 As Decimal, ByVal TipoTolleranza As TipoTolleranza, ByVal Tolleranza As Decimal) As Boolean
            Try
                Dim TempFunzioniAnagrafiche As FunzioniAnagrafiche = New FunzioniAnagrafiche(Login)
                ' If the specification cannot be read and ST is Nothing, the member reads below
                ' throw, and the Catch returns False.
                Dim ST As FunzioniAnagrafiche.SpecificaTecnica = TempFunzioniAnagrafiche.RecuperaSpecificaTecnica(DBdata, DBdataTran, CodiceParametro)
                Dim SQLQuery As String = "INSERT INTO dt_ordprz_prstme_para (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
                SQLQuery += "CHIAVE,CHIAVECOMBINAZIONE,CODICEPARAMETRO,DESCRIZIONEPARAMETRO,TIPOPARAMETRO,TIPOCONFRONTOPARAMETRO,UM,DECIMALI,VALORETESTUALE,VALORENUMERICO1,VALORENUMERICO2,TIPOTOLLERANZA,TOLLERANZA)"
                SQLQuery += " VALUES(0,'','',"
                ' The seven "?" markers are, in order, PWUTENTE, PWPROGRAMMA, DITTA,
                ' CODICEPARAMETRO, DESCRIZIONEPARAMETRO, UM and VALORETESTUALE; they must match
                ' the seven values passed to CreaComando.
                SQLQuery += "CURRENT_TIMESTAMP,?,?,"
                SQLQuery += "?,''," & ""
                ' The key is computed inside the INSERT itself. COALESCE yields 1 when the table
                ' is empty, and otherwise the maximum across all companies plus one; for example,
                ' a maximum of 9 gives 10.
                SQLQuery += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ordprz_prstme_para AS NEWK),"
                SQLQuery += "" & ChiaveCombinazione & ","
                SQLQuery += "?,"
                SQLQuery += "?,"
                ' Enum members are written as their underlying integer values.
                SQLQuery += "" & CInt(ST.Tipo) & ","
                SQLQuery += "" & CInt(ST.TipoConfronto) & ","
                SQLQuery += "?,"
                SQLQuery += "" & ST.Decimali & ","
                SQLQuery += "?,"
                ' Math.Round on a Decimal rounds halves to even by default, so 2.345 at two
                ' decimals becomes 2.34. Replacing "," with "." keeps the SQL literal valid under
                ' cultures that use a decimal comma, turning 2,34 into 2.34.
                SQLQuery += "" & Math.Round(ValoreNumerico1, ST.Decimali).ToString.Replace(",", ".") & ","
                SQLQuery += "" & Math.Round(ValoreNumerico2, ST.Decimali).ToString.Replace(",", ".") & ","
                SQLQuery += "" & CInt(TipoTolleranza) & ","
                SQLQuery += "" & Math.Round(Tolleranza, ST.Decimali).ToString.Replace(",", ".") & ")"
                Dim Comando As OdbcCommand = CreaComando(DBdata, DBdataTran, SQLQuery, Login.Utente & "", Login.ApplicazioneDelTab & "", Login.Azienda & "", CodiceParametro, ST.Descrizione, ST.Um, ValoreTestuale)
                ' Exactly one inserted row is required; any other count is reported as False.
                If Comando.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciCombinazionePresseStampiMescoleDaOrdine")
                Return True
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return False
            End Try
        End Function

    End Class
End Namespace
