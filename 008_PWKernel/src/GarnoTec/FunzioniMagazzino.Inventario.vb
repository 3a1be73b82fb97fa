' Creates, edits, closes, reopens and deletes inventory header records in dt_invent, and checks
' whether an inventory shares warehouses with another open one. Modifica, Chiudi, Riapri and
' Elimina each come as a pair: the outer overload opens its own connection from
' Login.DBAziendaString, starts a transaction and calls the overload that takes a connection and
' transaction, then commits or rolls back depending on its Boolean result. Each inner overload
' wraps its whole body in Try, logs through Utility.LogRecord and returns False (or -1 for
' InserisciInventario) instead of throwing, so callers must test the result. Warehouse lists are
' stored as comma-separated strings and split into lists for comparison. Inserting and reopening
' write state 'A', while closing writes 'C'.
Imports PWKernel
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports System.IO
Imports System.Web

Namespace Global.PWKernel
Partial Public Class FunzioniMagazzino

#Region "Inventari"

    ''' <summary>
    ''' Has no wrapper, so the caller owns the transaction and must commit or roll back. It writes
    ''' the header row and the linked stock-at-date processing record. It returns the new key, or -1
    ''' on any failure.
    ''' </summary>
    Public Function InserisciInventario(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal DataInventario As Integer, ByVal Descrizione As String, ByVal Magazzini As String) As Integer
        Try
            Dim ChiaveInventario As Integer = 1
            Dim querystring As String = "SELECT MAX(CHIAVE) FROM dt_invent"
            Dim DBdataComm As New Odbc.OdbcCommand(querystring, DBdata, DBdataTran)
            ' Appending "" turns a Nothing or DBNull scalar into an empty string, so on an empty
            ' table the key stays at its initial value of 1.
            Dim risultato As String = DBdataComm.ExecuteScalar() & ""
            ' The next key is the current maximum plus one. For example, a MAX of 41 gives 42. The
            ' read runs inside the caller's transaction.
            If risultato <> "" Then ChiaveInventario = Integer.Parse(risultato) + 1

            querystring = "INSERT INTO dt_invent " & _
                     "(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,DESCRIZIONE,DATAINVENTARIO,STATOINVENTARIO,MAGAZZINI)" & _
                     " VALUES(0,'','',"
            ' These audit columns are taken from the Login session and concatenated directly into
            ' the SQL text.
            querystring &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "'," & _
                                        "'" & Login.Azienda & "','',"
            ' The key, description and date pass through Utility.ValidateString in DBcorpo mode
            ' and are embedded as quoted literals. Only MAGAZZINI goes in as a bound parameter.
            querystring &= "'" & Utility.ValidateString(ChiaveInventario, TelnoVan.TelnoVan.MatchType.DBcorpo) & "'," & _
                                        "'" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.DBcorpo) & "'," & _
                                        "'" & Utility.ValidateString(DataInventario, TelnoVan.TelnoVan.MatchType.DBcorpo) & "',"
            ' A new inventory starts with STATOINVENTARIO 'A', the same value RiapriInventario
            ' writes back after a close.
            querystring &= "'A',"
            querystring &= "?"
            querystring &= ")"
            DBdataComm = New Odbc.OdbcCommand(querystring, DBdata, DBdataTran)
            ' ODBC parameters are bound by position against the single ?, so only their order
            ' matters, not the name. Nothing is stored as an empty string, which
            ' ControllaInvetariAperti reads as all warehouses.
            DBdataComm.Parameters.AddWithValue("MAGAZZINI", If(Magazzini, ""))
            Dim ret As Integer = DBdataComm.ExecuteNonQuery()
            ' Exactly one row must be inserted. Any other count is turned into an exception and
            ' then into -1.
            If ret <> 1 Then Throw New Exception("er_InserisciInventario")

            ' The processing record is tied to this inventory through ChiaveInventario, and
            ' EliminaInventario later finds it that way through
            ' RecuperaElaborazioneSituazioneGiacenzeDaInventario. Today's date is formatted as
            ' yyyyMMdd and converted to an eight-digit integer.
            Dim ChiaveElaborazione As Integer = InserisciElaborazioneSituazioneGiacenzeInData(DBdata, DBdataTran, DataInventario, "", "", CInt(DateTime.Now.ToString("yyyyMMdd")), Login.Utente, StatoElaborazioneGiacenzeInData.NonElaborato, ChiaveInventario)
            ' A key of zero or less from the processing insert counts as failure. The dt_invent
            ' row is then left for the caller's rollback.
            If ChiaveElaborazione <= 0 Then Throw New Exception("er_ InserisciElaborazioneSituazioneGiacenzeInData")

            Return ChiaveInventario
        Catch ex As Exception
            ' No rollback happens here, because the transaction belongs to the caller.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Edits the header in its own transaction and returns True only after the commit succeeds.
    ''' </summary>
    Public Function ModificaInventario(ChiaveInventario As Integer, ByVal Descrizione As String, ByVal Magazzini As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            ' A False from the inner overload is turned into an exception so the shared Catch
            ' rolls back.
            If Not ModificaInventario(DBdata, DBdataTran, ChiaveInventario, Descrizione, Magazzini) Then Throw New Exception("er_InserisciInventario")
            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, so there is nothing
            ' to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' The Finally closes the connection on the error paths. After the explicit Close on
            ' success, the state is already Closed.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the warehouses are compatible with every other open inventory. It returns
    ''' False on a conflict and also on any error, so False does not by itself say which happened.
    ''' For example, "01,,02" splits to "01" and "02" because empty entries are removed.
    ''' </summary>
    Public Function ControllaInvetariAperti(Magazzini As String, Optional IgnoraChiaveInventario As Integer = 0) As Boolean
        Try
            Return ControllaInvetariAperti(Magazzini.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).ToList, IgnoraChiaveInventario)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection without a transaction and delegates to the core overload with a Nothing
    ''' transaction.
    ''' </summary>
    Public Function ControllaInvetariAperti(Magazzini As List(Of String), Optional IgnoraChiaveInventario As Integer = 0) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Ris As Boolean = ControllaInvetariAperti(DBdata, Nothing, Magazzini, IgnoraChiaveInventario)
            DBdata.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's connection with no transaction.
    ''' </summary>
    Public Function ControllaInvetariAperti(ByRef DBdata As Odbc.OdbcConnection, Magazzini As String, Optional IgnoraChiaveInventario As Integer = 0) As Boolean
        Try
            Return ControllaInvetariAperti(DBdata, Nothing, Magazzini.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).ToList, IgnoraChiaveInventario)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same as the string overload on the caller's connection, but takes an already split list.
    ''' </summary>
    Public Function ControllaInvetariAperti(ByRef DBdata As Odbc.OdbcConnection, Magazzini As List(Of String), Optional IgnoraChiaveInventario As Integer = 0) As Boolean
        Try
            Return ControllaInvetariAperti(DBdata, Nothing, Magazzini, IgnoraChiaveInventario)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Splits the comma-separated string and runs inside the caller's transaction.
    ''' </summary>
    Public Function ControllaInvetariAperti(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, Magazzini As String, Optional IgnoraChiaveInventario As Integer = 0) As Boolean
        Try
            Return ControllaInvetariAperti(DBdata, DBdataTran, Magazzini.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).ToList, IgnoraChiaveInventario)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The core check. Every open inventory except IgnoraChiaveInventario is compared with the
    ''' requested warehouses, and the first conflict returns False. An empty warehouse list on
    ''' either side means all warehouses, so it always conflicts.
    ''' </summary>
    Public Function ControllaInvetariAperti(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, Magazzini As List(Of String), Optional IgnoraChiaveInventario As Integer = 0) As Boolean
        Try
            Magazzini = Magazzini.WhereNotEmpty.ToList
            ' Ripesca gli inventari aperti
            Dim InventariAperti As List(Of Inventario) = RecuperaInventariAperti(DBdata, DBdataTran)
            ' Failing to read the open inventories is reported as a conflict (False), never as
            ' compatible.
            If InventariAperti Is Nothing Then Throw New Exception("er_RecuperaInventariAperti")
            ' With no open inventories at all, any warehouse set is accepted, including an empty
            ' one.
            If InventariAperti.Count = 0 Then Return True

            For Each Inventario As Inventario In InventariAperti
                ' Salta se l'inventario aperto è uno di quelli da ignorare, come ad es. quello in modifica
                ' nel caso di controllo su modifica già esistente
                If Inventario.Chiave = IgnoraChiaveInventario Then Continue For

                ' Controllo prioritario: se l'inventario ha come magazzini vuoti, non ci sono
                ' ulteriori inventari aperti possibili, 
                If Inventario.ListaMagazzini.Count = 0 Then Return False
                ' An empty requested list stands for all warehouses, so it collides with any other
                ' open inventory, whatever warehouses that one lists.
                If Magazzini.Count = 0 Then Return False

                ' Compara i magazzini: se esistono magazzini in comune, allora
                ' esiste la possibilità di generare inconsistenze.

                If Inventario.ListaMagazzini.Intersect(Magazzini).Any Then
                    ' Intersect compares the strings with default equality, which is exact and
                    ' case-sensitive. For example, an open inventory on "01","02" against a
                    ' request for "02","03" shares "02" and returns False, while "01" against "03"
                    ' would pass.
                    Return False
                End If

            Next

            ' Inventari compatibili
            Return True

        Catch ex As Exception
            ' On an exception the result is False, the same as a conflict.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates only the audit columns, the description and the warehouse list. It does not touch
    ''' the state or the date, and it does not run ControllaInvetariAperti, so an overlap check with
    ''' IgnoraChiaveInventario set to this key belongs to the caller.
    ''' </summary>
    Public Function ModificaInventario(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveInventario As Integer, ByVal Descrizione As String, ByVal Magazzini As String) As Boolean
        Try
            ' MODIFICA TESTATA

            Dim querystring As String = "UPDATE dt_invent SET "
            querystring += " PWDATA=CURRENT_TIMESTAMP,"
            querystring &= " PWUTENTE='" & Login.Utente & "',"
            querystring &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            querystring &= " DESCRIZIONE=?,"
            querystring &= " MAGAZZINI=?"
            ' The integer key is concatenated into the SQL, while the description and warehouses
            ' are bound positionally in the order of the two ? placeholders.
            querystring &= " WHERE CHIAVE = " & ChiaveInventario
            Dim DBdataComm As New Odbc.OdbcCommand(querystring, DBdata, DBdataTran)
            DBdataComm.Parameters.AddWithValue("DESCRIZIONE", If(Descrizione, ""))
            DBdataComm.Parameters.AddWithValue("MAGAZZINI", If(Magazzini, ""))
            Dim ret As Integer = DBdataComm.ExecuteNonQuery()
            ' A key that matches no row gives 0 affected rows and therefore False.
            If ret <> 1 Then Throw New Exception("er_InserisciInventario")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Closes the inventory in its own transaction, so the table drops and the state change are
    ''' committed or rolled back together.
    ''' </summary>
    Public Function ChiudiInventario(ChiaveInventario As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not ChiudiInventario(DBdata, DBdataTran, ChiaveInventario) Then Throw New Exception("er_InserisciInventario")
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
    ''' Drops this inventory's temporary tables tm_invent_rows_&lt;key&gt; and
    ''' tm_invent_rows_all_&lt;key&gt;, then sets the state to 'C'. The drops come first so that no
    ''' temporary rows can be added after the close.
    ''' </summary>
    Public Function ChiudiInventario(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveInventario As Integer) As Boolean
        Try
            Dim querystring As String = ""

            Dim DBdataComm As OdbcCommand = Nothing

            ' Se necessario, rimuove temporanei (prevenzione inserimento temporanei successivi agli aggiornamenti)
            '------------------------------------------------------------------------------------------------------

            ' Rimuove le tabelle esistenti
            Dim DropTables = Utility.GetTableList(DBdata, DBdataTran, "tm_invent_rows_" & ChiaveInventario, False)
            ' A Nothing table list means the lookup failed and aborts the close. An empty list
            ' simply means there is nothing to drop.
            If DropTables Is Nothing Then Throw New Exception("er_GetTableList tm_invent_rows_" & ChiaveInventario)
            For Each DropTable As String In DropTables
                querystring = "DROP TABLE " & DropTable
                DBdataComm = New OdbcCommand(querystring, DBdata, DBdataTran)
                DBdataComm.ExecuteNonQuery()
                ' The ExecuteNonQuery result is not checked for DDL. Instead, the table's
                ' existence is checked again, and a table still present aborts the operation.
                If Utility.DoesTableExists(DBdata, DBdataTran, DropTable, False) Then Throw New Exception("er_drop_table " & DropTable)
            Next

            ' Rimuove le tabelle all esistenti
            DropTables = Utility.GetTableList(DBdata, DBdataTran, "tm_invent_rows_all_" & ChiaveInventario, False)
            ' The same drop-and-verify pass runs for the _all_ tables.
            If DropTables Is Nothing Then Throw New Exception("er_GetTableList tm_invent_rows_all_" & ChiaveInventario)
            For Each DropTable As String In DropTables
                querystring = "DROP TABLE " & DropTable
                DBdataComm = New OdbcCommand(querystring, DBdata, DBdataTran)
                DBdataComm.ExecuteNonQuery()
                If Utility.DoesTableExists(DBdata, DBdataTran, DropTable, False) Then Throw New Exception("er_drop_table " & DropTable)
            Next

            ' This switches the state to closed. For key 7, the statement is UPDATE dt_invent SET
            ' STATOINVENTARIO='C' WHERE CHIAVE=7.
            querystring = "UPDATE dt_invent SET STATOINVENTARIO='C' WHERE CHIAVE=" & ChiaveInventario
            DBdataComm = New Odbc.OdbcCommand(querystring, DBdata, DBdataTran)
            Dim ret As Integer = DBdataComm.ExecuteNonQuery()
            ' The update must hit exactly one header, otherwise the whole close fails.
            If ret <> 1 Then Throw New Exception("er_InserisciInventario")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reopens the inventory in its own transaction and commits only if the state update succeeded.
    ''' </summary>
    Public Function RiapriInventario(ChiaveInventario As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not RiapriInventario(DBdata, DBdataTran, ChiaveInventario) Then Throw New Exception("er_RiapriInventario_" & ChiaveInventario)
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
    ''' Only sets the state back to 'A'. It does not recreate the dropped temporary tables and does
    ''' not check for warehouse overlap with other open inventories.
    ''' </summary>
    Public Function RiapriInventario(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveInventario As Integer) As Boolean
        Try
            Dim querystring As String = "UPDATE dt_invent SET STATOINVENTARIO='A' WHERE CHIAVE=" & ChiaveInventario
            Dim DBdataComm As New Odbc.OdbcCommand(querystring, DBdata, DBdataTran)
            Dim ret As Integer = DBdataComm.ExecuteNonQuery()
            ' A key with no header row affects 0 rows and makes the call fail.
            If ret <> 1 Then Throw New Exception("er_update_dt_invent_" & ChiaveInventario)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the inventory and everything linked to it in one transaction, so a failure at any
    ''' step rolls back every earlier delete.
    ''' </summary>
    Public Function EliminaInventario(ChiaveInventario As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not EliminaInventario(DBdata, DBdataTran, ChiaveInventario) Then Throw New Exception("er_RiapriInventario_" & ChiaveInventario)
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
    ''' Steps run in this order: load and validate the header; refuse if confirmed movements exist;
    ''' delete the processing rows; drop the temporary tables; delete the linked rows child-first;
    ''' delete the header last.
    ''' </summary>
    Public Function EliminaInventario(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveInventario As Integer) As Boolean
        Try
            Dim querystring As String = ""
            Dim DBdataComm As Odbc.OdbcCommand = Nothing

            Dim DropTables As List(Of String)

            ' Recupera l'inventario
            Dim Inventario As Inventario = RecuperaInventario(DBdata, DBdataTran, CStr(ChiaveInventario))
            ' The key is passed as a string. A nonpositive Chiave on the returned object means no
            ' inventory was found.
            If Inventario.Chiave <= 0 Then Throw New Exception("er_RecuperaInventario_" & ChiaveInventario)

            ' An inventory whose calculation is still running cannot be deleted.
            If Inventario.StatoInventario = StatoInventario.CalcoloInCorso Then Throw New Exception("er_StatoInventario_CalcoloInCorso_" & Inventario.Chiave)

            ' Counts confirmed rows (STATO 'C') in both sublist tables for this company or with a
            ' blank company. Because UNION removes duplicate rows, equal counts such as 3 and 3
            ' add up to 3 rather than 6. Only zero versus nonzero matters here, so the check still
            ' holds, and 0 and 0 yield 0.
            querystring = "SELECT SUM(CONF) FROM ("
            querystring &= " SELECT COUNT(*) AS CONF FROM dt_invent_scon "
            querystring &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND STATO = 'C'"
            querystring &= " AND CHIAVEINVENTARIO = " & Inventario.Chiave
            querystring &= " UNION "
            querystring &= " SELECT COUNT(*) AS CONF FROM dt_invent_scubi "
            querystring &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND STATO = 'C'"
            querystring &= " AND CHIAVEINVENTARIO = " & Inventario.Chiave
            querystring &= ") AS t"
            DBdataComm = New OdbcCommand(querystring, DBdata, DBdataTran)
            ' Any confirmed row blocks deletion. With the union there is always at least one row,
            ' so SUM returns a number.
            If DBdataComm.ExecuteScalar > 0 Then Throw New Exception("er_movimenti_confermati_" & Inventario.Chiave)

            '-----------------------------------------------------------
            ' Rimuove st_sitgiadt dovuta a inventari
            '-----------------------------------------------------------

            ' Recupera ElaborazioneSituazioneGiacenzeInData
            Dim ElaborazioneSituazioneGiacenzeInData As ElaborazioneSituazioneGiacenzeInData = RecuperaElaborazioneSituazioneGiacenzeDaInventario(DBdata, DBdataTran, Inventario.Chiave)
            ' The processing record created by InserisciInventario must still exist, otherwise the
            ' delete stops.
            If ElaborazioneSituazioneGiacenzeInData.Chiave <= 0 Then Throw New Exception("er_RecuperaElaborazioneSituazioneGiacenzeDaInventario_" & Inventario.Chiave)

            ' Removes that processing record's rows. An empty second argument is passed through
            ' unchanged.
            If Not EliminaRigheElaborazioneSituazioneGiacenzeInDataDaChiaveElaborazione(DBdata, DBdataTran, ElaborazioneSituazioneGiacenzeInData.Chiave, "") Then Throw New Exception("er_EliminaRigheElaborazioneSituazioneGiacenzeInDataDaChiaveElaborazione_" & ElaborazioneSituazioneGiacenzeInData.Chiave & "_" & ChiaveInventario)

            '-----------------------------------------------------------

            ' Rimuove le tabelle esistenti
            DropTables = Utility.GetTableList(DBdata, DBdataTran, "tm_invent_rows_" & Inventario.Chiave, False)
            ' Drops the temporary tables the same way ChiudiInventario does, checking after each
            ' drop that the table is gone.
            If DropTables Is Nothing Then Throw New Exception("er_GetTableList tm_invent_rows_" & Inventario.Chiave)
            For Each DropTable As String In DropTables
                querystring = "DROP TABLE " & DropTable
                DBdataComm = New OdbcCommand(querystring, DBdata, DBdataTran)
                DBdataComm.ExecuteNonQuery()
                If Utility.DoesTableExists(DBdata, DBdataTran, DropTable, False) Then Throw New Exception("er_drop_table " & DropTable)
            Next

            ' Rimuove le tabelle all esistenti
            DropTables = Utility.GetTableList(DBdata, DBdataTran, "tm_invent_rows_all_" & Inventario.Chiave, False)
            ' The same drop-and-verify pass runs for the _all_ tables.
            If DropTables Is Nothing Then Throw New Exception("er_GetTableList tm_invent_rows_all_" & Inventario.Chiave)
            For Each DropTable As String In DropTables
                querystring = "DROP TABLE " & DropTable
                DBdataComm = New OdbcCommand(querystring, DBdata, DBdataTran)
                DBdataComm.ExecuteNonQuery()
                If Utility.DoesTableExists(DBdata, DBdataTran, DropTable, False) Then Throw New Exception("er_drop_table " & DropTable)
            Next

            ' Rimuove le righe di dt_invent_rows_all
            Dim TableList As List(Of String) = New List(Of String) From {
                    "dt_invent_rows_all"
            }

            ' Cancella le righe collegate alle righe dell'inventario
            For Each FileTable In TableList
                ' Matches rows through a subquery on dt_invent_rows, so it must run before
                ' dt_invent_rows is deleted below. Otherwise, the subquery would find nothing and
                ' these rows would remain.
                querystring = "DELETE FROM " & FileTable & " WHERE CHIAVERIGAINVENTARIO IN (SELECT CHIAVE FROM dt_invent_rows WHERE CHIAVEINVENTARIO = " & Inventario.Chiave & ")"
                DBdataComm = New Odbc.OdbcCommand(querystring, DBdata, DBdataTran)
                Dim ret As Integer = DBdataComm.ExecuteNonQuery()
                ' Zero deleted rows is acceptable, and only a negative count is treated as
                ' failure.
                If ret < 0 Then Throw New Exception("er_InserisciInventario")
            Next

            ' Cancella le scomposte e le scorte ubicazione
            ' Cancella lo stesso le righe
            TableList = New List(Of String) From {
                    "dt_invent_scon",
                    "dt_invent_scubi",
                    "dt_invent_rows_note",
                    "dt_invent_rows",
                    "st_sitgiadt"
            }
            ' Deletes by CHIAVEINVENTARIO with sublists and notes before dt_invent_rows, and with
            ' st_sitgiadt included. Tables with no matching rows simply return 0.
            For Each FileTable In TableList
                querystring = "DELETE FROM " & FileTable & " WHERE CHIAVEINVENTARIO = " & Inventario.Chiave
                DBdataComm = New Odbc.OdbcCommand(querystring, DBdata, DBdataTran)
                Dim ret As Integer = DBdataComm.ExecuteNonQuery()
                If ret < 0 Then Throw New Exception("er_InserisciInventario")
            Next

            ' Elimina la testata
            querystring = "DELETE FROM dt_invent WHERE CHIAVE=" & Inventario.Chiave
            ' The header goes last and must remove exactly one row, so a header that vanished in
            ' the meantime fails the whole delete.
            DBdataComm = New Odbc.OdbcCommand(querystring, DBdata, DBdataTran)
            Dim ret1 As Integer = DBdataComm.ExecuteNonQuery()
            If ret1 <> 1 Then Throw New Exception("er_InserisciInventario")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
End Namespace
