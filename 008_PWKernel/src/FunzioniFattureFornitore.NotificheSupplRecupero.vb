' Reads supplier-invoice notification records from the dt_fattele_suppl table and copies
' data-table rows into the class's record structures for invoice lines, payment instalments and
' VAT summaries. Each lookup has three overloads that chain downward: the first opens and closes
' its own connection from Login.DBAziendaString, the second takes an already open connection, and
' the third also takes an optional transaction and runs the query. Every query keeps only rows
' whose DITTA is null, empty or equal to Login.Azienda and whose STATO is null or empty. Lookups
' log failures and return Nothing, while the row mappers log and rethrow.
Imports System.Data.Odbc
Partial Public Class FunzioniFattureFornitore

    ''' <summary>
    ''' Copies the row under the enumerator into an invoice line record, reading each column by name
    ''' through late binding on Current. The caller must already have called MoveNext and got True,
    ''' or Current has no row to read.
    ''' </summary>
    Public Function RiempiStrutturaRigaFattEleSuppl(RigheDati As IEnumerator) As FunzioniFattureFornitore.RigaFattEleSuppl
        Try
            ' Each listed column must exist in the source rows; with a DataRow, a column name the
            ' table lacks throws, and the Catch below logs and rethrows it.
            Return New FunzioniFattureFornitore.RigaFattEleSuppl With {
                .Chiave = RigheDati.Current("CHIAVE"),
                .KNotif = RigheDati.Current("KNOTIF"),
                .NumLinea = RigheDati.Current("NUMLINEA"),
               .TipoCessione = RigheDati.Current("TIPOCESSIONE"),
                .ProdPegaso = RigheDati.Current("PRODPEGASO"),
                .ProdRiferim = RigheDati.Current("PRODRIFERIM"),
                .ProdEAN = RigheDati.Current("PRODEAN"),
                .Descrizione = RigheDati.Current("DESCRIZIONE"),
                .NumDDT = RigheDati.Current("NUMDDT"),
                .DataDDT = RigheDati.Current("DATADDT"),
                .NumOrdNS = RigheDati.Current("NUMORDNS"),
                .DataOrdNS = RigheDati.Current("DATAORDNS"),
                .NumOrdLoro = RigheDati.Current("NUMORDLORO"),
                .DataOrdLoro = RigheDati.Current("DATAORDLORO"),
                .Quantita = RigheDati.Current("QUANTITA"),
                .Prezzo = RigheDati.Current("PREZZO"),
                .Iva = RigheDati.Current("IVA"),
                .Natura = RigheDati.Current("NATURA"),
                .CodIvaPW = RigheDati.Current("CODIVAPW"),
                .Registrata = RigheDati.Current("REGISTRATA")
            }
        Catch ex As Exception
            ' After logging, the exception is passed on, so the caller never gets a default value
            ' in place of the row.
            Utility.LogRecord(ex, Login.Utente)
            ' Throw without an argument rethrows the same exception and keeps its original stack
            ' trace.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Copies one row into a payment instalment record, reading columns by name. The same rules
    ''' apply: the enumerator must be on a row, and any failure is logged and passed on.
    ''' </summary>
    Public Function RiempiStrutturaScadFattEleSuppl(RigheDati As IEnumerator) As FunzioniFattureFornitore.ScadFattEleSuppl
        Try
            ' SEGNO, ORDINE and IMPORTO are copied exactly as stored; no sign is applied to the
            ' amount here.
            Return New FunzioniFattureFornitore.ScadFattEleSuppl With {
                .Chiave = RigheDati.Current("CHIAVE"),
                .KNotif = RigheDati.Current("KNOTIF"),
                .TipoPagamento = RigheDati.Current("TIPOPAGAMENTO"),
                .Importo = RigheDati.Current("IMPORTO"),
                .DataScadenza = RigheDati.Current("DATASCADENZA"),
                .TipoRata = RigheDati.Current("TIPORATA"),
                .Ordine = RigheDati.Current("ORDINE"),
                .Nota = RigheDati.Current("NOTA"),
                .Segno = RigheDati.Current("SEGNO")
            }
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' As in the line mapper, the bare Throw keeps the original stack trace.
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Copies one row into a VAT summary record. On failure it logs and passes the exception on.
    ''' </summary>
    Public Function RiempiStrutturaSuddIvaFattEleSuppl(RigheDati As IEnumerator) As FunzioniFattureFornitore.SuddIvaFattEleSuppl
        Try
            ' Imponibile and Imposta are taken as stored; nothing here checks them against
            ' Aliquota or recomputes them.
            Return New FunzioniFattureFornitore.SuddIvaFattEleSuppl With {
                .Chiave = RigheDati.Current("CHIAVE"),
                .KNotif = RigheDati.Current("KNOTIF"),
                .Aliquota = RigheDati.Current("ALIQUOTA"),
                .Natura = RigheDati.Current("NATURA"),
                .SpeseAccessorie = RigheDati.Current("SPESEACCESSORIE"),
                .Arrotondamento = RigheDati.Current("ARROTONDAMENTO"),
                .Imponibile = RigheDati.Current("IMPONIBILE"),
                .Imposta = RigheDati.Current("IMPOSTA"),
                .Esigibilita = RigheDati.Current("ESIGIBILITA"),
                .RifNormativo = RigheDati.Current("RIFNORMATIVO"),
                .CodIvaPW = RigheDati.Current("CODIVAPW")
            }
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Function

