' Maintains per-location stock, with rows in dt_maga_ubi_gia keyed by warehouse, location, product
' and lot key, and derives past stock by netting load and unload movements from dt_maga_ubi_mov.
' Most operations come as three overloads: one opens its own connection from
' Login.DBAziendaString, one takes an open connection, and one also takes a transaction. The first
' two forward to the third, passing Nothing for the transaction. Every query accepts rows whose
' DITTA is null, empty or equal to Login.Azienda, and the readers skip rows with a non-empty
' STATO. Failures are logged and returned as 0 or False, so a caller cannot tell an error from
' zero stock.
Partial Public Class FunzioniMagazzino

    ''' <summary>
    ''' Runs the transactional overload inside its own connection and transaction, so the update
    ''' commits on its own; a False from the inner call becomes an exception so the catch block
    ''' rolls back.
    ''' </summary>
    Private Function ModificaRigaGiacenzaUbicazione(ByVal Magazzino As String, ByVal Ubicazione As String, ByVal Prodotto As String, _
                                                    ByVal ChiaveLotto As Integer, ByVal Quantita As Decimal, _
                                                    ByVal DataUltimaMovimentazioneIngresso As Integer, ByVal DataUltimaMovimentazioneUscita As Integer) As Boolean
        Dim DBDati As New Odbc.OdbcConnection
        Dim DBDatiTransazione As Odbc.OdbcTransaction = Nothing
        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            DBDatiTransazione = DBDati.BeginTransaction()

            If Not Me.ModificaRigaGiacenzaUbicazione(DBDati, DBDatiTransazione, Magazzino, Ubicazione, Prodotto, ChiaveLotto, Quantita, DataUltimaMovimentazioneIngresso, DataUltimaMovimentazioneUscita) Then Throw New Exception("er_ModificaRigaGiacenzaUbicazione")

            DBDatiTransazione.Commit()
            DBDati.Close()
            Return True
        Catch ex As Exception
            ' The transaction is still Nothing when Open or BeginTransaction failed, and then
            ' there is nothing to roll back.
            If Not DBDatiTransazione Is Nothing Then DBDatiTransazione.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBDati.State <> ConnectionState.Closed Then DBDati.Close()
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the quantity of one stock row with an absolute value, not a delta, inside the
    ''' caller's transaction; commit and rollback stay with the caller, and no row is inserted when
    ''' none exists.
    ''' </summary>
    Private Function ModificaRigaGiacenzaUbicazione(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Magazzino As String, ByVal Ubicazione As String, ByVal Prodotto As String, _
                                                    ByVal ChiaveLotto As Integer, ByVal Quantita As Decimal, _
                                                    ByVal DataUltimaMovimentazioneIngresso As Integer, ByVal DataUltimaMovimentazioneUscita As Integer) As Boolean
        Try

            Dim Strsql As String = "UPDATE dt_maga_ubi_gia"
            Strsql += " SET PWDATA=CURRENT_TIMESTAMP,"
            Strsql += " PWUTENTE='" & Login.Utente & "',"
            Strsql += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Strsql += " STATO='',"
            ' Rounds to six decimals and swaps a comma separator for a dot so the SQL literal
            ' parses; 12.3456789 becomes 12.345679, which a comma culture prints as "12,345679"
            ' and the Replace turns back into "12.345679".
            Strsql += " QUANTITA=" & Math.Round(Quantita, 6).ToString.Replace(",", ".")
            ' Each date column is written only when Utility.IsDate accepts the value; otherwise
            ' the row keeps its previous date.
            If Utility.IsDate(DataUltimaMovimentazioneIngresso) Then
                Strsql += " , DATAULTIMAMOVIMENTAZIONEINGRESSO = " & DataUltimaMovimentazioneIngresso
            End If
            If Utility.IsDate(DataUltimaMovimentazioneUscita) Then
                Strsql += " , DATAULTIMAMOVIMENTAZIONEUSCITA = " & DataUltimaMovimentazioneUscita
            End If
            ' A row stored with blank DITTA matches as well as one carrying the current company,
            ' so both count toward the single-row check below.
            Strsql += " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            Strsql += " AND MAGAZZINO='" & Utility.ValidateString(Magazzino, 4) & "'"
            Strsql += " AND UBICAZIONE='" & Utility.ValidateString(Ubicazione, 4) & "'"
            Strsql += " AND PRODOTTO='" & Utility.ValidateString(Prodotto, 4) & "'"
            Strsql += " AND CHIAVELOTTO=" & ChiaveLotto

            Dim DBCommand As New Odbc.OdbcCommand(Strsql, DBdata, DBdataTran)
            ' Anything other than exactly one affected row is an error: 0 when the key is missing,
            ' 2 when, for example, a blank-DITTA row and a company row share the key. In the
            ' second case the update has already run inside the caller's transaction, so the
            ' caller must roll back on False.
            If 1 <> DBCommand.ExecuteNonQuery Then Throw New Exception("er_UPDATE dt_maga_ubi_gia_" & Magazzino & "_" & Ubicazione & "_" & Prodotto & "_" & ChiaveLotto)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection without a transaction; a failure to open or query returns 0.
    ''' </summary>
    Public Function CalcolaQuantitaGiacenzaUbicazioneAttuale(ByVal Prodotto As String, ByVal FiltroUbicazione As String) As Double
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Quan As Double = Me.CalcolaQuantitaGiacenzaUbicazioneAttuale(DBData, Nothing, Prodotto, FiltroUbicazione)

            DBData.Close()
            Return Quan
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Forwards with no transaction, so the command runs outside any transaction.
    ''' </summary>
    Public Function CalcolaQuantitaGiacenzaUbicazioneAttuale(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal Prodotto As String, ByVal FiltroUbicazione As String) As Double
        Try
            Return Me.CalcolaQuantitaGiacenzaUbicazioneAttuale(DBdata, Nothing, Prodotto, FiltroUbicazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Total stock of one product in every warehouse and lot, because no MAGAZZINO or CHIAVELOTTO
    ''' condition is applied; rows whose STATO is set are left out.
    ''' </summary>
    Public Function CalcolaQuantitaGiacenzaUbicazioneAttuale(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Prodotto As String, ByVal FiltroUbicazione As String) As Double
        Try
            Dim Quan As Double = 0

            ' ExecuteScalar reads the SUM of QUANTITA taken across all matching rows.
            Dim Strsql As String = "SELECT SUM(QUANTITA) AS QUANTITA FROM dt_maga_ubi_gia WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"

            ' A Nothing or blank filter adds no location condition, which gives the product's
            ' total across all locations.
            If (FiltroUbicazione Is Nothing OrElse FiltroUbicazione.Trim = "") = False Then Strsql += " AND UBICAZIONE='" & Utility.ValidateString(FiltroUbicazione.Trim, 4) & "'"

            Strsql += " AND PRODOTTO =?"

            Dim DBcommand As Odbc.OdbcCommand = Nothing
            ' When a transaction is open on the connection, the command has to carry it or ADO.NET
            ' refuses to execute it; this choice lets the same code serve both cases.
            If DBdataTran Is Nothing Then DBcommand = New Odbc.OdbcCommand(Strsql, DBdata) Else DBcommand = New Odbc.OdbcCommand(Strsql, DBdata, DBdataTran)
            ' A Nothing product is sent as an empty string, which matches only rows with
            ' PRODOTTO=''.
            DBcommand.Parameters.AddWithValue("@PRODOTTO", If(Prodotto, ""))
            Dim DBReader As Object = DBcommand.ExecuteScalar
            ' SUM over no matching rows yields DBNull, which leaves Quan at 0.
            If Not DBReader Is Nothing AndAlso DBReader IsNot System.DBNull.Value Then Quan = Double.Parse(DBReader)

            Return Quan
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection for the dated calculation; errors yield 0.
    ''' </summary>
    Public Function CalcolaQuantitaGiacenzaUbicazioneAllaData(ByVal Ubicazione As String, ByVal Prodotto As String, ByVal Data As Integer) As Double
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Quan As Double = Me.CalcolaQuantitaGiacenzaUbicazioneAllaData(DBData, Nothing, Ubicazione, Prodotto, Data)

            DBData.Close()
            Return Quan
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Forwards with no transaction.
    ''' </summary>
    Public Function CalcolaQuantitaGiacenzaUbicazioneAllaData(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal Ubicazione As String, ByVal Prodotto As String, ByVal Data As Integer) As Double
        Try
            Return Me.CalcolaQuantitaGiacenzaUbicazioneAllaData(DBdata, Nothing, Ubicazione, Prodotto, Data)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds a location's stock as it stood before the given date by taking the current stock
    ''' and undoing every movement dated on or after it. For example, current 100, loads since then
    ''' 20 and unloads since then 5 give 100 - 20 + 5 = 85.
    ''' </summary>
    Public Function CalcolaQuantitaGiacenzaUbicazioneAllaData(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Ubicazione As String, ByVal Prodotto As String, ByVal Data As Integer) As Double
        Try
            ' Ubicazione is passed as the filter, so a blank value starts from the product's total
            ' over all locations, while the movement queries below still look for UBICAZIONE=''.
            Dim Quan As Double = Me.CalcolaQuantitaGiacenzaUbicazioneAttuale(DBdata, DBdataTran, Prodotto, Ubicazione)

            Dim Strsql As String = "SELECT SUM(QUANTITA) AS QUANTITA FROM dt_maga_ubi_mov "
            Strsql += " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            Strsql += " AND UBICAZIONE=? AND PRODOTTO=?"
            ' The comparison is >= on the integer, so movements dated exactly on Data are also
            ' undone, and the result is the stock before any movement of that day.
            Strsql += " AND DATA>=" & Data
            Strsql += " AND SEGNO='+'"
            Strsql += " GROUP BY PRODOTTO"

            Dim DBcommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then DBcommand = New Odbc.OdbcCommand(Strsql, DBdata) Else DBcommand = New Odbc.OdbcCommand(Strsql, DBdata, DBdataTran)
            DBcommand.Parameters.AddWithValue("@UBICAZIONE", If(Ubicazione, ""))
            DBcommand.Parameters.AddWithValue("@PRODOTTO", If(Prodotto, ""))
            ' Because of GROUP BY, no matching movement gives no row; ExecuteScalar then returns
            ' Nothing, which the late-bound conversion turns into 0.
            Dim q As Double = DBcommand.ExecuteScalar
            ' Loads after the date had raised the stock, so they are taken off.
            Quan -= q

            Strsql = "SELECT SUM(QUANTITA) AS QUANTITA FROM dt_maga_ubi_mov "
            Strsql += " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            Strsql += " AND UBICAZIONE=? AND PRODOTTO=?"
            Strsql += " AND DATA>=" & Data
            Strsql += " AND SEGNO='-'"
            Strsql += " GROUP BY PRODOTTO"

            ' A new command is built because the previous one holds the first query's text and
            ' parameters.
            If DBdataTran Is Nothing Then DBcommand = New Odbc.OdbcCommand(Strsql, DBdata) Else DBcommand = New Odbc.OdbcCommand(Strsql, DBdata, DBdataTran)
            DBcommand.Parameters.AddWithValue("@UBICAZIONE", If(Ubicazione, ""))
            DBcommand.Parameters.AddWithValue("@PRODOTTO", If(Prodotto, ""))
            q = DBcommand.ExecuteScalar
            ' Unloads after the date had lowered the stock, so they are added back.
            Quan += q

            Return Quan
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection for the running-balance calculation; errors yield 0.
    ''' </summary>
    Public Function CalcolaGiacenzaUbicazionePerProgressivoDaMov(ByVal Ubicazione As String, ByVal Prodotto As String, ByVal Data As Integer, ByVal ChiaveMov As Integer) As Double
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Quan As Double = Me.CalcolaGiacenzaUbicazionePerProgressivoDaMov(DBData, Nothing, Ubicazione, Prodotto, Data, ChiaveMov)

            DBData.Close()
            Return Quan
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Forwards with no transaction.
    ''' </summary>
    Public Function CalcolaGiacenzaUbicazionePerProgressivoDaMov(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal Ubicazione As String, ByVal Prodotto As String, ByVal Data As Integer, ByVal ChiaveMov As Integer) As Double
        Try
            Return Me.CalcolaGiacenzaUbicazionePerProgressivoDaMov(DBdata, Nothing, Ubicazione, Prodotto, Data, ChiaveMov)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Stock just before a given movement. Movements are ordered by (DATA, CHIAVE), and the sum
    ''' covers loads minus unloads strictly before that point. It filters on UBICAZIONE with the
    ''' value passed as Ubicazione.
    ''' </summary>
    Public Function CalcolaGiacenzaUbicazionePerProgressivoDaMov(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Ubicazione As String, ByVal Prodotto As String, ByVal Data As Integer, ByVal ChiaveMov As Integer) As Double
        ' Unlike the dated calculation, this starts from zero and uses movements only, so it
        ' ignores any difference between dt_maga_ubi_gia and the movement history.
        Try
            Dim Quan As Double = 0

            Dim Strsql As String = "SELECT SUM(QUANTITA) AS QUANTITA FROM dt_maga_ubi_mov "
            Strsql += " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') AND UBICAZIONE=? AND PRODOTTO=?"
            ' With Data=10 and ChiaveMov=7, every movement with DATA below 10 counts, and on day
            ' 10 only keys 1 to 6 count; movement 7 itself and later keys are excluded.
            Strsql += " AND (DATA<" & Data & " OR (DATA=" & Data & " AND CHIAVE<" & ChiaveMov & "))"
            Strsql += " AND SEGNO='+'"
            Strsql += " GROUP BY PRODOTTO"

            Dim DBcommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then DBcommand = New Odbc.OdbcCommand(Strsql, DBdata) Else DBcommand = New Odbc.OdbcCommand(Strsql, DBdata, DBdataTran)
            DBcommand.Parameters.AddWithValue("@UBICAZIONE", If(Ubicazione, ""))
            DBcommand.Parameters.AddWithValue("@PRODOTTO", If(Prodotto, ""))
            ' No matching rows leave q at 0 through the same Nothing conversion, so a first
            ' movement gets a running balance of 0.
            Dim q As Double = DBcommand.ExecuteScalar
            Quan += q

            Strsql = "SELECT SUM(QUANTITA) AS QUANTITA FROM dt_maga_ubi_mov "
            Strsql += " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') AND UBICAZIONE=? AND PRODOTTO=?"
            Strsql += " AND (DATA<" & Data & " OR (DATA=" & Data & " AND CHIAVE<" & ChiaveMov & "))"
            Strsql += " AND SEGNO='-'"
            Strsql += " GROUP BY PRODOTTO"

            If DBdataTran Is Nothing Then DBcommand = New Odbc.OdbcCommand(Strsql, DBdata) Else DBcommand = New Odbc.OdbcCommand(Strsql, DBdata, DBdataTran)
            DBcommand.Parameters.AddWithValue("@UBICAZIONE", If(Ubicazione, ""))
            DBcommand.Parameters.AddWithValue("@PRODOTTO", If(Prodotto, ""))
            q = DBcommand.ExecuteScalar
            Quan -= q

            Return Quan
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection to total a location; errors yield 0.
    ''' </summary>
    Public Function CalcolaQuantitaGiacenzaUbicazione(ByVal Ubicazione As String) As Double
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Quan As Double = Me.CalcolaQuantitaGiacenzaUbicazione(DBData, Nothing, Ubicazione)

            DBData.Close()
            Return Quan
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Forwards with no transaction.
    ''' </summary>
    Public Function CalcolaQuantitaGiacenzaUbicazione(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal Ubicazione As String) As Double
        Try
            Return Me.CalcolaQuantitaGiacenzaUbicazione(DBdata, Nothing, Ubicazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Sums every product, warehouse and lot stored at one location, excluding rows with STATO set.
    ''' </summary>
    Public Function CalcolaQuantitaGiacenzaUbicazione(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Ubicazione As String) As Double
        Try
            Dim Quan As Double = 0

            Dim Strsql As String = "SELECT SUM(QUANTITA) AS QUANTITA FROM dt_maga_ubi_gia WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"

            ' Unlike the product query, there is no "all locations" case here: a blank or Nothing
            ' Ubicazione trims to "" and matches only rows with UBICAZIONE=''.
            Strsql += " AND UBICAZIONE='" & Utility.ValidateString(Trim(Ubicazione), 4) & "'"

            Dim DBcommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then DBcommand = New Odbc.OdbcCommand(Strsql, DBdata) Else DBcommand = New Odbc.OdbcCommand(Strsql, DBdata, DBdataTran)
            Dim DBReader As Object = DBcommand.ExecuteScalar
            ' An empty location gives a DBNull SUM and returns 0.
            If Not DBReader Is Nothing AndAlso DBReader IsNot System.DBNull.Value Then Quan = Double.Parse(DBReader)

            Return Quan
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

#Region " RicalcolaGiacenzeUbi "

    ''' <summary>
    ''' Loads the product's quality-control parameters and passes them to the overload that does the
    ''' recalculation. It neither commits nor rolls back, so on False the caller owns the cleanup of
    ''' dbDataTran.
    ''' </summary>
    Public Function RicalcolaGiacenzeUbi(ByRef dbData As Odbc.OdbcConnection, ByRef dbDataTran As Odbc.OdbcTransaction, ByVal Prodotto As String, ByVal FiltraMagazzino As String, ByVal FiltraUbicazione As String) As Boolean
        Try
            Dim ObjFunzioniProdotti As New FunzioniProdotti(Login)
            Dim ParamControlloQualita As FunzioniProdotti.ParametriControlloQualita = ObjFunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(dbData, dbDataTran, Prodotto)
            ' A negative Chiave is treated as "no parameters found for this product" and stops the
            ' recalculation before anything runs.
            If ParamControlloQualita.Chiave < 0 Then Throw New Exception("er_objPaCoQuProd_" & Prodotto)

            ' The warehouse and location filters are passed through unchanged, and any failure
            ' inside is reported here as False after logging.
            If Not Me.RicalcolaGiacenzeUbi(dbData, dbDataTran, Prodotto, FiltraMagazzino, FiltraUbicazione, ParamControlloQualita) Then Throw New Exception("er_RicalcolaGiacenzeUbi_" & Prodotto)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
