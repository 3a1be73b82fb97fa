' Reads and deletes ADR rows for a key in dt_allven_head_adr, and reads, inserts, updates and
' deletes rows of the dt_allven_queue send queue. Most operations have an overload that opens its
' own connection from Login.DBAziendaString (plus a transaction for writes) and delegates to an
' overload taking a connection and transaction, which holds the SQL. Errors are logged with
' Utility.LogRecord and turned into sentinel returns (False, -1, Nothing or stResult.Errore)
' instead of propagating. Reads usually keep rows whose DITTA is null, empty or equal to
' Login.Azienda. Private Riempi helpers map the enumerator's current row into structures.
Imports System.Data.Odbc

Partial Public Class FunzioniAllestimentiVendita

#Region " Fuzione cancellazione righe ADR su dt_allven_head_adr attraverso la data chiave: Se Ok=True altrimenti False "
    ''' <summary>
    ''' Deletes every dt_allven_head_adr row with KALL equal to KAll inside the caller's
    ''' transaction; it neither commits nor rolls back, so the caller owns the transaction outcome.
    ''' </summary>
    Public Function EliminaRigheAdr(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KAll As Integer) As Boolean
        Try
            Dim ListaParam As New Specialized.StringCollection()
            ListaParam.Add("KALL=" & KAll)

            ' Only a negative count is treated as failure, so deleting zero rows still returns
            ' True.
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_allven_head_adr", ListaParam, True) < 0 Then
                Throw New Exception("er_EliminaRigheAdr_" & KAll)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region