#Region "TAB IN0054601 - GESTIONE NOTIFICHE"

    ''' <summary>
    ''' Looks up the notification by CHIAVE on a connection of its own. It returns Nothing both when
    ''' no row matches and when any step fails, so a caller cannot tell the two cases apart.
    ''' </summary>
    Public Function RecuperaNotificaSuppl(Chiave As Integer) As FunzioniFattureFornitore.NotificaFattEleSuppl
        ' Declared outside the Try so the Finally block can still reach it when setting the
        ' connection string or opening fails.
        Dim cn As New OdbcConnection
        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()
            Dim d = Me.RecuperaNotificaSuppl(cn, Chiave)
            ' Closed here on success; the Finally check then finds it closed. On an exception path
            ' the Finally block does the closing instead.
            cn.Close()

            Return d
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not cn.State = ConnectionState.Closed Then cn.Close()
        End Try
       
    End Function

    ''' <summary>
    ''' Passes Nothing as the transaction, so the query runs outside any transaction. The connection
    ''' must already be open and is left open for the caller.
    ''' </summary>
    Public Function RecuperaNotificaSuppl(ByRef DBData As OdbcConnection, Chiave As Integer) As FunzioniFattureFornitore.NotificaFattEleSuppl

        Try
            Return Me.RecuperaNotificaSuppl(DBData, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the CHIAVE lookup. When DBDataTran is given the command is enlisted in it, which
    ''' ADO.NET requires while the connection has a pending local transaction.
    ''' </summary>
    Public Function RecuperaNotificaSuppl(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer) As FunzioniFattureFornitore.NotificaFattEleSuppl
        Try
            ' Chiave is an Integer, so the concatenated text holds only digits and perhaps a minus
            ' sign; only the company code is bound through a placeholder.
            Dim strSQL As String = "SELECT * FROM dt_fattele_suppl WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND CHIAVE = " & Chiave

            Dim cmd As OdbcCommand = Nothing
            If Not DBDataTran Is Nothing Then
                cmd = New OdbcCommand(strSQL, DBData, DBDataTran)
            Else
                cmd = New OdbcCommand(strSQL, DBData)
            End If
            ' ODBC binds ? placeholders by position, not by name, so this value fills the only ?
            ' and the "@DITTA" name is ignored. Appending "" turns a Nothing company code into an
            ' empty string; the query then matches only rows whose DITTA is null or empty.
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim dp As OdbcDataAdapter = New OdbcDataAdapter(cmd)
            Dim ds As DataTable = New DataTable
            ' All matching rows are loaded into memory before any of them is mapped.
            dp.Fill(ds)

            Dim RigheDati As IEnumerator = ds.Rows.GetEnumerator
            Dim Dati1 As FunzioniFattureFornitore.NotificaFattEleSuppl = Nothing
            ' Each row overwrites Dati1, so with several matches the last row in the database's
            ' return order wins, since the query has no ORDER BY. With no match the loop never
            ' runs and Nothing is returned.
            While (RigheDati.MoveNext())
                Dati1 = Me.RiempiStrutturaNotificaFattEleSuppl(RigheDati)
            End While
            Return Dati1

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same open, delegate and close pattern as the CHIAVE lookup, with the notification found by
    ''' its TOKEN column.
    ''' </summary>
    Public Function RecuperaNotificaSupplDaToken(Token As String) As FunzioniFattureFornitore.NotificaFattEleSuppl
        Dim cn As New OdbcConnection
        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()
            Dim d = Me.RecuperaNotificaSupplDaToken(cn, Token)
            cn.Close()

            Return d
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not cn.State = ConnectionState.Closed Then cn.Close()
        End Try

    End Function

    Public Function RecuperaNotificaSupplDaToken(ByRef DBData As OdbcConnection, Token As String) As FunzioniFattureFornitore.NotificaFattEleSuppl

        Try
            ' Runs outside any transaction on the caller's open connection.
            Return Me.RecuperaNotificaSupplDaToken(DBData, Nothing, Token)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaNotificaSupplDaToken(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Token As String) As FunzioniFattureFornitore.NotificaFattEleSuppl
        Try
            ' TOKEN is bound as the second placeholder, unlike the numeric keys in the other
            ' lookups, which are concatenated.
            Dim strSQL As String = "SELECT * FROM dt_fattele_suppl WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND TOKEN = ?"

            Dim cmd As OdbcCommand = Nothing
            If Not DBDataTran Is Nothing Then
                cmd = New OdbcCommand(strSQL, DBData, DBDataTran)
            Else
                cmd = New OdbcCommand(strSQL, DBData)
            End If
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' Added second to match the second ?. The token passes through Utility.ValidateString
            ' before binding, and a Nothing token becomes an empty string first.
            cmd.Parameters.AddWithValue("@TOKEN", Utility.ValidateString(Token, TelnoVan.TelnoVan.MatchType.SqlText) & "")

            Dim dp As OdbcDataAdapter = New OdbcDataAdapter(cmd)
            Dim ds As DataTable = New DataTable
            dp.Fill(ds)

            Dim RigheDati As IEnumerator = ds.Rows.GetEnumerator
            Dim Dati1 As FunzioniFattureFornitore.NotificaFattEleSuppl = Nothing
            ' Same last-row-wins rule: duplicate tokens return whichever matching row comes back
            ' last.
            While (RigheDati.MoveNext())
                Dati1 = Me.RiempiStrutturaNotificaFattEleSuppl(RigheDati)
            End While
            Return Dati1

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Same connection pattern, with the notification found through its accounting-registration
    ''' key.
    ''' </summary>
    Public Function RecuperaNotificaSupplDaKregCont(KRegCont As Integer) As FunzioniFattureFornitore.NotificaFattEleSuppl
        Dim cn As New OdbcConnection
        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()
            Dim d = Me.RecuperaNotificaSupplDaKregCont(cn, KRegCont)
            cn.Close()

            Return d
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not cn.State = ConnectionState.Closed Then cn.Close()
        End Try

    End Function

    Public Function RecuperaNotificaSupplDaKregCont(ByRef DBData As OdbcConnection, KRegCont As Integer) As FunzioniFattureFornitore.NotificaFattEleSuppl

        Try
            ' Runs outside any transaction on the caller's open connection.
            Return Me.RecuperaNotificaSupplDaKregCont(DBData, Nothing, KRegCont)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaNotificaSupplDaKregCont(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, KRegCont As Integer) As FunzioniFattureFornitore.NotificaFattEleSuppl
        Try
            ' The parameter is compared with the KREGCOGE column. As an Integer it is concatenated
            ' as plain digits.
            Dim strSQL As String = "SELECT * FROM dt_fattele_suppl WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND KREGCOGE = " & KRegCont

            Dim cmd As OdbcCommand = Nothing
            If Not DBDataTran Is Nothing Then
                cmd = New OdbcCommand(strSQL, DBData, DBDataTran)
            Else
                cmd = New OdbcCommand(strSQL, DBData)
            End If
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim dp As OdbcDataAdapter = New OdbcDataAdapter(cmd)
            Dim ds As DataTable = New DataTable
            dp.Fill(ds)

            Dim RigheDati As IEnumerator = ds.Rows.GetEnumerator
            Dim Dati1 As FunzioniFattureFornitore.NotificaFattEleSuppl = Nothing
            ' With several notifications on the same registration, only the last returned row is
            ' kept.
            While (RigheDati.MoveNext())
                Dati1 = Me.RiempiStrutturaNotificaFattEleSuppl(RigheDati)
            End While
            Return Dati1

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same connection pattern, with the notification found by the KTICKETCOSTAPP column.
    ''' </summary>
    Public Function RecuperaNotificaSupplDaKTicketApprovazione(KTicketApprovazione As Integer) As FunzioniFattureFornitore.NotificaFattEleSuppl
        Dim cn As New OdbcConnection
        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()
            Dim d = Me.RecuperaNotificaSupplDaKTicketApprovazione(cn, KTicketApprovazione)
            cn.Close()

            Return d
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not cn.State = ConnectionState.Closed Then cn.Close()
        End Try

    End Function

    Public Function RecuperaNotificaSupplDaKTicketApprovazione(ByRef DBData As OdbcConnection, KTicketApprovazione As Integer) As FunzioniFattureFornitore.NotificaFattEleSuppl

        Try
            Return Me.RecuperaNotificaSupplDaKTicketApprovazione(DBData, Nothing, KTicketApprovazione)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaNotificaSupplDaKTicketApprovazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, KTicketApprovazione As Integer) As FunzioniFattureFornitore.NotificaFattEleSuppl
        Try
            Dim strSQL As String = "SELECT * FROM dt_fattele_suppl WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') "
            ' The key condition is appended as a separate fragment. Its leading space keeps it
            ' apart from the previous clause, and the Integer goes into the text as digits.
            strSQL &= " AND KTICKETCOSTAPP  = " & KTicketApprovazione

            Dim cmd As OdbcCommand = Nothing
            If Not DBDataTran Is Nothing Then
                cmd = New OdbcCommand(strSQL, DBData, DBDataTran)
            Else
                cmd = New OdbcCommand(strSQL, DBData)
            End If
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim dp As OdbcDataAdapter = New OdbcDataAdapter(cmd)
            Dim ds As DataTable = New DataTable
            dp.Fill(ds)

            Dim RigheDati As IEnumerator = ds.Rows.GetEnumerator
            Dim Dati1 As FunzioniFattureFornitore.NotificaFattEleSuppl = Nothing
            ' Only the last matching row is returned; none gives Nothing.
            While (RigheDati.MoveNext())
                Dati1 = Me.RiempiStrutturaNotificaFattEleSuppl(RigheDati)
            End While
            Return Dati1

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds a notification from the supplier's VAT number, the invoice number and the invoice
    ''' date, using its own connection. Nothing means either no match or an error.
    ''' </summary>
    Public Function RecuperaNotificaDaNumeroDataPIva(NumeroFattura As String, DataFattura As Integer, PIva As String) As FunzioniFattureFornitore.NotificaFattEleSuppl
        Dim cn As New OdbcConnection
        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()
            Dim d = RecuperaNotificaDaNumeroDataPIva(cn, NumeroFattura, DataFattura, PIva)
            cn.Close()

            Return d
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not cn.State = ConnectionState.Closed Then cn.Close()
        End Try

    End Function

    Public Function RecuperaNotificaDaNumeroDataPIva(ByRef DBData As OdbcConnection, NumeroFattura As String, DataFattura As Integer, PIva As String) As FunzioniFattureFornitore.NotificaFattEleSuppl

        Try
            ' Passes Nothing as the transaction; the caller keeps ownership of the open
            ' connection.
            Return Me.RecuperaNotificaDaNumeroDataPIva(DBData, Nothing, NumeroFattura, DataFattura, PIva)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaNotificaDaNumeroDataPIva(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, NumeroFattura As String, DataFattura As Integer, PIva As String) As FunzioniFattureFornitore.NotificaFattEleSuppl
        Try
            ' 23/12/2021 - aggiunto AND (STATO IS NULL OR STATO = '')
            Dim strSQL As String = "SELECT * FROM dt_fattele_suppl WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            ' The leading % added to the bound value makes this a suffix match. For example, PIva
            ' "01234567890" matches both "01234567890" and "IT01234567890" in FORNITORE.
            strSQL &= " AND FORNITORE LIKE ?"
            strSQL &= " AND NUMEROFATTURA = ?"
            ' DataFattura is an Integer turned into text and concatenated into the SQL, not bound
            ' as a parameter.
            strSQL &= " AND DATAFATTURA = " & Utility.ValidateString(DataFattura, TelnoVan.TelnoVan.MatchType.SqlText)

            Dim cmd As OdbcCommand = Nothing
            ' The test is inverted compared with the other overloads, but the result is the same:
            ' the command is enlisted only when a transaction is given.
            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(strSQL, DBData)
            Else
                cmd = New OdbcCommand(strSQL, DBData, DBDataTran)
            End If
            ' These three values must be added in the same order as the DITTA, FORNITORE and
            ' NUMEROFATTURA placeholders. Reordering them would silently bind each value to the
            ' wrong column.
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' PIva is trimmed before the wildcard is prefixed, so surrounding spaces in the input
            ' do not block the suffix match.
            cmd.Parameters.AddWithValue("@FORNITORE", "%" & Utility.ValidateString((PIva & "").Trim, TelnoVan.TelnoVan.MatchType.SqlText))
            ' The invoice number is trimmed and compared with equality, so a stored value with
            ' padding or a different case convention may not match.
            cmd.Parameters.AddWithValue("@NUMEROFATTURA", Utility.ValidateString((NumeroFattura & "").Trim, TelnoVan.TelnoVan.MatchType.SqlText) & "")

            Dim dp As OdbcDataAdapter = New OdbcDataAdapter(cmd)
            Dim ds As DataTable = New DataTable
            dp.Fill(ds)

            Dim RigheDati As IEnumerator = ds.Rows.GetEnumerator
            Dim Dati1 As FunzioniFattureFornitore.NotificaFattEleSuppl = Nothing
            ' If the same supplier, number and date occur more than once, the last row returned
            ' wins.
            While (RigheDati.MoveNext())
                Dati1 = Me.RiempiStrutturaNotificaFattEleSuppl(RigheDati)
            End While
            Return Dati1

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
