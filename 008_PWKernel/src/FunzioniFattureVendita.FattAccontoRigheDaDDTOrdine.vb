' Finds down-payment sales invoices linked to the orders that a given sales invoice's rows
' reference. It can report whether any of them still has a positive residual, or return the list
' of those that do. It also loads invoice rows by DDT key or order key, totals an invoice's rows
' per customs tariff, and reapportions an invoice's expenses inside a transaction. Most entry
' points form an overload chain. One overload opens its own connection from Login.DBAziendaString,
' one takes an open connection, and the last one does the work with an optional transaction
' (Nothing runs commands outside any transaction). Queries on dt_fatven_rows and dt_fatven_head
' keep only rows whose DITTA is null, empty or equal to Login.Azienda and whose STATO is null or
' empty. Exceptions are logged through Utility.LogRecord and become stResult.Errore, Nothing or
' False instead of propagating.
Imports System.Data.Odbc

Imports TelnoVan.TelnoVan

Partial Public Class FunzioniFattureVendita

#Region "Dati Membro"
#End Region

    Public Function VerificaPresenzaFattAccontoCollegataOrdine(ByRef DBdata As OdbcConnection, ObjTestataFattura As TestataFatturaVendita) As stResult
        Try
            ' Runs the check with no transaction. The inner overload catches and logs its own
            ' errors and returns Errore, so this catch only sees failures raised before that call.
            Return VerificaPresenzaFattAccontoCollegataOrdine(DBdata, Nothing, ObjTestataFattura)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Errore
        End Try
    End Function

    ''' <summary>
    ''' Verifica la presenza di fatture di acconto collegabili ad ordini presenti in ordini
    ''' </summary>
    ''' <param name="DBdata">Connessione da utilizzare</param>
    ''' <param name="ObjTestataFattura">Testata della fattura da verificare</param>
    Public Function VerificaPresenzaFattAccontoCollegataOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ObjTestataFattura As TestataFatturaVendita) As stResult
        Try
            Dim _FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            ' The result is a comma-separated list of causal IDs of type Acconto. It is split at
            ' the later Split call, and each element becomes one placeholder in the CAUSALE IN
            ' list.
            Dim CausaliListaIDAcconto As String = _FunzioniAnagrafiche.RecuperaCausaliVenditaDaTipo(DBdata, DBdataTran, FunzioniAnagrafiche.TipoCausaleVendita.Acconto)

            ' Becomes True at the first linked down-payment invoice whose total exceeds the
            ' amounts already recorded against it.
            Dim RitVal As Boolean = False

            Dim TestataAcconto As TestataFatturaVendita = Nothing
            Dim ListaKeyOrdini As New List(Of Integer)

            Dim command As OdbcCommand = Nothing
            Dim obj As Object, sql As String
            Dim ValoreTotaleFattAcconto, ValoreTotOrdinato As Decimal

            command = Nothing
            obj = Nothing
            ValoreTotaleFattAcconto = 0
            'Dovrei controllare solo su tutti gli OA/ordini non solo sul primo (c'era un LIMIT 1)
            sql = "SELECT CHIAVEORDINE FROM dt_fatven_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            ' Collects the order keys referenced by this invoice's active rows. GROUP BY returns
            ' each order once, so each order is searched only once below.
            sql = sql & " AND CHIAVEFATTURA = " & ObjTestataFattura.Chiave
            'Dovrei controllare solo su tutti gli OA/ordini non solo sul primo (c'era un LIMIT 1)
            sql = sql & " GROUP BY CHIAVEORDINE"

            If (DBdataTran Is Nothing) Then
                command = New OdbcCommand(sql, DBdata)
            Else
                command = New OdbcCommand(sql, DBdata, DBdataTran)
            End If
            ' ODBC parameters bind by position, so this value fills the single '?' in the DITTA
            ' filter. A Nothing company is sent as an empty string.
            command.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))

            Dim reader As OdbcDataReader = command.ExecuteReader
            Dim KOrdine As Integer

            While reader.Read
                ' Rows not tied to an order carry key 0 and are skipped, so an invoice with no
                ' order-linked rows ends with an empty list and a KO result.
                If reader("CHIAVEORDINE") <> 0 Then
                    ListaKeyOrdini.Add(reader("CHIAVEORDINE"))
                End If
            End While
            reader.Close()

            Dim Causali() As String = CausaliListaIDAcconto.Split(","c)

            ' For each order, looks for other active invoices of the same original holder
            ' (IntestatarioOriginale) with a down-payment causal whose CHIAVIORDINE list contains
            ' this order key.
            For Each KOrdine In ListaKeyOrdini
                sql = "SELECT CHIAVE FROM dt_fatven_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
                ' Excludes the invoice being checked, so it cannot count as its own down payment.
                sql = sql & " AND CHIAVE<>" & ObjTestataFattura.Chiave
                ' One placeholder per causal. For example, "3,7" splits into two elements and
                ' produces "CAUSALE IN (?,?)".
                sql = sql & " AND INTESTATARIO=? AND CAUSALE IN (" & String.Join(",", Enumerable.Repeat("?", Causali.Length)) & ")"
                ' Both sides are wrapped in commas, so the key must match a whole list element.
                ' Key 5 matches ",5,12," but not ",15,".
                sql = sql & " AND CONCAT(',', CHIAVIORDINE ,',') LIKE CONCAT('%,', " & KOrdine & ",',%')"

                If DBdataTran Is Nothing Then
                    command = New OdbcCommand(sql, DBdata)
                Else
                    command = New OdbcCommand(sql, DBdata, DBdataTran)
                End If
                ' Parameters must be added in the order of the placeholders in the SQL: DITTA,
                ' then INTESTATARIO, then each causal in split order.
                command.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
                command.Parameters.AddWithValue("@INTESTATARIO", If(ObjTestataFattura.IntestatarioOriginale, ""))
                For Each Causale As String In Causali
                    command.Parameters.AddWithValue("@CAUSALE", Causale)
                Next

                Dim readerOrd As OdbcDataReader = command.ExecuteReader
                Dim ChiaveFattura As Integer

                While readerOrd.Read

                    ValoreTotOrdinato = 0
                    ValoreTotaleFattAcconto = 0
                    obj = Nothing

                    ChiaveFattura = readerOrd("CHIAVE")

                    ' Loads the full header to read its Totale. A non-positive Chiave means the
                    ' header was not found; the throw ends the whole check with Errore.
                    TestataAcconto = RecuperaTestataFatturaVendita(DBdata, DBdataTran, ChiaveFattura)
                    If TestataAcconto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & readerOrd("CHIAVE"))

                    ' Sums VALORE over the dt_fatven_acco rows that reference this down-payment
                    ' invoice through CHIAVEFATTURAACCONTO.
                    sql = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURAACCONTO=" & readerOrd("CHIAVE")
                    If (DBdataTran Is Nothing) Then
                        command = New OdbcCommand(sql, DBdata)
                    Else
                        command = New OdbcCommand(sql, DBdata, DBdataTran)
                    End If
                    obj = command.ExecuteScalar

                    ' With no matching rows, SUM returns DBNull. The deducted amount then stays 0
                    ' and the residual equals the invoice total.
                    If (Not obj Is Nothing AndAlso obj IsNot System.DBNull.Value) Then
                        ValoreTotaleFattAcconto = Decimal.Parse(obj)
                    End If

                    ' Residual = Totale minus deducted amount. For example, Totale 1000 with 400
                    ' deducted gives 600, which counts. With 1000 deducted it gives 0, which does
                    ' not count.
                    ValoreTotOrdinato = (TestataAcconto.Totale - ValoreTotaleFattAcconto)

                    If ValoreTotOrdinato > 0 Then
                        RitVal = True
                        ' Exit While leaves only the loop over invoices. readerOrd is still closed
                        ' below, and the For loop continues over the remaining orders, but RitVal
                        ' is never reset.
                        Exit While
                    End If
                End While
                readerOrd.Close()

            Next

            ' ResultKO covers both cases: no linked down-payment invoice found, and all linked
            ' ones having zero or negative residual.
            If RitVal Then
                Return stResult.ResultOK
            Else
                Return stResult.ResultKO
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Errore
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and closes it in Finally on every path. Nothing means an error
    ''' occurred; an empty list means no qualifying down-payment invoice was found.
    ''' </summary>
    Public Function RecuperaFattAccontoCollegataOrdine(ChiaveFattura As Integer) As List(Of TestataFatturaVendita)
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ListaAcconti As List(Of TestataFatturaVendita)
            ListaAcconti = RecuperaFattAccontoCollegataOrdine(DBdata, ChiaveFattura)
            Return ListaAcconti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> Data.ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function RecuperaFattAccontoCollegataOrdine(ByRef DBdata As OdbcConnection, ChiaveFattura As Integer) As List(Of TestataFatturaVendita)
        Try
            Return RecuperaFattAccontoCollegataOrdine(DBdata, Nothing, ChiaveFattura)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Resolves the key to a header first. A missing invoice throws here and is logged, and the
    ''' method returns Nothing without running any search.
    ''' </summary>
    Public Function RecuperaFattAccontoCollegataOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveFattura As Integer) As List(Of TestataFatturaVendita)
        Try
            Dim FatturaHead As TestataFatturaVendita = RecuperaTestataFatturaVendita(DBdata, DBdataTran, ChiaveFattura)
            If FatturaHead.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & ChiaveFattura)

            Return RecuperaFattAccontoCollegataOrdine(DBdata, DBdataTran, FatturaHead)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaFattAccontoCollegataOrdine(ByRef DBdata As OdbcConnection, ObjTestataFattura As TestataFatturaVendita) As List(Of TestataFatturaVendita)
        Try
            Return RecuperaFattAccontoCollegataOrdine(DBdata, Nothing, ObjTestataFattura)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera le fatture di acconto collegate ad ordini presenti in ordini
    ''' </summary>
    ''' <param name="DBdata">Connessione da utilizzare</param>
    ''' <param name="DBdataTran">Tran in arrivo</param>
    ''' <param name="ObjTestataFattura">Testata della fattura da verificare</param>
    Public Function RecuperaFattAccontoCollegataOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ObjTestataFattura As TestataFatturaVendita) As List(Of TestataFatturaVendita)
        Try
            ' Holds the result. It is returned even when empty, so callers can tell "none found"
            ' apart from the Nothing returned on error.
            Dim ListaAcconti As New List(Of TestataFatturaVendita)

            Dim _FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim CausaliListaIDAcconto As String = _FunzioniAnagrafiche.RecuperaCausaliVenditaDaTipo(DBdata, DBdataTran, FunzioniAnagrafiche.TipoCausaleVendita.Acconto)

            Dim RitVal As Boolean = False
            Dim TestataAcconto As TestataFatturaVendita = Nothing
            Dim ListaKeyOrdini As New List(Of Integer)

            Dim command As OdbcCommand = Nothing
            Dim obj As Object, sql As String
            Dim ValoreTotaleFattAcconto, ValoreTotOrdinato As Decimal


            ' Same order-key collection as in the check method: the active rows of this invoice
            ' grouped by CHIAVEORDINE, with key 0 skipped below.
            sql = "SELECT CHIAVEORDINE FROM dt_fatven_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            sql = sql & " AND CHIAVEFATTURA = " & ObjTestataFattura.Chiave
            sql = sql & " GROUP BY CHIAVEORDINE"

            If (DBdataTran Is Nothing) Then
                command = New OdbcCommand(sql, DBdata)
            Else
                command = New OdbcCommand(sql, DBdata, DBdataTran)
            End If
            command.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))

            Dim reader As OdbcDataReader = command.ExecuteReader
            Dim KOrdine As Integer

            While reader.Read
                If reader("CHIAVEORDINE") <> 0 Then
                    ListaKeyOrdini.Add(reader("CHIAVEORDINE"))
                End If
            End While
            reader.Close()

            ' Causal IDs are split once and reused for every order's query. Each element is bound
            ' as its own CAUSALE parameter.
            Dim Causali() As String = CausaliListaIDAcconto.Split(","c)

            For Each KOrdine In ListaKeyOrdini
                sql = "SELECT CHIAVE FROM dt_fatven_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
                sql = sql & " AND CHIAVE<>" & ObjTestataFattura.Chiave
                sql = sql & " AND INTESTATARIO=? AND CAUSALE IN (" & String.Join(",", Enumerable.Repeat("?", Causali.Length)) & ")"
                ' Same whole-key match as in the check above. Key 12 matches ",5,12," but not
                ' ",112,". A down-payment invoice linked to two of this invoice's orders is
                ' found once per order, but it is added to the result list only once.
                sql = sql & " AND CONCAT(',', CHIAVIORDINE ,',') LIKE CONCAT('%,', " & KOrdine & ",',%')"

                If DBdataTran Is Nothing Then
                    command = New OdbcCommand(sql, DBdata)
                Else
                    command = New OdbcCommand(sql, DBdata, DBdataTran)
                End If
                command.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
                command.Parameters.AddWithValue("@INTESTATARIO", If(ObjTestataFattura.IntestatarioOriginale, ""))
                For Each Causale As String In Causali
                    command.Parameters.AddWithValue("@CAUSALE", Causale)
                Next

                Dim readerOrd As OdbcDataReader = command.ExecuteReader
                Dim ChiaveFattura As Integer

                ' Same residual computation as the check, but it collects every qualifying invoice
                ' instead of stopping at the first.
                While readerOrd.Read

                    ValoreTotOrdinato = 0
                    ValoreTotaleFattAcconto = 0
                    obj = Nothing

                    ChiaveFattura = readerOrd("CHIAVE")

                    TestataAcconto = RecuperaTestataFatturaVendita(DBdata, DBdataTran, ChiaveFattura)
                    If TestataAcconto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & readerOrd("CHIAVE"))

                    sql = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURAACCONTO=" & readerOrd("CHIAVE")
                    If (DBdataTran Is Nothing) Then
                        command = New OdbcCommand(sql, DBdata)
                    Else
                        command = New OdbcCommand(sql, DBdata, DBdataTran)
                    End If
                    obj = command.ExecuteScalar

                    If (Not obj Is Nothing AndAlso obj IsNot System.DBNull.Value) Then
                        ValoreTotaleFattAcconto = Decimal.Parse(obj)
                    End If

                    ValoreTotOrdinato = (TestataAcconto.Totale - ValoreTotaleFattAcconto)

                    ' Only invoices with a positive residual are kept. For example, Totale 500
                    ' with 500 deducted gives 0 and is left out. The Exists test compares Chiave,
                    ' not object identity.
                    If ValoreTotOrdinato > 0 AndAlso Not ListaAcconti.Exists(Function(a) a.Chiave = TestataAcconto.Chiave) Then
                        ListaAcconti.Add(TestataAcconto)
                    End If
                End While
                readerOrd.Close()

            Next

            ' Invoices appear in the order they are first found: by order key from the first
            ' query, then by the row order of each search.
            Return ListaAcconti

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection. The explicit Close on success plus the State check in Finally
    ''' close the connection exactly once whether or not an error occurs.
    ''' </summary>
    Public Function RecuperaRigheFatturaVenditaDaChiaveDDT(ChiaveDDT As Integer) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim r As ArrayList = RecuperaRigheFatturaVenditaDaChiaveDDT(DBdata, ChiaveDDT)
            DBdata.Close()
            Return r
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> Data.ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function RecuperaRigheFatturaVenditaDaChiaveDDT(ByRef DBdata As OdbcConnection, ChiaveDDT As Integer) As ArrayList
        Try
            Return RecuperaRigheFatturaVenditaDaChiaveDDT(DBdata, Nothing, ChiaveDDT)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the active rows of every invoice whose rows carry this DDT key, not just one
    ''' invoice. The result is empty when none match and Nothing on error.
    ''' </summary>
    Public Function RecuperaRigheFatturaVenditaDaChiaveDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveDDT As Integer) As ArrayList
        Try
            Dim Lista As New ArrayList
            Dim sql As String = "SELECT * FROM dt_fatven_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            sql += " AND CHIAVEDDT=" & ChiaveDDT

            Dim cmd As OdbcCommand = Nothing
            If Not DBdataTran Is Nothing Then
                cmd = New OdbcCommand(sql, DBdata, DBdataTran)
            Else
                cmd = New OdbcCommand(sql, DBdata)
            End If
            cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim adapter As New OdbcDataAdapter(cmd)
            Dim rstTabella As New DataTable
            adapter.Fill(rstTabella)
            ' The enumerator is passed to RiempiStrutturaRigaFatturaVendita while positioned on
            ' the current DataRow, so each call builds the structure for that row.
            Dim rows As IEnumerator = rstTabella.Rows.GetEnumerator()
            Dim RetVal As ArrayList = Nothing
            While rows.MoveNext()
                Lista.Add(RiempiStrutturaRigaFatturaVendita(rows, Nothing))
            End While

            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Own-connection wrapper. It closes the connection on success and again in Finally only if it
    ''' is still open.
    ''' </summary>
    Public Function RecuperaRigheFatturaVenditaDaChiaveOrdine(ChiaveOrdine As Integer) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim r As ArrayList = RecuperaRigheFatturaVenditaDaChiaveOrdine(DBdata, ChiaveOrdine)
            DBdata.Close()
            Return r
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> Data.ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function RecuperaRigheFatturaVenditaDaChiaveOrdine(ByRef DBdata As OdbcConnection, ChiaveOrdine As Integer) As ArrayList
        Try
            Return RecuperaRigheFatturaVenditaDaChiaveOrdine(DBdata, Nothing, ChiaveOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same as the DDT lookup but filtered on CHIAVEORDINE. It can span several invoices that
    ''' reference the same order.
    ''' </summary>
    Public Function RecuperaRigheFatturaVenditaDaChiaveOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveOrdine As Integer) As ArrayList
        Try
            Dim Lista As New ArrayList
            Dim sql As String = "SELECT * FROM dt_fatven_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            sql += " AND CHIAVEORDINE=" & ChiaveOrdine

            Dim cmd As OdbcCommand = Nothing
            If Not DBdataTran Is Nothing Then
                cmd = New OdbcCommand(sql, DBdata, DBdataTran)
            Else
                cmd = New OdbcCommand(sql, DBdata)
            End If
            cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim adapter As New OdbcDataAdapter(cmd)
            Dim rstTabella As New DataTable
            adapter.Fill(rstTabella)
            Dim rows As IEnumerator = rstTabella.Rows.GetEnumerator()
            Dim RetVal As ArrayList = Nothing
            While rows.MoveNext()
                Lista.Add(RiempiStrutturaRigaFatturaVendita(rows, Nothing))
            End While

            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <returns>Hashtable - KEY: tariffa doganale: VALUE: valore tariffa</returns>
    Public Function RecuperaTotaliPerTariffaDoganale(ChiaveFattura As Integer) As Hashtable
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim r As Hashtable = RecuperaTotaliPerTariffaDoganale(DBdata, Nothing, ChiaveFattura)
            DBdata.Close()
            Return r
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> Data.ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <returns>Hashtable - KEY: tariffa doganale: VALUE: valore tariffa</returns>
    Public Function RecuperaTotaliPerTariffaDoganale(ByRef DBdata As OdbcConnection, ChiaveFattura As Integer) As Hashtable
        Try
            Return RecuperaTotaliPerTariffaDoganale(DBdata, Nothing, ChiaveFattura)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <returns>Hashtable - KEY: tariffa doganale: VALUE: valore tariffa</returns>
    Public Function RecuperaTotaliPerTariffaDoganale(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveFattura As Integer) As Hashtable
        ' Sums VATOT per customs tariff over the invoice's active rows. A null or empty
        ' TARIFFADOGANALE fails the <>'' test and is left out.
        Try
            Dim Hash As New Hashtable
            Dim sql As String
            sql = "SELECT TARIFFADOGANALE, SUM(VATOT) AS VATOT FROM dt_fatven_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND "
            sql += "CHIAVEFATTURA=" & ChiaveFattura & " AND TARIFFADOGANALE<>'' GROUP BY TARIFFADOGANALE ORDER BY TARIFFADOGANALE"

            ' The command is first built without a transaction and is replaced when one is passed,
            ' so it runs inside the caller's transaction in that case.
            Dim command As OdbcCommand = New OdbcCommand(sql, DBdata)
            If Not DBdataTran Is Nothing Then
                command = New OdbcCommand(sql, DBdata, DBdataTran)
            End If
            command.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim reader As OdbcDataReader = command.ExecuteReader

            ' GROUP BY yields one row per tariff, so Hash.Add gets distinct keys. If a sum cannot
            ' be parsed as Decimal, the whole call returns Nothing.
            While (reader.Read())
                Hash.Add(reader("TARIFFADOGANALE"), Decimal.Parse(reader("VATOT")))
            End While
            reader.Close()

            Return Hash
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ripropoziona le spese di una fattura
    ''' </summary>
    Public Function RiproprozionaSpeseInFattura(KFattura As Integer, AggiornaTestata As Boolean) As Boolean
        ' Owns the transaction. It commits only when the inner call reports success; otherwise it
        ' rolls back, so a partial reapportioning is not saved.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            ' The inner overload reports failure by returning False, not by throwing. Raising an
            ' exception here routes that case to the rollback in Catch.
            If Not RiproprozionaSpeseInFattura(DBdata, DBdataTran, KFattura, AggiornaTestata) Then
                Throw New Exception("er_RiproprozionaSpeseInFattura_KFatt_" & KFattura)
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBdataTran is still Nothing if the failure happened before BeginTransaction, for
            ' example when opening the connection.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> Data.ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Ripropoziona le spese di una fattura
    ''' </summary>
    Public Function RiproprozionaSpeseInFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, KFattura As Integer, AggiornaTestata As Boolean) As Boolean
        ' Loads the header by key and delegates to the overload that takes the header, passing
        ' AggiornaTestata through unchanged. Failures are logged here and again by the owning
        ' wrapper, so one failure can produce two log records.
        Try
            Dim TestataFatt = RecuperaTestataFatturaVendita(DBdata, DBdataTran, KFattura)
            If TestataFatt.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaVendita_" & KFattura)
            End If

            If Not RiproprozionaSpeseInFattura(DBdata, DBdataTran, TestataFatt, AggiornaTestata) Then
                Throw New Exception("er_RiproprozionaSpeseInFattura_KFatt_" & TestataFatt.Chiave)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

End Class