#Region " Procedura di controllo per verificare presenza di righe ADR associati al documento: restituisce il numero di righe "
    ''' <summary>
    ''' Opens a private connection and runs the count without a transaction. Because -1 is the error
    ''' result, callers must tell it apart from a real count of 0.
    ''' </summary>
    Public Function ControllaPresenzaAdr(KAll As Integer) As Integer
        Dim cn As New Odbc.OdbcConnection

        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()

            Dim ReturnValue As Integer = ControllaPresenzaAdr(cn, Nothing, KAll)

            cn.Close()

            Return ReturnValue
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' Closes the connection when an exception skipped the Close inside Try; on the normal
            ' path the connection is already closed and this does nothing.
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Passes Nothing as transaction, so the command is built without one.
    ''' </summary>
    Public Function ControllaPresenzaAdr(ByRef DBData As Odbc.OdbcConnection, KAll As Integer) As Integer
        Try
            Return ControllaPresenzaAdr(DBData, Nothing, KAll)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Counts only rows with UTILIZZOADR = 1 for the key, whereas RecuperaListaAdr returns rows of
    ''' every UTILIZZOADR value.
    ''' </summary>
    Public Function ControllaPresenzaAdr(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As OdbcTransaction, KAll As Integer) As Integer
        Try
            Dim sSQL As String
            Dim Comando As OdbcCommand

            ' DITTA is bound through the positional ? placeholder, while KAll is an Integer
            ' concatenated directly. Rows with null or empty DITTA are visible whatever the
            ' current company is.
            sSQL = "SELECT COUNT(*) FROM dt_allven_head_adr WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND KALL = " & KAll
            sSQL += " AND UTILIZZOADR=" & 1
            Comando = Nothing
            ' The command is enlisted in the transaction only when one is given.
            If DBDataTran Is Nothing Then
                Comando = New OdbcCommand(sSQL, DBData)
            Else
                Comando = New OdbcCommand(sSQL, DBData, DBDataTran)
            End If
            ' A null Login.Azienda becomes the empty string; DITTA = ? then repeats DITTA = '', so
            ' only rows with null or empty DITTA are counted.
            Comando.Parameters.AddWithValue("@DITTA", If(Login.Azienda, String.Empty))

            ' The scalar is converted to Integer implicitly. Errors here are logged and give -1,
            ' as in the other overloads.
            Return Comando.ExecuteScalar
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
#End Region
#Region " Procedura di ricerca dello presenza delle ADR. Se Ok restituisce tutte le righe ADR altrimenti Null "
    ''' <summary>
    ''' Returns Nothing on any error; an empty dictionary means no ADR rows were found.
    ''' </summary>
    Public Function RecuperaListaAdr(KAll As Integer) As Dictionary(Of FunzioniProdotti.UtilizzareAdr, ArrayList)
        Dim cn As New Odbc.OdbcConnection

        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()

            Dim ReturnValue As Dictionary(Of FunzioniProdotti.UtilizzareAdr, ArrayList) = RecuperaListaAdr(cn, Nothing, KAll)

            cn.Close()

            Return ReturnValue
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try
    End Function
    Public Function RecuperaListaAdr(ByRef DBData As Odbc.OdbcConnection, KAll As Integer) As Dictionary(Of FunzioniProdotti.UtilizzareAdr, ArrayList)
        Try
            Return RecuperaListaAdr(DBData, Nothing, KAll)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Groups every ADR row of the key by its UTILIZZOADR value. For example, rows with UTILIZZOADR
    ''' 1, 1 and 0 give key 1 with a list of two entries and key 0 with one. No matching rows give
    ''' an empty dictionary, not Nothing.
    ''' </summary>
    Public Function RecuperaListaAdr(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As OdbcTransaction, KAll As Integer) As Dictionary(Of FunzioniProdotti.UtilizzareAdr, ArrayList)
        Try
            Dim sSQL As String
            Dim Comando As OdbcCommand
            Dim Adapter As OdbcDataAdapter
            Dim RigheDati As IEnumerator
            Dim Righe As DataTable

            sSQL = "SELECT * FROM dt_allven_head_adr WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND KALL = " & KAll
            Comando = Nothing
            If DBDataTran Is Nothing Then
                Comando = New OdbcCommand(sSQL, DBData)
            Else
                Comando = New OdbcCommand(sSQL, DBData, DBDataTran)
            End If
            ' Same company binding as in ControllaPresenzaAdr: the value fills the single ?
            ' placeholder in the WHERE clause.
            Comando.Parameters.AddWithValue("@DITTA", If(Login.Azienda, String.Empty))
            Adapter = New OdbcDataAdapter(Comando)
            Righe = New DataTable
            Adapter.Fill(Righe)
            RigheDati = Righe.Rows.GetEnumerator()

            Dim ListaRitorno As New Dictionary(Of FunzioniProdotti.UtilizzareAdr, ArrayList)
            Do While RigheDati.MoveNext()
                ' Current is an Object, so Item is late bound and the column value is converted
                ' implicitly to the UtilizzareAdr key. A value that cannot convert makes the whole
                ' call log and return Nothing.
                If Not ListaRitorno.ContainsKey(RigheDati.Current.Item("UTILIZZOADR")) Then
                    ListaRitorno.Add(RigheDati.Current.Item("UTILIZZOADR"), New ArrayList())
                End If
                ' Each list entry is whatever RiempiStrutturaRigaAdr builds from the enumerator's
                ' current row.
                ListaRitorno(RigheDati.Current.Item("UTILIZZOADR")).Add(RiempiStrutturaRigaAdr(RigheDati))
            Loop
            Return ListaRitorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region
#Region " Procedura di ricerca dei dati in testata all vendita dalla coda per invii"
    ''' <summary>
    ''' Fields follow the dt_allven_queue columns. DataIns is an integer date in yyyyMMdd form as
    ''' written by InserisciAllVenInCoda; DataPresa is 0 at insert.
    ''' </summary>
    Public Structure AllVenInCoda
        Dim ChiaveAll As Integer
        Dim NumInvii As Integer
        Dim DataIns As Integer
        Dim DataPresa As Integer
        Dim Inviato As Boolean
    End Structure
    ''' <summary>
    ''' Converts the current row's columns implicitly. On any failure, such as a DBNull column, it
    ''' logs and returns Nothing, which for a Structure is the default value with zeros and Inviato
    ''' False.
    ''' </summary>
    Private Function RiempiStrutturaAllVenInCoda(ByVal RigheDati As IEnumerator) As AllVenInCoda
        Try

            Dim DatiRitorno As AllVenInCoda

            DatiRitorno.ChiaveAll = RigheDati.Current.Item("CHIAVE")
            DatiRitorno.NumInvii = RigheDati.Current.Item("NUMINVII")
            DatiRitorno.DataIns = RigheDati.Current.Item("DATAINS")
            DatiRitorno.DataPresa = RigheDati.Current.Item("DATAPRESA")
            DatiRitorno.Inviato = RigheDati.Current.Item("INVIATO")

            Return DatiRitorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' There is no explicit Close before the Return; the Finally block closes the connection on
    ''' every path.
    ''' </summary>
    Public Function RecuperaAllVenCoda(KAllestimento As Integer) As AllVenInCoda
        Dim cn As New Odbc.OdbcConnection

        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()

            Return RecuperaAllVenCoda(cn, Nothing, KAllestimento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try
    End Function
    Public Function RecuperaAllVenCoda(ByRef DBData As Odbc.OdbcConnection, KAllestimento As Integer) As AllVenInCoda
        Try
            Return RecuperaAllVenCoda(DBData, Nothing, KAllestimento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads the queue row of the key whose STATO is null or empty. If several rows match, each
    ''' pass overwrites DatiRitorno, so the last row wins. If none match, the default all-zero
    ''' structure is returned, the same value as on error.
    ''' </summary>
    Public Function RecuperaAllVenCoda(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As OdbcTransaction, KAllestimento As Integer) As AllVenInCoda
        Try
            Dim sSQL As String
            ' The company name is inlined with each single quote doubled so it stays inside the
            ' SQL string literal; the key is an Integer and is appended unquoted.
            sSQL = "SELECT * FROM dt_allven_queue WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Replace(Login.Azienda, "'", "''") & "') AND (STATO IS NULL OR STATO = '') AND CHIAVE=" & KAllestimento
            ' A Nothing enumerator from Utility.GetIEnumerator is turned into an exception so it
            ' is logged with the SQL text.
            Dim RigheDati As IEnumerator = Utility.GetIEnumerator(DBData, DBDataTran, sSQL, New TimeSpan())
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & sSQL)

            ' Starts from the default value, which is returned unchanged when no row matches.
            Dim DatiRitorno As New AllVenInCoda
            Do While RigheDati.MoveNext()
                DatiRitorno = RiempiStrutturaAllVenInCoda(RigheDati)
            Loop

            Return DatiRitorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region
#Region " Procedura di ricerca di all 'ven 'non ancora inviati e non ancora in lavorazione: ritorna Hashtable (chiave è la chiave di dt_allven_queue, valore AllVenInCoda) oppure Nothing"
    ''' <summary>
    ''' Throws on a Nothing result only so that the failure is logged here as well; it still returns
    ''' Nothing to the caller.
    ''' </summary>
    Public Function RecuperaListaAllVenInCodaNonInviati() As Hashtable
        Dim cn As New OdbcConnection

        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()

            Dim DatiRitorno As Hashtable = RecuperaListaAllVenInCodaNonInviati(cn, Nothing)

            If DatiRitorno Is Nothing Then Throw New Exception("er_RecuperaListaAllVenInCodaNonInviati")

            cn.Close()

            Return DatiRitorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try
    End Function
    Public Function RecuperaListaAllVenInCodaNonInviati(ByRef DBData As OdbcConnection) As Hashtable
        Try
            Return RecuperaListaAllVenInCodaNonInviati(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Selects queue rows with null or empty STATO and INVIATO = 0. The table holds CHIAVE as key
    ''' and AllVenInCoda as value. Rows newly added by InserisciAllVenInCoda match this filter.
    ''' </summary>
    Public Function RecuperaListaAllVenInCodaNonInviati(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As Hashtable
        Try
            Dim sSQL As String
            sSQL = "SELECT * FROM dt_allven_queue WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Replace(Login.Azienda, "'", "''") & "') AND (STATO IS NULL OR STATO = '') AND INVIATO = 0"
            Dim RigheDati As IEnumerator = Utility.GetIEnumerator(DBData, DBDataTran, sSQL, New TimeSpan())
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & sSQL)

            Dim DatiRitorno As New Hashtable
            Do While RigheDati.MoveNext()
                ' Hashtable.Add throws on a repeated CHIAVE, so two queue rows with the same key
                ' make the whole call return Nothing. Keys are the boxed column values, so lookups
                ' need a key of the same boxed type.
                DatiRitorno.Add(RigheDati.Current.Item("CHIAVE"), RiempiStrutturaAllVenInCoda(RigheDati))
            Loop

            Return DatiRitorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region
#Region " Procedura di ricerca dell 'esistenza all 'ven. in coda pronta per l 'invio: ritorna stResult"
    ''' <summary>
    ''' Converts an Errore result into an exception only to log it here, and then still returns
    ''' Errore.
    ''' </summary>
    Public Function ControllaPresenzaAllVenInCodaInvio(ChiaveAll As Integer) As TelnoVan.TelnoVan.stResult
        Dim cn As New OdbcConnection

        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()

            Dim ReturnValue As TelnoVan.TelnoVan.stResult = ControllaPresenzaAllVenInCodaInvio(cn, Nothing, ChiaveAll)

            ' Errore is the only result treated as failure; Trovato and Nontrovato are both
            ' returned as normal outcomes.
            If ReturnValue = TelnoVan.TelnoVan.stResult.Errore Then Throw New Exception("er_ControllaPresenzaAllVenInCodaInvio_" & ChiaveAll)

            cn.Close()

            Return ReturnValue
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Errore
        Finally
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try
    End Function
    Public Function ControllaPresenzaAllVenInCodaInvio(ByRef DBData As OdbcConnection, ChiaveAll As Integer) As TelnoVan.TelnoVan.stResult
        Try
            Return ControllaPresenzaAllVenInCodaInvio(DBData, Nothing, ChiaveAll)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Errore
        End Try
    End Function
    ''' <summary>
    ''' Counts queue rows with the key without any DITTA or STATO filter. A row of another company,
    ''' or one with STATO set, still gives Trovato, unlike the read methods.
    ''' </summary>
    Public Function ControllaPresenzaAllVenInCodaInvio(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ChiaveAll As Integer) As TelnoVan.TelnoVan.stResult
        Try
            Dim sSQL As String
            Dim Comando As OdbcCommand

            sSQL = "SELECT COUNT(*) FROM dt_allven_queue WHERE CHIAVE = " & ChiaveAll
            Comando = Nothing
            If DBDataTran Is Nothing Then
                Comando = New OdbcCommand(sSQL, DBData)
            Else
                Comando = New OdbcCommand(sSQL, DBData, DBDataTran)
            End If

            ' The scalar count is compared late bound; any positive count gives Trovato.
            If Comando.ExecuteScalar > 0 Then Return TelnoVan.TelnoVan.stResult.Trovato
            Return TelnoVan.TelnoVan.stResult.Nontrovato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Errore
        End Try
    End Function
#End Region
#Region " Procedura di inserimento all 'ven. in coda in invio: ritorna True oppure False"
    ''' <summary>
    ''' Runs the insert in its own transaction. It commits only when the inner call returns True;
    ''' otherwise it throws so that the catch block rolls back.
    ''' </summary>
    Public Function InserisciAllVenInCoda(ChiaveAll As Integer) As Boolean
        Dim cn As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing

        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()

            Transazione = cn.BeginTransaction()

            If Not InserisciAllVenInCoda(cn, Transazione, ChiaveAll) Then Throw New Exception("er_InserisciAllVenInCoda_" & ChiaveAll)

            Transazione.Commit()

            cn.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The transaction is Nothing if opening the connection or BeginTransaction failed, so
            ' there is nothing to roll back in that case.
            If Transazione IsNot Nothing Then Transazione.Rollback()
            Return False
        Finally
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Adds a queue row with INUSE 0, empty STATO, NUMINVII 0, DATAINS today as yyyyMMdd, DATAPRESA
    ''' 0 and INVIATO 0. The row is therefore picked up by RecuperaListaAllVenInCodaNonInviati. No
    ''' check for an existing row with the same key is done here.
    ''' </summary>
    Public Function InserisciAllVenInCoda(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ChiaveAll As Integer) As Boolean
        Try
            Dim sSQL As String
            Dim Comando As OdbcCommand

            sSQL = "INSERT INTO dt_allven_queue(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,NUMINVII,DATAINS,DATAPRESA,INVIATO) VALUES"
            ' The date is written as an unquoted number, which matches the Integer DataIns field
            ' read back by RiempiStrutturaAllVenInCoda.
            sSQL &= " (0, '', '', CURRENT_TIMESTAMP, ?, ?, ?, '', " & ChiaveAll & ", 0, " & Date.Today.ToString("yyyyMMdd") & ", 0, 0);"
            Comando = New OdbcCommand(sSQL, DBData, DBDataTran)
            ' The three ? placeholders bind by position, so these parameters must stay in the
            ' order PWUTENTE, PWPROGRAMMA, DITTA to match the column list.
            Comando.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, String.Empty))
            Comando.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, String.Empty))
            Comando.Parameters.AddWithValue("@DITTA", If(Login.Azienda, String.Empty))

            ' In VB, Not binds more loosely than the comparison, so this reads Not (count > 0): no
            ' inserted row means failure.
            If Not Comando.ExecuteNonQuery > 0 Then Throw New Exception("er_InserisciAllVenInCoda_" & ChiaveAll)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region
