' Reads substitute-archiving records from dt_arch_archsost and their JSON payloads from
' dt_arch_archsost_json, and counts archiving send errors for the current company. Most operations
' come in overload sets. One overload opens its own ODBC connection from Login.DBAziendaString,
' one takes an already open connection, and one also takes an optional transaction; the first two
' delegate to the last, which does the work. Every query shown keeps rows whose DITTA is empty,
' null or equal to Login.Azienda, and whose STATO is null or empty. Failures are logged against
' Login.Utente and turned into Nothing, -1 or stResult.ERRORE rather than thrown to the caller.
Imports TelnoVan
Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Web

Partial Public Class FunzioniDocumentale

    ''' <summary>
    ''' Maps the current row of an enumerator the caller has already advanced with MoveNext; it
    ''' never moves the enumerator itself. A failed cast, such as a DBNull in any column except
    ''' DATAORAARCHIVIO, is logged and yields Nothing, so list builders can end up holding Nothing
    ''' entries.
    ''' </summary>
    Private Function RiempiStrutturaArchiviazioneSostitutiva(RigheDati As IEnumerator(Of DataRow)) As ArchiviazioneSostitutiva
        Try
            Dim Item As New ArchiviazioneSostitutiva
            Item.Chiave = RigheDati.Current("CHIAVE")
            Item.CodiceDocumento = RigheDati.Current("CODICEDOCUMENTO")
            Item.Token = RigheDati.Current("TOKEN")
            Item.ErrorCode = RigheDati.Current("ERRORCODE")
            Item.ErrorDescription = RigheDati.Current("ERRORDESCRIPTION")
            Item.HTTPStatus = RigheDati.Current("HTTPSTATUS")
            Item.DataOraInvio = RigheDati.Current("DATAORAINVIO")
            Item.Archiviato = RigheDati.Current("ARCHIVIATO")
            ' DATAORAARCHIVIO is the only column checked for DBNull; when it is NULL,
            ' DataOraArchivio keeps its default value instead of failing the cast.
            If RigheDati.Current("DATAORAARCHIVIO") IsNot DBNull.Value Then
                Item.DataOraArchivio = RigheDati.Current("DATAORAARCHIVIO")
            End If

            Return Item
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection for the length of one lookup; the query runs with no transaction because
    ''' Nothing is passed for it.
    ''' </summary>
    Public Function RecuperaArchiviazioneSostitutiva(Chiave As Integer) As ArchiviazioneSostitutiva
        Dim DBAzienda As New OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            Dim tmpArchiviazione As ArchiviazioneSostitutiva = RecuperaArchiviazioneSostitutiva(DBAzienda, Nothing, Chiave)
            DBAzienda.Close()
            Return tmpArchiviazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Covers the exception paths that skip the explicit Close; the State check avoids
            ' closing a connection that is already closed.
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection but no transaction; the connection is left
    ''' open for the caller to close.
    ''' </summary>
    Public Function RecuperaArchiviazioneSostitutiva(ByRef DBData As OdbcConnection, Chiave As Integer) As ArchiviazioneSostitutiva
        Try
            Return RecuperaArchiviazioneSostitutiva(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Distinguishes two outcomes: a new, default-filled ArchiviazioneSostitutiva when no row
    ''' matches CHIAVE, and Nothing when the query fails. For example, Chiave 42 with no live row
    ''' for this company returns an object whose fields are all defaults, not Nothing.
    ''' </summary>
    Public Function RecuperaArchiviazioneSostitutiva(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer) As ArchiviazioneSostitutiva
        Try
            ' Rows with empty or NULL DITTA are visible to every company. Apostrophes in the
            ' company code are doubled, so A'B becomes 'A''B'. Chiave is an Integer and is
            ' appended without quotes.
            Dim SQL As String = "SELECT * FROM dt_arch_archsost WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Replace(Login.Azienda, "'", "''") & "') AND (STATO IS NULL OR STATO = '') AND CHIAVE = " & Chiave

            Dim righeDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SQL, Nothing)

            ' A Nothing enumerator is how a failed query is reported; the thrown message carries
            ' the SQL text so the log shows which statement failed, and the Catch below turns it
            ' into Nothing.
            If righeDati Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & SQL)
            End If

            Dim Item As New ArchiviazioneSostitutiva

            ' Only the first matching row is read; the query has no ORDER BY, so if several live
            ' rows share the same CHIAVE, which one is returned is not fixed.
            If righeDati.MoveNext Then
                Item = RiempiStrutturaArchiviazioneSostitutiva(righeDati)
            End If

            Return Item
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same connection-owning pattern as the record lookup, but for the stored JSON text linked
    ''' through CHIAVEARCH.
    ''' </summary>
    Public Function RecuperaJSONArchiviazioneSostitutiva(ChiaveArch As Integer) As String
        Dim DBAzienda As New OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            Dim tmpJSON As String = RecuperaJSONArchiviazioneSostitutiva(DBAzienda, Nothing, ChiaveArch)
            DBAzienda.Close()
            Return tmpJSON
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try
    End Function

    Public Function RecuperaJSONArchiviazioneSostitutiva(ByRef DBData As OdbcConnection, ChiaveArch As Integer) As String
        Try
            Return RecuperaJSONArchiviazioneSostitutiva(DBData, Nothing, ChiaveArch)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing both when no row matches and on failure. A matching row whose JSON is NULL
    ''' yields an empty string.
    ''' </summary>
    Public Function RecuperaJSONArchiviazioneSostitutiva(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ChiaveArch As Integer) As String
        Try
            Dim SQL As String = "SELECT JSON FROM dt_arch_archsost_json WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Replace(Login.Azienda, "'", "''") & "') AND (STATO IS NULL OR STATO = '') AND CHIAVEARCH = " & ChiaveArch

            Dim righeDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SQL, Nothing)

            If righeDati Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & SQL)
            End If

            Dim tmpJSON As String = Nothing

            If righeDati.MoveNext Then
                ' Concatenating with "" turns a DBNull JSON value into an empty string instead of
                ' raising a cast error.
                tmpJSON = righeDati.Current("JSON") & ""
            End If

            Return tmpJSON
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the most recent send for a document, opening and closing its own connection.
    ''' </summary>
    Public Function RecuperaUltimaArchiviazioneSostitutivaDaDocumento(CodiceDocumento As Integer) As ArchiviazioneSostitutiva
        Dim DBAzienda As New OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            Dim tmpArchiviazione As ArchiviazioneSostitutiva = RecuperaUltimaArchiviazioneSostitutivaDaDocumento(DBAzienda, Nothing, CodiceDocumento)
            DBAzienda.Close()
            Return tmpArchiviazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try
    End Function

    Public Function RecuperaUltimaArchiviazioneSostitutivaDaDocumento(ByRef DBData As OdbcConnection, CodiceDocumento As Integer) As ArchiviazioneSostitutiva
        Try
            Return RecuperaUltimaArchiviazioneSostitutivaDaDocumento(DBData, Nothing, CodiceDocumento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaUltimaArchiviazioneSostitutivaDaDocumento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, CodiceDocumento As Integer) As ArchiviazioneSostitutiva
        Try
            Dim SQL As String = "SELECT * FROM dt_arch_archsost WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Replace(Login.Azienda, "'", "''") & "') AND (STATO IS NULL OR STATO = '') AND CODICEDOCUMENTO = " & CodiceDocumento
            ' Descending order on DATAORAINVIO puts the newest send first, so the single MoveNext
            ' below picks it. With sends at 10:00 and 11:00, the 11:00 record is returned. With no
            ' sends, a default object is returned.
            SQL &= " ORDER BY DATAORAINVIO DESC"

            Dim righeDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SQL, Nothing)

            If righeDati Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & SQL)
            End If

            Dim Item As New ArchiviazioneSostitutiva

            If righeDati.MoveNext Then
                Item = RiempiStrutturaArchiviazioneSostitutiva(righeDati)
            End If

            Return Item
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists every live archiving record of a document, oldest first unless DESC is passed.
    ''' </summary>
    Public Function RecuperaListaArchiviazioniSostitutiveDaDocumento(CodiceDocumento As Integer, Optional Ordinamento As TelnoVan.TelnoVan.OrdinamentoSQL = TelnoVan.TelnoVan.OrdinamentoSQL.ASC) As List(Of ArchiviazioneSostitutiva)
        Dim DBAzienda As New OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            Dim tmpLista As List(Of ArchiviazioneSostitutiva) = RecuperaListaArchiviazioniSostitutiveDaDocumento(DBAzienda, Nothing, CodiceDocumento, Ordinamento)
            DBAzienda.Close()
            Return tmpLista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try
    End Function

    Public Function RecuperaListaArchiviazioniSostitutiveDaDocumento(ByRef DBData As OdbcConnection, CodiceDocumento As Integer, Optional Ordinamento As TelnoVan.TelnoVan.OrdinamentoSQL = TelnoVan.TelnoVan.OrdinamentoSQL.ASC) As List(Of ArchiviazioneSostitutiva)
        Try
            Return RecuperaListaArchiviazioniSostitutiveDaDocumento(DBData, Nothing, CodiceDocumento, Ordinamento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaListaArchiviazioniSostitutiveDaDocumento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, CodiceDocumento As Integer, Optional Ordinamento As TelnoVan.TelnoVan.OrdinamentoSQL = TelnoVan.TelnoVan.OrdinamentoSQL.ASC) As List(Of ArchiviazioneSostitutiva)
        Try
            Dim SQL As String = "SELECT * FROM dt_arch_archsost WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Replace(Login.Azienda, "'", "''") & "') AND (STATO IS NULL OR STATO = '') AND CODICEDOCUMENTO = " & CodiceDocumento
            ' Any Ordinamento value other than DESC produces ascending order.
            SQL &= " ORDER BY DATAORAINVIO " & If(Ordinamento = TelnoVan.TelnoVan.OrdinamentoSQL.DESC, " DESC", " ASC")

            Dim righeDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SQL, Nothing)

            If righeDati Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & SQL)
            End If

            Dim listaArchiviazioni As New List(Of ArchiviazioneSostitutiva)
            While righeDati.MoveNext
                ' Each row is mapped independently, so one bad row adds a Nothing entry instead of
                ' aborting the list.
                listaArchiviazioni.Add(RiempiStrutturaArchiviazioneSostitutiva(righeDati))
            End While

            ' An empty list means no records were found; Nothing means the query failed.
            Return listaArchiviazioni
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists pending archivings across the whole company, not just one document, using its own
    ''' connection.
    ''' </summary>
    Public Function RecuperaListaArchiviazioniSostitutiveSospese(Optional Ordinamento As TelnoVan.TelnoVan.OrdinamentoSQL = TelnoVan.TelnoVan.OrdinamentoSQL.ASC) As List(Of ArchiviazioneSostitutiva)
        Dim DBAzienda As New OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            Dim tmpLista As List(Of ArchiviazioneSostitutiva) = RecuperaListaArchiviazioniSostitutiveSospese(DBAzienda, Nothing, Ordinamento)
            DBAzienda.Close()
            Return tmpLista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try
    End Function

    Public Function RecuperaListaArchiviazioniSostitutiveSospese(ByRef DBData As OdbcConnection, Optional Ordinamento As TelnoVan.TelnoVan.OrdinamentoSQL = TelnoVan.TelnoVan.OrdinamentoSQL.ASC) As List(Of ArchiviazioneSostitutiva)
        Try
            Return RecuperaListaArchiviazioniSostitutiveSospese(DBData, Nothing, Ordinamento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaListaArchiviazioniSostitutiveSospese(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Optional Ordinamento As TelnoVan.TelnoVan.OrdinamentoSQL = TelnoVan.TelnoVan.OrdinamentoSQL.ASC) As List(Of ArchiviazioneSostitutiva)
        Try
            ' The appended condition concatenates the HttpStatusCode enum values, which VB turns
            ' into their numbers, so the filter reads HTTPSTATUS IN (200, 202).
            Dim SQL As String = "SELECT * FROM dt_arch_archsost WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Replace(Login.Azienda, "'", "''") & "') AND (STATO IS NULL OR STATO = '') "

            'le archiviazioni sospese sono quelle senza errori, ma non ancora archiviate
            SQL &= " AND ARCHIVIATO = 0 AND HTTPSTATUS IN (" & System.Net.HttpStatusCode.OK & ", " & System.Net.HttpStatusCode.Accepted & ") AND TOKEN <> '' "

            ' Sorting uses the same rule as the per-document list: anything but DESC sorts
            ' ascending.
            SQL &= " ORDER BY DATAORAINVIO " & If(Ordinamento = TelnoVan.TelnoVan.OrdinamentoSQL.DESC, " DESC", " ASC")

            Dim righeDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SQL, Nothing)

            If righeDati Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & SQL)
            End If

            Dim listaArchiviazioni As New List(Of ArchiviazioneSostitutiva)
            While righeDati.MoveNext
                listaArchiviazioni.Add(RiempiStrutturaArchiviazioneSostitutiva(righeDati))
            End While

            Return listaArchiviazioni
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns how many send-error rows the current user may see, or -1 on any failure.
    ''' </summary>
    Public Function ControllaPresenzaErroriInvioArchiviazione(FiltraSottoposti As Boolean, FiltraTipiDoc As Boolean, Optional TipiDocAutorizzati As String = "") As Integer
        Dim DBAzienda As New OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            Dim tmpPresenzaErrori As Integer = ControllaPresenzaErroriInvioArchiviazione(DBAzienda, Nothing, FiltraSottoposti, FiltraTipiDoc, TipiDocAutorizzati)

            ' A negative inner result has already been logged, but it is rethrown here so this
            ' overload also logs it. It still ends in -1, and the Finally block closes the
            ' connection.
            If tmpPresenzaErrori < 0 Then
                Throw New Exception("er_ControllaPresenzaErroriInvioArchiviazione")
            End If

            DBAzienda.Close()

            Return tmpPresenzaErrori
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try
    End Function

    Public Function ControllaPresenzaErroriInvioArchiviazione(ByRef DBData As OdbcConnection, FiltraSottoposti As Boolean, FiltraTipiDoc As Boolean, Optional TipiDocAutorizzati As String = "") As Integer
        Try
            Return ControllaPresenzaErroriInvioArchiviazione(DBData, Nothing, FiltraSottoposti, FiltraTipiDoc, TipiDocAutorizzati)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    Public Function ControllaPresenzaErroriInvioArchiviazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, FiltraSottoposti As Boolean, FiltraTipiDoc As Boolean, Optional TipiDocAutorizzati As String = "") As Integer
        Try
            ' When either filter is on, rows come from vl_arch_archsost_err, which must supply the
            ' TIPO column used in the type filter and the UTENTEPROPRIETARIO column read in the
            ' loop below.
            Dim vista As String = "vl_arch_sost_err"

            If FiltraTipiDoc OrElse FiltraSottoposti Then
                vista = "vl_arch_archsost_err"
            End If

            Dim SQL As String = "SELECT * FROM " & vista

            SQL &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Replace(Login.Azienda, "'", "''") & "') AND (STATO IS NULL OR STATO = '')"

            If FiltraTipiDoc Then
                ' TipiDocAutorizzati is a comma-separated list turned into a quoted IN list, so
                ' "FT,NC" becomes IN ('FT','NC'). Spaces are kept, so "FT, NC" yields ' NC'. With
                ' the default empty string, the filter becomes IN ('').
                SQL &= " AND TIPO IN ('" & TipiDocAutorizzati.Replace("'", "''").Replace(",", "','") & "')"
            End If

            Dim cmd As OdbcCommand = Nothing
            ' The command joins the caller's transaction only when one is supplied; otherwise it
            ' runs on the bare connection.
            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(SQL, DBData)
            Else
                cmd = New OdbcCommand(SQL, DBData, DBDataTran)
            End If
            Dim Adattatore As New Odbc.OdbcDataAdapter(cmd)
            Dim Tabella As New DataTable

            Adattatore.Fill(Tabella)

            ' Without the subordinate filter, the result is the raw row count after the optional
            ' type filter.
            If FiltraSottoposti = False Then
                Return Tabella.Rows.Count
            End If

            Dim gestioneDocumentale As New FunzioniPegasoWeb(Login)

            ' The full tree of users below the current user decides which other owners' errors are
            ' visible. A Nothing result aborts the count with -1.
            Dim arraySottoposti As ArrayList = gestioneDocumentale.RecuperaAlberoCompletoSottopostiDaResponsabile(Login.Utente)

            If arraySottoposti Is Nothing Then
                Throw New Exception("er_RecuperaAlberoCompletoSottopostiDaResponsabile_" & Login.Utente)
            End If

            ' Caches group-type data per TIPO so each distinct type is looked up once per call. A
            ' lookup returning an empty Codice aborts the whole count with -1.
            Dim dizionarioTipiGruppo As New Dictionary(Of String, TipoGruppoDoc)
            Dim tmpTipoGruppoDoc As New TipoGruppoDoc
            Dim contaErrori As Integer = 0

            For Each RigaDati As DataRow In Tabella.Rows
                If dizionarioTipiGruppo.ContainsKey(RigaDati("TIPO")) = True Then
                    tmpTipoGruppoDoc = dizionarioTipiGruppo.Item(RigaDati("TIPO"))
                Else
                    tmpTipoGruppoDoc = RecuperaTipoGruppoDoc(DBData, RigaDati("TIPO"), True)

                    If (tmpTipoGruppoDoc.Codice & "").Trim() = "" Then
                        Throw New Exception("er_RecuperaTipoGruppoDoc_" & RigaDati("TIPO"))
                    End If

                    dizionarioTipiGruppo.Add(RigaDati("TIPO"), tmpTipoGruppoDoc)
                End If

                ' A row always counts unless its type is managed exclusively and the user is not
                ' one of its administrative users. In that case it counts only if the user owns
                ' the row or the owner is a subordinate. Wrapping the list in commas prevents
                ' partial matches: user AB against "XAB,Y" checks ",XAB,Y," for ",AB," and finds
                ' nothing.
                If tmpTipoGruppoDoc.GestioneEsclusiva AndAlso ("," & tmpTipoGruppoDoc.UtentiAmministrativi & ",").Contains("," & Login.Utente & ",") = False Then
                    ' The owner value is trimmed before comparison, and a DBNull owner becomes an
                    ' empty string through the concatenation.
                    If (RigaDati("UTENTEPROPRIETARIO") & "").trim <> Login.Utente Then
                        If arraySottoposti Is Nothing OrElse (arraySottoposti IsNot Nothing AndAlso arraySottoposti.Contains((RigaDati("UTENTEPROPRIETARIO") & "").trim) = False) Then
                            Continue For
                        End If
                    End If
                End If

                ' Reached only by rows that passed the visibility rule above.
                contaErrori += 1
            Next

            Return contaErrori
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Wraps the transaction-aware check in its own connection. An ERRORE result is rethrown with
    ''' the document code so it is logged here, then returned again as ERRORE. Any other result is
    ''' passed through unchanged.
    ''' </summary>
    Public Function CheckDocumentoInArchiviazioneSostitutiva(CodiceDocumento As Integer) As TelnoVan.TelnoVan.stResult
        Dim DBAzienda As New OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            Dim tmpPresenzaArchiviazioni As TelnoVan.TelnoVan.stResult = CheckDocumentoInArchiviazioneSostitutiva(DBAzienda, Nothing, CodiceDocumento)

            If tmpPresenzaArchiviazioni = TelnoVan.TelnoVan.stResult.ERRORE Then
                Throw New Exception("er_CheckDocumentoInArchiviazioneSostitutiva_" & CodiceDocumento)
            End If

            DBAzienda.Close()
            Return tmpPresenzaArchiviazioni
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.ERRORE
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' For callers with an open connection and no transaction; the connection stays open, and any
    ''' exception is logged and reported as ERRORE.
    ''' </summary>
    Public Function CheckDocumentoInArchiviazioneSostitutiva(ByRef DBData As OdbcConnection, CodiceDocumento As Integer) As TelnoVan.TelnoVan.stResult
        Try
            Return CheckDocumentoInArchiviazioneSostitutiva(DBData, Nothing, CodiceDocumento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.ERRORE
        End Try
    End Function

End Class
