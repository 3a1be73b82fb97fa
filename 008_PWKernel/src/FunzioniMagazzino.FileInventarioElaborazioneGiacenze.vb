' Part of the warehouse module that handles inventory data over ODBC: it writes and updates
' per-location stock-check rows in dt_invent_scubi, and reads file-transfer configurations from
' pw_invent_confftp and stock-on-date processing records from st_sitgiadt. Each read comes as a
' chain of overloads. The parameterless form opens its own connection from Login.DBAziendaString,
' the connection form passes Nothing as the transaction, and the full form builds the command,
' fills a DataTable and hands each row to a private Riempi… mapper. Every method catches its own
' exceptions, logs them with Utility.LogRecord under Login.Utente, and returns a sentinel (-1,
' False or Nothing) instead of rethrowing, so callers must test the result.
Imports System.IO
Imports Ionic.Zip
Imports TelnoVan
Imports PWKernel.FunzioniRicorrenze

Partial Public Class FunzioniMagazzino

#Region "Inventario SitContUbi"
    ''' <summary>
    ''' Inserts one stock-check row and returns its new CHIAVE. It returns -1 if anything fails, and
    ''' 0 if the follow-up key lookup finds nothing. It must run inside the caller's transaction, so
    ''' that the key lookup afterwards sees the row just written.
    ''' </summary>
    Public Function InserisciRigaInventario_SitContUbi(ByRef DBdata As Odbc.OdbcConnection,
                                             ByRef DBdataTran As Odbc.OdbcTransaction,
                                             ByVal ChiaveInventario As Integer,
                                             ByVal CodiceProdotto As String,
                                             ByVal CodiceMagazzino As String,
                                             ByVal Ubicazione As String,
                                             ByVal ChiaveLotto As Integer,
                                             ByVal ChiaveTestataLotto As Integer,
                                             ByVal LottoFittizio As Boolean,
                                             ByVal TipoLotto As String,
                                             ByVal CodiceLottoInterno As String,
                                             ByVal CodiceLottoEsterno As String,
                                             ByVal DataLotto As Integer,
                                             ByVal DataScadenzaLotto As Integer,
                                             ByVal Fornitore As String,
                                             ByVal Quantita As Decimal,
                                             ByVal QuantitaReale As Decimal,
                                             ByVal ChiaveRigheInventario As String) As Integer

        Try
            Dim Sql As String = "INSERT INTO dt_invent_scubi (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEINVENTARIO,CODICEPRODOTTO,CODICEMAGAZZINO,CHIAVELOTTO,CHIAVETESTATALOTTO,FITTIZIO,TIPOLOTTO,CODICELOTTOINTERNO,CODICELOTTOESTERNO,DATALOTTO,DATASCADENZALOTTO,FORNITORE,QUANTITA,QUANTITAREALE,DIFFERENZA,CHIAVIRIGAINVENTARIO,UBICAZIONE)"
            ' INUSE is fixed at 0, USERINUSE takes the session id and PRGINUSE is left empty.
            Sql += " VALUES(0,?,'',"
            Sql += "CURRENT_TIMESTAMP,?,?,"
            ' DITTA is bound from Login.Azienda and STATO is written empty, which is how the other
            ' queries here recognise an active row.
            Sql += "?,'',"
            ' The next key is computed inside the INSERT. For example, a current maximum of 41
            ' gives 42. On an empty table MAX is NULL, NULL+1 stays NULL, and COALESCE turns it
            ' into 1.
            Sql += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_invent_scubi AS NEWK),"
            Sql += "?,"
            Sql += "?,"
            Sql += "?,"
            Sql += "?,"
            Sql += "?,"
            Sql += "?,"
            Sql += "?,"
            Sql += "?,"
            Sql += "?,"
            Sql += "?,"
            Sql += "?,"
            Sql += "?,"
            ' Quantities are embedded as literals rounded to 6 decimals. The comma is replaced
            ' because a culture with a comma decimal separator would print 12.3456789 as
            ' "12,345679", which would split the SQL value list. After the replace it becomes
            ' 12.345679.
            Sql += Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            Sql += Math.Round(QuantitaReale, 6).ToString.Replace(",", ".") & ","
            ' DIFFERENZA is real minus expected. For example, Quantita 10 and QuantitaReale 8.5
            ' store -1.5. A negative value therefore means less stock was counted than expected.
            Sql += Math.Round(QuantitaReale - Quantita, 6).ToString.Replace(",", ".") & ","
            Sql += "?,"
            Sql += "?)"
            Dim CmdInsert As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            ' ODBC placeholders are positional, so these AddWithValue calls must stay in exactly
            ' the order of the ? marks above; the parameter names are only labels. The Login
            ' values are concatenated with "" so that Nothing is sent as an empty string.
            CmdInsert.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
            CmdInsert.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            CmdInsert.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            CmdInsert.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            CmdInsert.Parameters.AddWithValue("CHIAVEINVENTARIO", ChiaveInventario.ToString)
            CmdInsert.Parameters.AddWithValue("CODICEPRODOTTO", If(CodiceProdotto, ""))
            CmdInsert.Parameters.AddWithValue("CODICEMAGAZZINO", If(CodiceMagazzino, ""))
            CmdInsert.Parameters.AddWithValue("CHIAVELOTTO", ChiaveLotto.ToString)
            CmdInsert.Parameters.AddWithValue("CHIAVETESTATALOTTO", ChiaveTestataLotto.ToString)
            ' The lot flag is stored as the text "true" or "false".
            CmdInsert.Parameters.AddWithValue("FITTIZIO", LottoFittizio.ToString.ToLower)
            CmdInsert.Parameters.AddWithValue("TIPOLOTTO", If(TipoLotto, ""))
            CmdInsert.Parameters.AddWithValue("CODICELOTTOINTERNO", If(CodiceLottoInterno, ""))
            CmdInsert.Parameters.AddWithValue("CODICELOTTOESTERNO", If(CodiceLottoEsterno, ""))
            CmdInsert.Parameters.AddWithValue("DATALOTTO", DataLotto.ToString)
            CmdInsert.Parameters.AddWithValue("DATASCADENZALOTTO", DataScadenzaLotto.ToString)
            CmdInsert.Parameters.AddWithValue("FORNITORE", If(Fornitore, ""))
            CmdInsert.Parameters.AddWithValue("CHIAVIRIGAINVENTARIO", If(ChiaveRigheInventario, ""))
            CmdInsert.Parameters.AddWithValue("UBICAZIONE", If(Ubicazione, ""))
            ' Exactly one affected row counts as success. Any other count throws, and the catch
            ' below turns it into -1, with the product code in the logged message.
            If CmdInsert.ExecuteNonQuery() <> 1 Then Throw New Exception("er_insert_dt_invent_scubi_" & CodiceProdotto)

            'Calcolo la chiave riga appena inserita
            Dim ChiaveRiga As Integer = Nothing
            ' The new key is recovered as the highest CHIAVE written under this session id. It
            ' reads inside the same transaction, so it includes the uncommitted row just inserted.
            Sql = "SELECT MAX(CHIAVE) FROM dt_invent_scubi WHERE USERINUSE=?"
            Dim cmd As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
            ' Appending "" turns a null scalar result into an empty string, so the parse below is
            ' skipped rather than failing.
            Dim Chiave As String = cmd.ExecuteScalar & ""
            If Chiave <> "" Then
                ChiaveRiga = Integer.Parse(Chiave)
            End If
            Return ChiaveRiga

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function


    ''' <summary>
    ''' Records a new counted quantity for an existing row and recalculates its difference. It
    ''' returns True only when exactly one row was updated; a missing row or any error is logged and
    ''' gives False.
    ''' </summary>
    Public Function ModificaRigaInventario_SitContUbi(ByRef DBdata As Odbc.OdbcConnection,
                                                      ByRef DBdataTran As Odbc.OdbcTransaction,
                                                      ByVal Chiave As Integer,
                                                      ByVal ChiaviRigheInventario As String,
                                                      ByVal QuantitaReale As Decimal) As Boolean

        Try

            ' The original row is reloaded so that DIFFERENZA is computed against the expected
            ' quantity stored in the database, not against a value supplied by the caller.
            Dim RigaOriginale As FunzioniMagazzino.RigaInventario_SitContUbi = RecuperaRigaInventario_SitContUbi(DBdata, DBdataTran, Chiave)
            ' A non-positive Chiave on the reloaded row is treated as "row not found" and aborts
            ' before any update.
            If RigaOriginale.Chiave <= 0 Then Throw New Exception("er_rigaOri_" & Chiave)

            Dim Sql As String = "UPDATE dt_invent_scubi set QUANTITAREALE=" & Math.Round(QuantitaReale, 6).ToString.Replace(",", ".")
            ' For example, a stored Quantita of 10 and a new QuantitaReale of 12 give DIFFERENZA
            ' 2. The same rounding and comma-to-dot conversion is used as on insert.
            Sql += ",DIFFERENZA=" & Math.Round(QuantitaReale - RigaOriginale.Quantita, 6).ToString.Replace(",", ".")
            Sql += ",CHIAVIRIGAINVENTARIO=?"
            Sql += " WHERE CHIAVE=" & Chiave
            Dim cmd As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("CHIAVIRIGAINVENTARIO", If(ChiaviRigheInventario, ""))
            Dim Ritorno As Integer = cmd.ExecuteNonQuery

            ' An update touching zero or several rows is treated as a failure and reported through
            ' the False return.
            If Ritorno <> 1 Then
                Throw New Exception("er_ModificaRigaInventario_SitContUbi_" & Chiave)
            End If
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region "Inventario ConfigurazioneFileInventario"

    ''' <summary>
    ''' Copies the row the enumerator is currently positioned on into a configuration structure, so
    ''' the caller must already have called MoveNext. UTENTE and PASSWORD are stored encoded and are
    ''' decoded here through Utility.DecryptData. If any field can't be converted, the error is
    ''' logged and Nothing is returned.
    ''' </summary>
    Private Function RiempiStrutturaCongifurazioneFileInventario(ByVal RigheDati As IEnumerator) As FunzioniMagazzino.ConfigurazioneFileInventario

        Try
            Dim Codice As New FunzioniMagazzino.ConfigurazioneFileInventario
            Codice.Chiave = RigheDati.Current("CHIAVE")
            Codice.TipoFTP = RigheDati.Current("TIPOFTP")
            Codice.Host = RigheDati.Current("HOST")
            Codice.Porta = RigheDati.Current("PORTA")
            Codice.Path = RigheDati.Current("PATH")
            Codice.PathArchivio = RigheDati.Current("PATHARCHIVIO")
            Codice.Utente = Utility.DecryptData(RigheDati.Current("UTENTE"))
            Codice.Password = Utility.DecryptData(RigheDati.Current("PASSWORD"))
            Codice.TipoFile = RigheDati.Current("TIPOFILE")
            Codice.RegexCodMagazzino = RigheDati.Current("REGEXCODMAGAZZINO")
            Codice.RegexNomeFile = RigheDati.Current("REGEXNOMEFILE")

            Return Codice

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Opens a dedicated connection to the company database for a single lookup and closes it after
    ''' the delegated call returns.
    ''' </summary>
    Public Function RecuperaCongifurazioneFileInventario(ByVal Chiave As String) As FunzioniMagazzino.ConfigurazioneFileInventario

        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim BCodice As FunzioniMagazzino.ConfigurazioneFileInventario = RecuperaCongifurazioneFileInventario(DBdata, Chiave)
            DBdata.Close()
            Return BCodice

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Passes Nothing as the transaction, so the full overload binds the command to the connection
    ''' only.
    ''' </summary>
    Public Function RecuperaCongifurazioneFileInventario(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As String) As FunzioniMagazzino.ConfigurazioneFileInventario

        Try

            Return RecuperaCongifurazioneFileInventario(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns the active configuration with the given key, restricted to rows shared by all
    ''' companies or owned by Login.Azienda. If no row matches, the result is an empty new structure
    ''' rather than Nothing, so callers should check its fields.
    ''' </summary>
    Public Function RecuperaCongifurazioneFileInventario(ByRef DBdata As Odbc.OdbcConnection,
                                              ByRef DBdataTran As Odbc.OdbcTransaction,
                                              ByVal Chiave As String) As FunzioniMagazzino.ConfigurazioneFileInventario

        Try

            Dim Codice As New FunzioniMagazzino.ConfigurazioneFileInventario
            ' Rows whose STATO is NULL or empty count as active. Rows whose DITTA is NULL or empty
            ' are visible to every company.
            Dim Sql As String = "SELECT * FROM pw_invent_confftp WHERE (STATO IS NULL OR STATO='')" &
                                " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVE=?"
            Dim cmd As Odbc.OdbcCommand = Nothing
            ' The command is enlisted in the transaction only when one was supplied; otherwise it
            ' runs directly on the connection.
            If DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(Sql, DBdata)
            Else
                cmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            cmd.Parameters.AddWithValue("CHIAVE", If(Chiave, ""))
            Dim da As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable()
            da.Fill(dt)
            Dim righe As IEnumerator = dt.Rows.GetEnumerator
            ' If several rows matched, each one overwrites the previous, so the last row read is
            ' the one returned.
            While righe.MoveNext
                Codice = RiempiStrutturaCongifurazioneFileInventario(righe)
            End While
            Return Codice

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Loads all visible configurations on a connection opened and closed just for this call.
    ''' </summary>
    Public Function RecuperaRecuperaCongifurazioniFileInventario() As List(Of FunzioniMagazzino.ConfigurazioneFileInventario)

        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim BCodice As List(Of FunzioniMagazzino.ConfigurazioneFileInventario) = RecuperaRecuperaCongifurazioniFileInventario(DBdata)
            DBdata.Close()
            Return BCodice

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Passes Nothing as the transaction to the full overload.
    ''' </summary>
    Public Function RecuperaRecuperaCongifurazioniFileInventario(ByRef DBdata As Odbc.OdbcConnection) As List(Of FunzioniMagazzino.ConfigurazioneFileInventario)

        Try

            Return RecuperaRecuperaCongifurazioniFileInventario(DBdata, Nothing)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Builds the list of every active configuration visible to the current company. An empty table
    ''' gives an empty list, and an exception gives Nothing.
    ''' </summary>
    Public Function RecuperaRecuperaCongifurazioniFileInventario(ByRef DBdata As Odbc.OdbcConnection,
                                              ByRef DBdataTran As Odbc.OdbcTransaction) As List(Of FunzioniMagazzino.ConfigurazioneFileInventario)

        Try
            Dim ListaCategorie As New List(Of FunzioniMagazzino.ConfigurazioneFileInventario)
            Dim Sql As String = "SELECT * FROM pw_invent_confftp WHERE (STATO IS NULL OR STATO='')" & " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            ' Descending key order puts the most recently created configuration first in the list.
            Sql += " ORDER BY CHIAVE DESC"
            Dim cmd As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(Sql, DBdata)
            Else
                cmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim da As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable()
            da.Fill(dt)
            Dim righe As IEnumerator = dt.Rows.GetEnumerator
            While righe.MoveNext
                ' A row that fails to map makes the mapper return Nothing, and that Nothing is
                ' added to the list as an entry.
                ListaCategorie.Add(RiempiStrutturaCongifurazioneFileInventario(righe))
            End While
            Return ListaCategorie

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
#End Region

#Region "Inventario ElaborazioneSituazioneGiacenzeInData"

    ''' <summary>
    ''' Maps the current st_sitgiadt row into a processing structure. The caller must already have
    ''' positioned the enumerator with MoveNext, and any conversion failure is logged and gives
    ''' Nothing.
    ''' </summary>
    Private Function RiempiStrutturaElaborazioneSituazioneGiacenzeInData(ByVal RigheDati As IEnumerator) As FunzioniMagazzino.ElaborazioneSituazioneGiacenzeInData

        Try
            Dim Elaborazione As New FunzioniMagazzino.ElaborazioneSituazioneGiacenzeInData
            Elaborazione.Chiave = RigheDati.Current("CHIAVE")
            Elaborazione.DataGiacenze = RigheDati.Current("DATAGIACENZE")
            Elaborazione.FiltraMagazzino = RigheDati.Current("FILTRAMAGAZZINO")
            Elaborazione.FiltraProdotto = RigheDati.Current("FILTRAPRODOTTO")
            Elaborazione.DataElaborazione = RigheDati.Current("DATAELABORAZIONE")
            Elaborazione.UtenteElaborazione = RigheDati.Current("UTENTEELABORAZIONE")
            Select Case RigheDati.Current("STATOELABORAZIONE")
                Case "N"
                    Elaborazione.StatoElaborazione = FunzioniMagazzino.StatoElaborazioneGiacenzeInData.NonElaborato
                Case "I"
                    Elaborazione.StatoElaborazione = FunzioniMagazzino.StatoElaborazioneGiacenzeInData.CalcoloInCorso
                Case "E"
                    Elaborazione.StatoElaborazione = FunzioniMagazzino.StatoElaborazioneGiacenzeInData.Elaborato
            End Select
            Elaborazione.ChiaveInventario = RigheDati.Current("CHIAVEINVENTARIO")
            Return Elaborazione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Finds a processing record by its own key, using a short-lived connection that is opened and
    ''' closed here.
    ''' </summary>
    Public Function RecuperaElaborazioneSituazioneGiacenzeInData(ByVal Chiave As Integer) As FunzioniMagazzino.ElaborazioneSituazioneGiacenzeInData

        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim BElaborazione As FunzioniMagazzino.ElaborazioneSituazioneGiacenzeInData = RecuperaElaborazioneSituazioneGiacenzeInData(DBdata, Chiave)
            DBdata.Close()
            Return BElaborazione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Delegates with no transaction.
    ''' </summary>
    Public Function RecuperaElaborazioneSituazioneGiacenzeInData(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As FunzioniMagazzino.ElaborazioneSituazioneGiacenzeInData

        Try

            Return RecuperaElaborazioneSituazioneGiacenzeInData(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Because Chiave is an Integer, concatenating it into the WHERE clause can only produce
    ''' digits. When no row matches, an empty new structure is returned.
    ''' </summary>
    Public Function RecuperaElaborazioneSituazioneGiacenzeInData(ByRef DBdata As Odbc.OdbcConnection,
                                              ByRef DBdataTran As Odbc.OdbcTransaction,
                                              ByVal Chiave As Integer) As FunzioniMagazzino.ElaborazioneSituazioneGiacenzeInData

        Try

            Dim Elaborazione As New FunzioniMagazzino.ElaborazioneSituazioneGiacenzeInData
            Dim Sql As String = "SELECT * FROM st_sitgiadt WHERE CHIAVE=" & Chiave
            Dim cmd As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(Sql, DBdata)
            Else
                cmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Dim da As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable()
            da.Fill(dt)
            Dim righe As IEnumerator = dt.Rows.GetEnumerator
            ' If more than one row is read, the last row read wins.
            While righe.MoveNext
                Elaborazione = RiempiStrutturaElaborazioneSituazioneGiacenzeInData(righe)
            End While
            Return Elaborazione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Finds the processing record linked to an inventory through CHIAVEINVENTARIO, rather than by
    ''' its own key, using a dedicated connection.
    ''' </summary>
    Public Function RecuperaElaborazioneSituazioneGiacenzeDaInventario(ByVal Chiave As Integer) As FunzioniMagazzino.ElaborazioneSituazioneGiacenzeInData

        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim BElaborazione As FunzioniMagazzino.ElaborazioneSituazioneGiacenzeInData = RecuperaElaborazioneSituazioneGiacenzeDaInventario(DBdata, Chiave)
            DBdata.Close()
            Return BElaborazione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Delegates with no transaction.
    ''' </summary>
    Public Function RecuperaElaborazioneSituazioneGiacenzeDaInventario(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As FunzioniMagazzino.ElaborazioneSituazioneGiacenzeInData

        Try

            Return RecuperaElaborazioneSituazioneGiacenzeDaInventario(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Same read pattern as the lookup by key, but filtered on CHIAVEINVENTARIO. When several
    ''' processings point at one inventory, the last row read is returned; when none do, an empty
    ''' structure is returned.
    ''' </summary>
    Public Function RecuperaElaborazioneSituazioneGiacenzeDaInventario(ByRef DBdata As Odbc.OdbcConnection,
                                              ByRef DBdataTran As Odbc.OdbcTransaction,
                                              ByVal Chiave As Integer) As FunzioniMagazzino.ElaborazioneSituazioneGiacenzeInData

        Try

            Dim Elaborazione As New FunzioniMagazzino.ElaborazioneSituazioneGiacenzeInData
            Dim Sql As String = "SELECT * FROM st_sitgiadt WHERE CHIAVEINVENTARIO=" & Chiave
            Dim cmd As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(Sql, DBdata)
            Else
                cmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Dim da As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable()
            da.Fill(dt)
            Dim righe As IEnumerator = dt.Rows.GetEnumerator
            While righe.MoveNext
                Elaborazione = RiempiStrutturaElaborazioneSituazioneGiacenzeInData(righe)
            End While
            Return Elaborazione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Looks up a processing record by user code on its own connection, closing it after the
    ''' delegated call.
    ''' </summary>
    Public Function RecuperaElaborazioneSituazioneGiacenzeInDataDaUtente(ByVal CodiceUtente As String) As FunzioniMagazzino.ElaborazioneSituazioneGiacenzeInData

        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim BElaborazione As FunzioniMagazzino.ElaborazioneSituazioneGiacenzeInData = RecuperaElaborazioneSituazioneGiacenzeInDataDaUtente(DBdata, CodiceUtente)
            DBdata.Close()
            Return BElaborazione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Passes Nothing as the transaction, so the lookup runs outside any transaction.
    ''' </summary>
    Public Function RecuperaElaborazioneSituazioneGiacenzeInDataDaUtente(ByRef DBdata As Odbc.OdbcConnection, ByVal CodiceUtente As String) As FunzioniMagazzino.ElaborazioneSituazioneGiacenzeInData

        Try

            Return RecuperaElaborazioneSituazioneGiacenzeInDataDaUtente(DBdata, Nothing, CodiceUtente)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region

End Class