#Region " Funzione modifica allestimento in dt_allven_queue "
    ''' <summary>
    ''' Wraps the update in its own transaction, so a failed update is rolled back before False is
    ''' returned.
    ''' </summary>
    Public Function ModificaAllVenInCoda(ChiaveAll As Integer, NumInvii As Integer, DataPresa As Integer, Inviato As Boolean) As Boolean
        Dim cn As New Odbc.OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing

        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()

            Transazione = cn.BeginTransaction()

            If Not ModificaAllVenInCoda(cn, Transazione, ChiaveAll, NumInvii, DataPresa, Inviato) Then Throw New Exception("er_ModificaAllVenInCoda_" & ChiaveAll)

            Transazione.Commit()

            cn.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Transazione IsNot Nothing Then Transazione.Rollback()
            Return False
        Finally
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Overwrites NUMINVII, DATAPRESA and INVIATO of the row with key ChiaveAll and stamps the PW
    ''' audit columns. There is no DITTA filter on the key.
    ''' </summary>
    Public Function ModificaAllVenInCoda(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As OdbcTransaction, ChiaveAll As Integer, NumInvii As Integer, DataPresa As Integer, Inviato As Boolean) As Boolean
        Try
            Dim sSQL As String
            Dim Comando As OdbcCommand

            sSQL = "UPDATE dt_allven_queue SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = ?, PWPROGRAMMA = ?,"
            sSQL &= " NUMINVII = " & NumInvii & ","
            sSQL &= " DATAPRESA = " & DataPresa & ","
            ' INVIATO is stored as an integer, the same form as the INVIATO = 0 filter used in the
            ' list query.
            sSQL &= " INVIATO = " & Utility.Convert_BooleanToInt(Inviato)
            sSQL &= " WHERE CHIAVE = " & ChiaveAll
            Comando = New OdbcCommand(sSQL, DBData, DBDataTran)
            Comando.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, String.Empty))
            Comando.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, String.Empty))

            ' Exactly one affected row counts as success. Zero (key absent) or several rows return
            ' False, and the transaction wrapper then rolls the change back.
            If Not Comando.ExecuteNonQuery = 1 Then Throw New Exception("er_ModificaAllVenInCoda_" & ChiaveAll)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region
