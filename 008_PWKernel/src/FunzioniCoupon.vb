' Manages discount coupons over ODBC in three tables: per-element permission to issue coupons with
' a maximum discount (cloud_coupon_aut), the coupons themselves (dt_coupon), and their recorded
' uses (dt_coupon_use). Most operations have an outer overload that opens its own connection from
' Login.DBAziendaString, and an inner overload that takes the caller's connection and, usually, an
' optional transaction and does the work. Outer overloads of write operations open a transaction
' and commit only when the inner call reports success; otherwise they roll back. Reads fill a
' DataTable and map each row into a structure through the private RiempiStruttura helpers. The
' validation functions build on the coupon readers and return status strings.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Public Class FunzioniCoupon

    ''' <summary>
    ''' Session data: supplies the connection string, the company code written to DITTA, and the
    ''' user recorded in some log calls.
    ''' </summary>
    Private Login As StrutturaLogin
    ''' <summary>
    ''' Helper built from the same login. Here it logs errors and runs ValidateString on values
    ''' concatenated into the coupon INSERT text.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' One cloud_coupon_aut row: whether coupon issuance is enabled for an element, and its maximum
    ''' discount. Callers get a default instance (Nothing code, False, 0) when no row matches or the
    ''' read fails.
    ''' </summary>
    Public Structure Autorizzazione
        Public CodiceElemento As String
        Public AbilitaCoupon As Boolean
        Public MaxSconto As Integer
    End Structure

    ''' <summary>
    ''' Stored in TIPOUTILIZZO as 'S' or 'M'. Singolo makes ControllaCoupon reject a coupon once
    ''' Utilizzi is above zero, and makes UtilizzaCoupon delete earlier use rows.
    ''' </summary>
    Public Enum TipoUtilizzo
        Singolo = 1
        Multiplo = 2
    End Enum

    ''' <summary>
    ''' One dt_coupon row. The validity dates are yyyyMMdd integers, compared numerically with today
    ''' in the Controlla functions. In this class Utilizzi starts at 0 and is changed only by
    ''' UtilizzaCoupon and RimuoviUtilizzaCoupon. Chiave 0 is read as "not found".
    ''' </summary>
    Public Structure Coupon
        Public Chiave As Integer
        Public CodiceElemento As String
        Public Percentuale As Integer
        Public DataInizioValidita As Integer
        Public DataFineValidita As Integer
        Public CodiceCoupon As String
        Public Utilizzi As Integer
        Public TipoUtilizzo As TipoUtilizzo
    End Structure

    ''' <summary>
    ''' One dt_coupon_use row, linking a coupon to a customer and an order. The order number is
    ''' stored next to the order key at the time of use.
    ''' </summary>
    Public Structure UtilizziCoupon
        Public Chiave As Integer
        Public ChiaveCoupon As Integer
        Public Cliente As String
        Public ChiaveOrdine As Integer
        Public NumeroOrdine As String
    End Structure

    ''' <summary>
    ''' The utility helper is built from the same login, so both objects share session data.
    ''' </summary>
    Public Sub New(ByVal LoginValue As StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

#Region "Autorizzazione Coupon"

    ''' <summary>
    ''' Maps the enumerator's current DataRow into the structure through implicit conversions. A
    ''' DBNull or a non-convertible value throws, is logged, and yields the default structure.
    ''' </summary>
    Private Function RiempiStrutturaAutorizzazione(ByRef RigheDati As IEnumerator) As Autorizzazione
        Try
            Dim NewAutorizzazione = New Autorizzazione
            With NewAutorizzazione
                .CodiceElemento = RigheDati.Current("CODICEELEMENTO")
                .AbilitaCoupon = RigheDati.Current("ABILITACOUPON")
                .MaxSconto = RigheDati.Current("MAXSCONTO")
            End With
            Return NewAutorizzazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection, reads without a transaction, and closes the connection.
    ''' </summary>
    Public Function RecuperaAutorizzazione(ByVal CodiceElemento As String) As Autorizzazione
        Dim DBDatiCnn As New OdbcConnection
        Try
            DBDatiCnn.ConnectionString = Login.DBAziendaString
            DBDatiCnn.Open()
            Dim ritorno As Autorizzazione = RecuperaAutorizzazione(DBDatiCnn, Nothing, CodiceElemento)
            DBDatiCnn.Close()
            Return ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return Nothing
        Finally
            ' Closes the connection only if an exception left it open; after the normal Close this
            ' test is false.
            If DBDatiCnn.State <> ConnectionState.Closed Then : DBDatiCnn.Close() : End If
        End Try
    End Function

    ''' <summary>
    ''' Lets callers that already hold an open connection skip the transaction argument.
    ''' </summary>
    Public Function RecuperaAutorizzazione(ByRef DBdata As OdbcConnection, ByVal CodiceElemento As String) As Autorizzazione
        Try
            Return RecuperaAutorizzazione(DBdata, Nothing, CodiceElemento)
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up the authorisation for one element code. The command is rebuilt with the transaction
    ''' only when one is given, because ADO.NET refuses to run a command without its transaction on
    ''' a connection that has a pending local transaction. If several rows match, the loop keeps the
    ''' last; if none match, the default structure is returned.
    ''' </summary>
    Public Function RecuperaAutorizzazione(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal CodiceElemento As String) As Autorizzazione
        Try
            Dim NewAutorizzazione = New Autorizzazione
            Dim SQLString As String = "SELECT * FROM cloud_coupon_aut"
            SQLString = SQLString & " WHERE CODICEELEMENTO=?"

            Dim DBCmd As New OdbcCommand(SQLString, DBdata)
            If DBTran IsNot Nothing Then
                DBCmd = New OdbcCommand(SQLString, DBdata, DBTran)
            End If
            ' Appending "" turns a Nothing code into an empty string, so the bound value is never
            ' null.
            DBCmd.Parameters.AddWithValue("@CodiceElemento", CodiceElemento & "")

            Dim DBDatratore As New OdbcDataAdapter(DBCmd)
            Dim mydatatable As New DataTable
            DBDatratore.Fill(mydatatable)
            Dim RigheDati As System.Collections.IEnumerator = mydatatable.Rows.GetEnumerator()
            Do While RigheDati.MoveNext()
                NewAutorizzazione = RiempiStrutturaAutorizzazione(RigheDati)
            Loop
            Return NewAutorizzazione
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Transactional wrapper. A False from the inner call is turned into an exception, so one catch
    ''' path rolls back and logs.
    ''' </summary>
    Public Function ModificaAutorizzazioniCoupon(ByVal CodiceElemento As String, ByVal AutorizzaEmissione As Boolean, ByVal MassimoSconto As Integer) As Boolean
        Dim DBDatiCnn As New OdbcConnection
        Dim DBDatiTran As OdbcTransaction = Nothing
        Try
            DBDatiCnn.ConnectionString = Login.DBAziendaString
            DBDatiCnn.Open()
            DBDatiTran = DBDatiCnn.BeginTransaction()
            If ModificaAutorizzazioniCoupon(DBDatiCnn, DBDatiTran, CodiceElemento, AutorizzaEmissione, MassimoSconto) = False Then : Throw New Exception("er_modifica") : End If
            DBDatiTran.Commit()
            Return True

        Catch ex As Exception
            ' DBDatiTran is still Nothing when Open or BeginTransaction failed, so there is
            ' nothing to roll back then.
            If DBDatiTran IsNot Nothing Then : DBDatiTran.Rollback() : End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBDatiCnn.State <> ConnectionState.Closed Then : DBDatiCnn.Close() : End If
        End Try
    End Function

    ''' <summary>
    ''' Upserts the element's authorisation inside the caller's transaction. It first counts
    ''' matching rows, then issues an UPDATE when any exist or an INSERT otherwise. The boolean is
    ''' written as lowercase text, 'true' or 'false'.
    ''' </summary>
    Public Function ModificaAutorizzazioniCoupon(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceElemento As String, ByVal AutorizzaEmissione As Boolean, ByVal MassimoSconto As Integer) As Boolean
        Try

            Dim SQLString As String = "SELECT COUNT(*) FROM cloud_coupon_aut WHERE CODICEELEMENTO =" & "?" & " "
            Dim DBCMD As New OdbcCommand(SQLString, DBdata, DBdataTran)
            DBCMD.Parameters.AddWithValue("@CodiceElemento", CodiceElemento & "")
            Dim ConInserimento As Boolean
            ' ExecuteScalar returns an Object, which is compared numerically here, so a count of 0
            ' selects the INSERT branch.
            If DBCMD.ExecuteScalar() > 0 Then
                SQLString = "UPDATE cloud_coupon_aut SET ABILITACOUPON='" & AutorizzaEmissione.ToString.ToLower & "',MAXSCONTO=" & MassimoSconto & " WHERE CODICEELEMENTO =" & "?" & " "
                ConInserimento = False
            Else
                SQLString = "INSERT INTO cloud_coupon_aut (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICEELEMENTO,ABILITACOUPON,MAXSCONTO) VALUES"
                SQLString = SQLString & "(0,'','','','',?,'',?,'" & AutorizzaEmissione.ToString.ToLower & "'," & MassimoSconto & ")"
                ConInserimento = True
            End If

            DBCMD = New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' ODBC placeholders are positional. In the INSERT the DITTA placeholder comes before
            ' CODICEELEMENTO's, so Ditta must be added first; the UPDATE has only the
            ' CODICEELEMENTO placeholder.
            If ConInserimento Then
                DBCMD.Parameters.AddWithValue("@Ditta", Login.Azienda & "")
            End If
            DBCMD.Parameters.AddWithValue("@CodiceElemento", CodiceElemento & "")
            Dim DBLineeAff As Integer = DBCMD.ExecuteNonQuery()
            ' Zero affected rows counts as failure, which makes the outer wrapper roll back.
            If DBLineeAff <= 0 Then : Throw New Exception("ER_ModificaAutorizzazioniCoupon") : End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Coupon"

    ''' <summary>
    ''' Maps a dt_coupon row. Any conversion failure is logged and returns a default Coupon, whose
    ''' Chiave 0 the Controlla functions report as 'couponinesistente'.
    ''' </summary>
    Private Function RiempiStrutturaCoupon(ByRef RigheDati As IEnumerator) As Coupon
        Try
            Dim newCoupon As New Coupon
            With newCoupon
                .Chiave = RigheDati.Current("CHIAVE")
                .CodiceElemento = RigheDati.Current("CODICEELEMENTO")
                .Percentuale = RigheDati.Current("PERCENTUALE")
                .DataInizioValidita = RigheDati.Current("DATAINIZIOVALIDITA")
                .DataFineValidita = RigheDati.Current("DATAFINEVALIDITA")
                .CodiceCoupon = RigheDati.Current("CODICECOUPON")
                .Utilizzi = RigheDati.Current("UTILIZZI")
                ' 'S' maps to Singolo and 'M' to Multiplo. Any other value falls back to Singolo,
                ' the stricter single-use behaviour.
                Select Case RigheDati.Current("TIPOUTILIZZO")
                    Case "S"
                        .TipoUtilizzo = TipoUtilizzo.Singolo
                    Case "M"
                        .TipoUtilizzo = TipoUtilizzo.Multiplo
                    Case Else
                        .TipoUtilizzo = TipoUtilizzo.Singolo
                End Select
            End With
            Return newCoupon
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection. A rethrow from the inner overload is caught here and becomes
    ''' Nothing, which for a structure is the default Coupon.
    ''' </summary>
    Public Function RecuperaCoupon(ByVal Chiave As Integer) As Coupon
        Dim DBDatiCnn As New OdbcConnection
        Try
            DBDatiCnn.ConnectionString = Login.DBAziendaString
            DBDatiCnn.Open()
            Dim ritorno As Coupon = RecuperaCoupon(DBDatiCnn, Nothing, Chiave)
            DBDatiCnn.Close()
            Return ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return Nothing
        Finally
            If DBDatiCnn.State <> ConnectionState.Closed Then : DBDatiCnn.Close() : End If
        End Try
    End Function

    Public Function RecuperaCoupon(ByRef DBConn As OdbcConnection, ByVal Chiave As Integer) As Coupon
        Try
            Return RecuperaCoupon(DBConn, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads a coupon by numeric key, keeping the last matching row, or returns a default Coupon
    ''' (Chiave 0) when none match. Unlike the other readers, it logs and rethrows, so callers get
    ''' an exception instead of an empty result. The two outer overloads and ControllaCoupon catch
    ''' that exception.
    ''' </summary>
    Public Function RecuperaCoupon(ByRef DBConn As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Chiave As Integer) As Coupon
        Try
            Dim TestataCoupon As New Coupon
            Dim SQLString As String = "SELECT * FROM dt_coupon"
            ' The key is embedded as quoted text; for example, Chiave 42 gives WHERE CHIAVE='42'.
            SQLString = SQLString & " WHERE CHIAVE='" & Chiave & "'"

            Dim DBCmd As New OdbcCommand(SQLString, DBConn)
            If DBTran IsNot Nothing Then
                DBCmd = New OdbcCommand(SQLString, DBConn, DBTran)
            End If

            Dim DBDatratore As New OdbcDataAdapter(DBCmd)
            Dim dt As New DataTable
            DBDatratore.Fill(dt)
            Dim RigheDati As System.Collections.IEnumerator = dt.Rows.GetEnumerator()
            Do While RigheDati.MoveNext()
                TestataCoupon = RiempiStrutturaCoupon(RigheDati)
            Loop
            Return TestataCoupon
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same connection handling as RecuperaCoupon, but looked up by the generated coupon code.
    ''' </summary>
    Public Function RecuperaCouponDaCodiceCoupon(ByVal CodiceCoupon As String) As Coupon
        Dim DBDatiCnn As New OdbcConnection
        Try
            DBDatiCnn.ConnectionString = Login.DBAziendaString
            DBDatiCnn.Open()
            Dim ritorno As Coupon = RecuperaCouponDaCodiceCoupon(DBDatiCnn, Nothing, CodiceCoupon)
            DBDatiCnn.Close()
            Return ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return Nothing
        Finally
            If DBDatiCnn.State <> ConnectionState.Closed Then : DBDatiCnn.Close() : End If
        End Try
    End Function

    Public Function RecuperaCouponDaCodiceCoupon(ByRef DBConn As OdbcConnection, ByVal CodiceCoupon As String) As Coupon
        Try
            Return RecuperaCouponDaCodiceCoupon(DBConn, Nothing, CodiceCoupon)
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as RecuperaCoupon, but by coupon code bound as a parameter. Errors are logged
    ''' and give a default Coupon instead of propagating.
    ''' </summary>
    Public Function RecuperaCouponDaCodiceCoupon(ByRef DBConn As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal CodiceCoupon As String) As Coupon
        Try
            Dim TestataCoupon As New Coupon
            Dim SQLString As String = "SELECT * FROM dt_coupon"
            SQLString = SQLString & " WHERE CODICECOUPON=?"

            Dim DBCmd As New OdbcCommand(SQLString, DBConn)
            If DBTran IsNot Nothing Then
                DBCmd = New OdbcCommand(SQLString, DBConn, DBTran)
            End If
            DBCmd.Parameters.AddWithValue("@CodiceCoupon", CodiceCoupon & "")

            Dim DBDatratore As New OdbcDataAdapter(DBCmd)
            Dim dt As New DataTable
            DBDatratore.Fill(dt)
            Dim RigheDati As System.Collections.IEnumerator = dt.Rows.GetEnumerator()
            Do While RigheDati.MoveNext()
                TestataCoupon = RiempiStrutturaCoupon(RigheDati)
            Loop
            Return TestataCoupon
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return Nothing
        End Try
    End Function

#End Region

#Region "Utilizzi Coupon"

    ''' <summary>
    ''' Maps a dt_coupon_use row. Conversion failures are logged and give a default structure with
    ''' Chiave 0.
    ''' </summary>
    Private Function RiempiStrutturaUtilizziCoupon(ByRef RigheDati As IEnumerator) As UtilizziCoupon
        Try
            Dim NewUtilizzo = New UtilizziCoupon
            With NewUtilizzo
                .Chiave = RigheDati.Current("CHIAVE")
                .ChiaveCoupon = RigheDati.Current("CHIAVECOUPON")
                .Cliente = RigheDati.Current("CLIENTE")
                .ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")
                .NumeroOrdine = RigheDati.Current("NUMEROORDINE")
            End With
            Return NewUtilizzo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and returns a single use row by its own key.
    ''' </summary>
    Public Function RecuperaUtilizziCoupon(ByVal Chiave As Integer) As UtilizziCoupon
        Dim DBDatiCnn As New OdbcConnection
        Try
            DBDatiCnn.ConnectionString = Login.DBAziendaString
            DBDatiCnn.Open()
            Dim ritorno As UtilizziCoupon = RecuperaUtilizziCoupon(DBDatiCnn, Nothing, Chiave)
            DBDatiCnn.Close()
            Return ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return Nothing
        Finally
            If DBDatiCnn.State <> ConnectionState.Closed Then : DBDatiCnn.Close() : End If
        End Try
    End Function

    Public Function RecuperaUtilizziCoupon(ByRef DBConn As OdbcConnection, ByVal Chiave As Integer) As UtilizziCoupon
        Try
            Return RecuperaUtilizziCoupon(DBConn, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads one use row by its primary key, keeping the last match, or returns a default structure
    ''' when nothing matches.
    ''' </summary>
    Public Function RecuperaUtilizziCoupon(ByRef DBConn As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Chiave As Integer) As UtilizziCoupon
        Try
            Dim NewUtilizzo = New UtilizziCoupon
            Dim SQLString As String = "SELECT * FROM dt_coupon_use"
            SQLString = SQLString & " WHERE CHIAVE='" & Chiave & "'"

            Dim DBCmd As New OdbcCommand(SQLString, DBConn)
            If DBTran IsNot Nothing Then
                DBCmd = New OdbcCommand(SQLString, DBConn, DBTran)
            End If

            Dim DBDatratore As New OdbcDataAdapter(DBCmd)
            Dim mydatatable As New DataTable
            DBDatratore.Fill(mydatatable)
            Dim RigheDati As System.Collections.IEnumerator = mydatatable.Rows.GetEnumerator()
            Do While RigheDati.MoveNext()
                NewUtilizzo = RiempiStrutturaUtilizziCoupon(RigheDati)
            Loop
            Return NewUtilizzo
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every use row of one coupon as an ArrayList of UtilizziCoupon. The list is empty
    ''' when there are none, and Nothing is returned on a query failure. A row that fails mapping is
    ''' still added, as a default structure.
    ''' </summary>
    Public Function RecuperaUtilizziDaChiaveCoupon(ByRef DBConn As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal ChiaveCoupon As Integer) As ArrayList
        Try
            Dim utilizziCoupon As New ArrayList
            Dim SQLString As String = "SELECT * FROM dt_coupon_use"
            SQLString = SQLString & " WHERE CHIAVECOUPON='" & ChiaveCoupon & "'"

            Dim DBCmd As New OdbcCommand(SQLString, DBConn)
            If DBTran IsNot Nothing Then
                DBCmd = New OdbcCommand(SQLString, DBConn, DBTran)
            End If

            Dim DBDatratore As New OdbcDataAdapter(DBCmd)
            Dim dt As New DataTable
            DBDatratore.Fill(dt)
            Dim RigheDati As System.Collections.IEnumerator = dt.Rows.GetEnumerator()
            Do While RigheDati.MoveNext()
                utilizziCoupon.Add(RiempiStrutturaUtilizziCoupon(RigheDati))
            Loop
            Return utilizziCoupon
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Keeps only the coupon's uses whose CHIAVEORDINE is 0 and returns the last of them, or a
    ''' default structure when there are none.
    ''' </summary>
    Public Function RecuperaUtilizziDaChiaveCouponNonConfermato(ByRef DBConn As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Chiave As Integer) As UtilizziCoupon
        Try
            Dim NewUtilizzo As New UtilizziCoupon
            Dim SQLString As String = "SELECT * FROM dt_coupon_use"
            SQLString = SQLString & " WHERE CHIAVECOUPON='" & Chiave & "' AND CHIAVEORDINE=0"

            Dim DBCmd As New OdbcCommand(SQLString, DBConn)
            If DBTran IsNot Nothing Then
                DBCmd = New OdbcCommand(SQLString, DBConn, DBTran)
            End If

            Dim DBDatratore As New OdbcDataAdapter(DBCmd)
            Dim dt As New DataTable
            DBDatratore.Fill(dt)
            Dim RigheDati As System.Collections.IEnumerator = dt.Rows.GetEnumerator()
            Do While RigheDati.MoveNext()
                NewUtilizzo = RiempiStrutturaUtilizziCoupon(RigheDati)
            Loop
            Return NewUtilizzo
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return Nothing
        End Try
    End Function

#End Region

#Region "Coupon"

    ''' <summary>
    ''' Transactional wrapper that returns the new key. Any failure, including the inner call's -1,
    ''' rolls back and returns -1.
    ''' </summary>
    Public Function InserisciCoupon(ByVal CodiceElemento As String, ByVal Percentuale As Integer, ByVal DataInizioValidita As Integer, ByVal DataFineValidita As Integer, ByVal Somma As Integer, ByVal TipoUtilizzo As TipoUtilizzo) As Integer
        Dim DBDatiCnn As New OdbcConnection
        Dim DBDatiTran As OdbcTransaction = Nothing
        Try
            DBDatiCnn.ConnectionString = Login.DBAziendaString
            DBDatiCnn.Open()
            DBDatiTran = DBDatiCnn.BeginTransaction()
            Dim RetVal As Integer = InserisciCoupon(DBDatiCnn, DBDatiTran, CodiceElemento, Percentuale, DataInizioValidita, DataFineValidita, Somma, TipoUtilizzo)
            ' The inner overload signals failure with -1; throwing here routes it to the rollback
            ' in the catch.
            If RetVal <= 0 Then : Throw New Exception("er_InserisciCoupon") : End If
            DBDatiTran.Commit()
            DBDatiCnn.Close()
            Return RetVal

        Catch ex As Exception
            If DBDatiTran IsNot Nothing Then : DBDatiTran.Rollback() : End If
            Utility.LogRecord(ex, "PWNET")
            Return -1
        Finally
            If DBDatiCnn.State <> ConnectionState.Closed Then : DBDatiCnn.Close() : End If
        End Try
    End Function

    ''' <summary>
    ''' Creates a coupon inside the caller's transaction with zero uses. Its key is one above the
    ''' current maximum, and its code is built from the current time plus Somma. Returns the new
    ''' key, or -1 when the INSERT does not affect exactly one row or anything throws.
    ''' </summary>
    Public Function InserisciCoupon(ByRef DBConn As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal CodiceElemento As String, ByVal Percentuale As Integer, ByVal DataInizioValidita As Integer, ByVal DataFineValidita As Integer, ByVal Somma As Integer, ByVal TipoUtilizzo As TipoUtilizzo) As Integer
        Try
            Dim RetVal As Integer

            Dim Chiave As Integer = 1
            Dim SQLString As String = "SELECT MAX(CHIAVE) FROM dt_coupon"
            Dim DBCmd As New OdbcCommand(SQLString, DBConn, DBTran)
            ' Appending "" turns an empty result from MAX into a blank string, which leaves Chiave
            ' at 1. For example, a MAX of 41 gives Chiave 42.
            Dim MaxKey As String = DBCmd.ExecuteScalar & ""
            If MaxKey <> "" Then : Chiave = Integer.Parse(MaxKey) + 1 : End If

            Dim CodiceCoupon As String
            Dim DbTable As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
            ' The first character is the hour as a letter: hours 0 to 23 map to A through X, so
            ' hour 14 gives 'O'.
            CodiceCoupon = DbTable(DateTime.Now.Hour)

            ' The second character encodes the hundreds of the day of the year: W below 100, X for
            ' 100–199, Y for 200–299, Z from 300. Cases are tested top-down, so the order of the
            ' Case lines matters.
            Select Case DateTime.Now.DayOfYear
                Case Is >= 300
                    CodiceCoupon += "Z"
                Case Is >= 200
                    CodiceCoupon += "Y"
                Case Is >= 100
                    CodiceCoupon += "X"
                Case Else
                    CodiceCoupon += "W"
            End Select
            ' Pads the day of the year to three digits and drops the first, keeping the last two.
            ' Day 45 becomes '045' then '45'; day 245 also gives '45'; day 5 gives '05'.
            CodiceCoupon += DateTime.Now.DayOfYear.ToString.PadLeft(3, "0"c).Remove(0, 1)
            ' The last two digits of the year, modulo 26, pick a letter; a year ending in 24 gives
            ' index 24, 'Y'.
            CodiceCoupon &= DbTable(Integer.Parse(DateTime.Now.Year.ToString.Remove(0, 2)) Mod DbTable.Length)
            ' Minute plus Somma, padded to two digits; minute 7 with Somma 3 gives '10', so a full
            ' code could be 'OW45Y10'. A sum of 100 or more produces three digits, because PadLeft
            ' never truncates.
            CodiceCoupon += (DateTime.Now.Minute + Somma).ToString.PadLeft(2, "0"c)

            SQLString = "INSERT INTO dt_coupon (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            SQLString &= "CHIAVE,CODICEELEMENTO,PERCENTUALE,DATAINIZIOVALIDITA,DATAFINEVALIDITA,CODICECOUPON,UTILIZZI,TIPOUTILIZZO)"
            SQLString &= " VALUES(0,'','',"
            ' PWDATA takes the server's CURRENT_TIMESTAMP. The two placeholders are PWUTENTE then
            ' PWPROGRAMMA, which is the order the parameters are added below.
            SQLString &= "CURRENT_TIMESTAMP,?,?,"
            SQLString &= "'" & Utility.ValidateString(Login.Azienda, MatchType.SqlString) & "','',"
            SQLString &= Chiave & ","
            SQLString &= "'" & Utility.ValidateString(CodiceElemento, MatchType.SqlString) & "',"
            SQLString &= "'" & Utility.ValidateString(Percentuale, MatchType.SqlString) & "',"
            SQLString &= "'" & Utility.ValidateString(DataInizioValidita, MatchType.SqlString) & "',"
            SQLString &= "'" & Utility.ValidateString(DataFineValidita, MatchType.SqlString) & "',"
            SQLString &= "'" & Utility.ValidateString(CodiceCoupon, MatchType.SqlString) & "',0,"
            ' Writes the enum as its one-letter code, matching what RiempiStrutturaCoupon reads
            ' back.
            Select Case TipoUtilizzo
                Case PWKernel.FunzioniCoupon.TipoUtilizzo.Singolo
                    SQLString &= "'S'"
                Case PWKernel.FunzioniCoupon.TipoUtilizzo.Multiplo
                    SQLString &= "'M'"
            End Select
            SQLString &= ")"
            DBCmd = New OdbcCommand(SQLString, DBConn, DBTran)
            DBCmd.Parameters.AddWithValue("@PWUtente", Login.Utente & "")
            DBCmd.Parameters.AddWithValue("@PWProgramma", Login.ApplicazioneDelTab & "")
            RetVal = DBCmd.ExecuteNonQuery
            If RetVal <> 1 Then : Throw New Exception("er_Inserisci") : End If

            ' Returns the computed key, not the affected-row count, so the wrapper's positive
            ' check means the insert succeeded.
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection. Any failure, including a failed Open, becomes 'errore'.
    ''' </summary>
    Public Function ControllaCoupon(ByVal ChiaveCoupon As Integer) As String
        Dim DBDatiCnn As New OdbcConnection
        Try
            DBDatiCnn.ConnectionString = Login.DBAziendaString
            DBDatiCnn.Open()
            Return ControllaCoupon(DBDatiCnn, Nothing, ChiaveCoupon)
        Catch ex As Exception
            Return "errore"
        Finally
            If DBDatiCnn.State <> ConnectionState.Closed Then : DBDatiCnn.Close() : End If
        End Try
    End Function
    Public Function ControllaCoupon(ByRef DBConn As OdbcConnection, ByVal ChiaveCoupon As Integer) As String
        Try
            Return ControllaCoupon(DBConn, Nothing, ChiaveCoupon)
        Catch ex As Exception
            Return "errore"
        End Try
    End Function
    ''' <summary>
    ''' Validates a coupon by key and returns a status string. The checks run in this order:
    ''' 'couponinesistente' when not found, 'couponutilizzato' for a single-use coupon already used,
    ''' 'couponscaduto' when today is outside the validity range, and '' when the coupon is usable.
    ''' An exception, including one rethrown by RecuperaCoupon, returns 'errore'. Because of the
    ''' order, an expired single-use coupon that was already used reports 'couponutilizzato'.
    ''' </summary>
    Public Function ControllaCoupon(ByRef DBConn As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal ChiaveCoupon As Integer) As String
        Try
            Dim TestataCoupon As New Coupon
            ' Both branches reach the same three-argument RecuperaCoupon; with a Nothing
            ' transaction the query simply runs outside any transaction.
            If DBTran Is Nothing Then
                TestataCoupon = RecuperaCoupon(DBConn, Nothing, ChiaveCoupon)
            Else
                TestataCoupon = RecuperaCoupon(DBConn, DBTran, ChiaveCoupon)
            End If

            If TestataCoupon.Chiave <= 0 Then : Return "couponinesistente" : End If
            If TestataCoupon.TipoUtilizzo = TipoUtilizzo.Singolo AndAlso TestataCoupon.Utilizzi > 0 Then
                Return "couponutilizzato"
            End If
            ' Dates compare as yyyyMMdd integers, which sort like calendar dates. Both bounds are
            ' inclusive: a coupon ending today passes, and one starting tomorrow is also reported
            ' as 'couponscaduto'.
            If TestataCoupon.DataFineValidita < Integer.Parse(DateTime.Now.ToString("yyyyMMdd")) Then
                Return "couponscaduto"
            End If
            If TestataCoupon.DataInizioValidita > Integer.Parse(DateTime.Now.ToString("yyyyMMdd")) Then
                Return "couponscaduto"
            End If
            Return ""
        Catch ex As Exception
            Return "errore"
        End Try
    End Function

    Public Function ControllaCouponDaCodiceCoupon(ByVal CodiceCoupon As String) As String
        Dim DBDatiCnn As New OdbcConnection
        Try
            DBDatiCnn.ConnectionString = Login.DBAziendaString
            DBDatiCnn.Open()
            Return ControllaCouponDaCodiceCoupon(DBDatiCnn, Nothing, CodiceCoupon)
        Catch ex As Exception
            Return "errore"
        Finally
            If DBDatiCnn.State <> ConnectionState.Closed Then : DBDatiCnn.Close() : End If
        End Try
    End Function
    Public Function ControllaCouponDaCodiceCoupon(ByRef DBConn As OdbcConnection, ByVal CodiceCoupon As String) As String
        Try
            Return ControllaCouponDaCodiceCoupon(DBConn, Nothing, CodiceCoupon)
        Catch ex As Exception
            Return "errore"
        End Try
    End Function
    ''' <summary>
    ''' Same checks as ControllaCoupon, keyed by coupon code. RecuperaCouponDaCodiceCoupon returns a
    ''' default Coupon on errors instead of throwing, so lookup failures show up as
    ''' 'couponinesistente' rather than 'errore'.
    ''' </summary>
    Public Function ControllaCouponDaCodiceCoupon(ByRef DBConn As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal CodiceCoupon As String) As String
        Try
            Dim TestataCoupon As New Coupon
            If DBTran Is Nothing Then
                TestataCoupon = RecuperaCouponDaCodiceCoupon(DBConn, CodiceCoupon)
            Else
                TestataCoupon = RecuperaCouponDaCodiceCoupon(DBConn, DBTran, CodiceCoupon)
            End If

            If TestataCoupon.Chiave <= 0 Then : Return "couponinesistente" : End If
            If TestataCoupon.TipoUtilizzo = TipoUtilizzo.Singolo AndAlso TestataCoupon.Utilizzi > 0 Then
                Return "couponutilizzato"
            End If
            If TestataCoupon.DataFineValidita < Integer.Parse(DateTime.Now.ToString("yyyyMMdd")) Then
                Return "couponscaduto"
            End If
            If TestataCoupon.DataInizioValidita > Integer.Parse(DateTime.Now.ToString("yyyyMMdd")) Then
                Return "couponscaduto"
            End If
            Return ""
        Catch ex As Exception
            Return "errore"
        End Try
    End Function

#End Region

#Region "Utilizza Coupon"
    ''' <summary>
    ''' Transactional wrapper: a False from the inner call becomes a rollback. Errors on this path
    ''' are not logged.
    ''' </summary>
    Public Function UtilizzaCoupon(ByRef ChiaveCoupon As Integer, ByVal Cliente As String, ByVal ChiaveOrdine As Integer) As Boolean
        Dim DBDatiCnn As New OdbcConnection
        Dim DBDatiTran As OdbcTransaction = Nothing
        Try
            DBDatiCnn.ConnectionString = Login.DBAziendaString
            DBDatiCnn.Open()
            DBDatiTran = DBDatiCnn.BeginTransaction()
            If UtilizzaCoupon(DBDatiCnn, DBDatiTran, ChiaveCoupon, Cliente, ChiaveOrdine) = False Then : Throw New Exception("er_UtilizzaCoupon") : End If
            DBDatiTran.Commit()
            Return True
        Catch ex As Exception
            If DBDatiTran IsNot Nothing Then : DBDatiTran.Rollback() : End If
            Return False
        Finally
            If DBDatiCnn.State <> ConnectionState.Closed Then : DBDatiCnn.Close() : End If
        End Try
    End Function

    ''' <summary>
    ''' Records a coupon use inside the caller's transaction. With ChiaveOrdine 0 it only increments
    ''' UTILIZZI, failing if the coupon row is missing. With a nonzero order it looks up the order
    ''' number and inserts a use row, leaving the counter unchanged. For a single-use coupon, its
    ''' earlier use rows are deleted first on both paths. Any exception returns False.
    ''' </summary>
    Public Function UtilizzaCoupon(ByRef DBConn As OdbcConnection, ByRef DBTran As OdbcTransaction, ByRef ChiaveCoupon As Integer, ByVal Cliente As String, ByVal ChiaveOrdine As Integer) As Boolean
        Try
            Dim NumeroOrdine As String = ""
            If ChiaveOrdine <> 0 Then
                Dim FunzioniDocV As New FunzioniOrdiniVendita(Login)
                ' Only a nonzero order key triggers this lookup, and the order helper is given
                ' this connection and transaction.
                NumeroOrdine = FunzioniDocV.RecuperaTestataOrdineVendita(DBConn, DBTran, ChiaveOrdine).NumeroOrdine
            End If
            Dim SQLString As String = ""
            Dim DBCMD As OdbcCommand
            Dim Ritorno As Integer
            ' Read before any change, so its TipoUtilizzo drives the cleanup below. A missing
            ' coupon gives TipoUtilizzo 0, which skips the delete.
            Dim currCoupon As Coupon = RecuperaCoupon(DBConn, DBTran, ChiaveCoupon)

            If ChiaveOrdine = 0 Then
                SQLString = "UPDATE dt_coupon SET UTILIZZI= UTILIZZI + 1 where CHIAVE=" & ChiaveCoupon
                DBCMD = New OdbcCommand(SQLString, DBConn, DBTran)
                Ritorno = DBCMD.ExecuteNonQuery()
                If Ritorno <= 0 Then : Throw New Exception("er_utilizzacoupon") : End If
            End If

            If currCoupon.TipoUtilizzo = TipoUtilizzo.Singolo Then
                SQLString = "DELETE FROM dt_coupon_use WHERE CHIAVECOUPON=" & ChiaveCoupon
                DBCMD = New OdbcCommand(SQLString, DBConn, DBTran)
                ' The affected-row count is not checked, so a coupon with no prior uses deletes
                ' nothing and still proceeds.
                DBCMD.ExecuteNonQuery()
            End If

            If ChiaveOrdine <> 0 Then
                SQLString = "INSERT INTO dt_coupon_use ( INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVECOUPON,CLIENTE,CHIAVEORDINE,NUMEROORDINE)"
                ' The placeholders, in order, are DITTA, CLIENTE and NUMEROORDINE, matching the
                ' three parameters added below; the coupon and order keys are inlined.
                SQLString &= " VALUES (0,'','','','',?,''," & ChiaveCoupon & ",?," & ChiaveOrdine & ",?)"

                DBCMD = New OdbcCommand(SQLString, DBConn, DBTran)
                DBCMD.Parameters.AddWithValue("@Ditta", Login.Azienda & "")
                DBCMD.Parameters.AddWithValue("@Cliente", Cliente & "")
                DBCMD.Parameters.AddWithValue("@NumeroOrdine", NumeroOrdine & "")
                Ritorno = DBCMD.ExecuteNonQuery()
                If Ritorno <= 0 Then : Throw New Exception("er_dt_coupon_utilizzi") : End If
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function RimuoviUtilizzaCoupon(ByRef ChiaveCoupon As Integer, ByVal ChiaveUtilizzo As Integer) As Boolean
        Dim DBDatiCnn As New OdbcConnection
        Dim DBDatiTran As OdbcTransaction = Nothing
        Try
            DBDatiCnn.ConnectionString = Login.DBAziendaString
            DBDatiCnn.Open()
            DBDatiTran = DBDatiCnn.BeginTransaction()
            If RimuoviUtilizzaCoupon(DBDatiCnn, DBDatiTran, ChiaveCoupon, ChiaveUtilizzo) = False Then : Throw New Exception("er_RimuoviUtilizzaCoupon") : End If
            DBDatiTran.Commit()
            Return True
        Catch ex As Exception
            If DBDatiTran IsNot Nothing Then : DBDatiTran.Rollback() : End If
            Return False
        Finally
            If DBDatiCnn.State <> ConnectionState.Closed Then : DBDatiCnn.Close() : End If
        End Try
    End Function

    ''' <summary>
    ''' Reverses one use. It decrements UTILIZZI, failing when the coupon row is missing, then
    ''' deletes the use row matching both keys. The delete count is not checked, so an unknown use
    ''' key still returns True after the decrement.
    ''' </summary>
    Public Function RimuoviUtilizzaCoupon(ByRef DBConn As OdbcConnection, ByRef DBTran As OdbcTransaction, ByRef ChiaveCoupon As Integer, ByVal ChiaveUtilizzo As Integer) As Boolean
        Try
            Dim SQLString As String

            SQLString = "UPDATE dt_coupon SET UTILIZZI=UTILIZZI-1 where CHIAVE=" & ChiaveCoupon
            Dim DBCMD As New OdbcCommand(SQLString, DBConn, DBTran)
            If DBCMD.ExecuteNonQuery <= 0 Then : Throw New Exception("er_RimuoviUtilizzaCoupon") : End If

            SQLString = "DELETE FROM dt_coupon_use WHERE CHIAVE =" & ChiaveUtilizzo & " AND CHIAVECOUPON=" & ChiaveCoupon
            DBCMD = New OdbcCommand(SQLString, DBConn, DBTran)
            DBCMD.ExecuteNonQuery()

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Transactional wrapper that rolls back when the inner call returns False.
    ''' </summary>
    Public Function AnnullaCoupon(ByRef ChiaveCoupon As Integer) As Boolean
        Dim DBDatiCnn As New OdbcConnection
        Dim DBDatiTran As OdbcTransaction = Nothing
        Try
            DBDatiCnn.ConnectionString = Login.DBAziendaString
            DBDatiCnn.Open()
            DBDatiTran = DBDatiCnn.BeginTransaction()
            If AnnullaCoupon(DBDatiCnn, DBDatiTran, ChiaveCoupon) = False Then : Throw New Exception("er_AnnullaCoupon") : End If
            DBDatiTran.Commit()
            Return True
        Catch ex As Exception
            If DBDatiTran IsNot Nothing Then : DBDatiTran.Rollback() : End If
            Return False
        Finally
            If DBDatiCnn.State <> ConnectionState.Closed Then : DBDatiCnn.Close() : End If
        End Try
    End Function

    ''' <summary>
    ''' Cancels a coupon by setting its end of validity to yesterday, in yyyyMMdd form, so the
    ''' Controlla functions then report 'couponscaduto'. Uses and start date are left unchanged.
    ''' Returns False when no row matches the key.
    ''' </summary>
    Public Function AnnullaCoupon(ByRef DBConn As OdbcConnection, ByRef DBTran As OdbcTransaction, ByRef ChiaveCoupon As Integer) As Boolean
        Try
            Dim SQLString As String

            SQLString = "UPDATE dt_coupon SET DATAFINEVALIDITA=" & DateTime.Now.AddDays(-1).ToString("yyyyMMdd") & " WHERE CHIAVE=" & ChiaveCoupon
            Dim DBCMD As New OdbcCommand(SQLString, DBConn, DBTran)
            If DBCMD.ExecuteNonQuery <= 0 Then : Throw New Exception("er_AnnullaCoupon") : End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

End Class