#Region " Procedura di eliminazione all 'ven. in coda in invio: ritorna True oppure False"
    ''' <summary>
    ''' Transactional wrapper: it commits only when the inner delete returns True.
    ''' </summary>
    Public Function EliminaAllVenInCoda(ChiaveAll As Integer) As Boolean
        Dim cn As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing

        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()

            Transazione = cn.BeginTransaction()

            If Not EliminaAllVenInCoda(cn, Transazione, ChiaveAll) Then Throw New Exception("er_EliminaAllVenInCoda_" & ChiaveAll)

            Transazione.Commit()

            cn.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Transazione IsNot Nothing Then Transazione.Rollback()
            Return False
        Finally
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes the queue row by key through Utility.DeleteRecord. Success requires exactly one
    ''' deleted row, so a key that is already gone returns False, unlike EliminaRigheAdr, which
    ''' accepts zero.
    ''' </summary>
    Public Function EliminaAllVenInCoda(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ChiaveAll As Integer) As Boolean
        Try
            Dim ListaParam As New Specialized.StringCollection
            ListaParam.Add("CHIAVE=" & ChiaveAll)
            If Not Utility.DeleteRecord(DBData, DBDataTran, "dt_allven_queue", ListaParam, True) = 1 Then Throw New Exception("er_EliminaAllVenInCoda_" & ChiaveAll)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region
#Region " Procedura di ricerca dei dati in testata all vendita in coda per ricezione "
    ''' <summary>
    ''' DataRic is a Date here, whereas AllVenInCoda stores its dates as yyyyMMdd integers.
    ''' </summary>
    Public Structure AllVenInCodaRicezione
        Dim ChiaveAll As Integer
        Dim JSON As String
        Dim DataRic As Date
        Dim ChiaveDDT As Integer
        Dim Etichette As Boolean
        Dim ChiaveFattura As Integer
        Dim MailDDT As Integer
        Dim MailFAT As Integer
    End Structure
    ''' <summary>
    ''' Reads eight columns from the current row. A missing column or a DBNull in any of them, such
    ''' as a null JSON, throws during the implicit conversion and yields the default structure after
    ''' logging.
    ''' </summary>
    Private Function RiempiStrutturaAllVenInCodaRicezione(ByVal RigheDati As IEnumerator) As AllVenInCodaRicezione
        Try

            Dim DatiRitorno As AllVenInCodaRicezione

            DatiRitorno.JSON = RigheDati.Current.Item("JSON")
            DatiRitorno.DataRic = RigheDati.Current.Item("DATARIC")
            DatiRitorno.ChiaveAll = RigheDati.Current.Item("CHIAVE")
            DatiRitorno.ChiaveDDT = RigheDati.Current.Item("CHIAVEDDT")
            DatiRitorno.Etichette = RigheDati.Current.Item("ETICHETTE")
            DatiRitorno.ChiaveFattura = RigheDati.Current.Item("CHIAVEFATTURA")
            DatiRitorno.MailDDT = RigheDati.Current.Item("MAILDDT")
            DatiRitorno.MailFAT = RigheDati.Current.Item("MAILFAT")

            Return DatiRitorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

End Class
