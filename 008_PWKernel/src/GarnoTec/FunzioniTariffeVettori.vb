' Reads, validates, inserts, updates and deletes the rows of dt_tarifvett_rows, which hold the
' quantity bands of a carrier tariff. Rows belong to a group defined by tariff key, destination
' type and code, validity range and control type, and inside a group each row is one band with a
' starting quantity and a value. Most operations come as a pair: a public overload that opens its
' own connection from Login.DBAziendaString, and for writes its own transaction, then delegates to
' an overload that takes a caller's connection and transaction so several steps can share one
' transaction. Check methods return "" on success, an "at_" key for a failed validation and an
' "er_" key when an exception was logged, while write methods return False after logging.
Imports PWKernel
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Web
Imports System.Runtime.Serialization.Formatters.Binary

Namespace Global.PWKernel
Partial Public Class FunzioniTariffeVettori


#Region "Scaglioni"

    ''' <summary>
    ''' Runs the same query as the transactional overload with no transaction. Returns Nothing
    ''' rather than an empty list when anything fails, so callers must test for Nothing before
    ''' iterating.
    ''' </summary>
    Public Function RecuperaScaglioni(ByRef DBdata As OdbcConnection, ByVal ChiaveTariffa As Integer, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal TipoDest As TipoDestinazione, ByVal CodDest As String, ByVal TipoControllo As TipoControllo) As ArrayList
        Try
            Return RecuperaScaglioni(DBdata, Nothing, ChiaveTariffa, ValiditaDa, ValiditaA, TipoDest, CodDest, TipoControllo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the band list for one group and returns it ordered by validity start, validity end
    ''' and then starting quantity. Rows with an empty or NULL DITTA are shared by every company and
    ''' come back together with the current company's rows.
    ''' </summary>
    Public Function RecuperaScaglioni(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTariffa As Integer, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal TipoDest As TipoDestinazione, ByVal CodDest As String, ByVal TipoControllo As TipoControllo) As ArrayList
        Try
            Dim query As String = "SELECT * FROM dt_tarifvett_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            query += " AND CHIAVETARIFFA=" & ChiaveTariffa
            query += " AND TIPODESTINAZIONE=" & TipoDest
            query += " AND CODDESTINAZIONE=?"
            query += " AND TIPOCONTROLLO = " & TipoControllo
            ' A ValiditaDa of 0 still adds the filter VALIDITADA>=0, so a negative value is the
            ' only way to skip the lower bound. ValiditaA has to be above 0 before the upper bound
            ' is applied.
            If ValiditaDa >= 0 Then
                query += " AND VALIDITADA>=" & ValiditaDa
            End If
            If ValiditaA > 0 Then
                query += " AND VALIDITAA<=" & ValiditaA
            End If
            query += " ORDER BY VALIDITADA,VALIDITAA,QTADA ASC"
            Dim cmd As OdbcCommand = Nothing
            ' With no transaction the command runs directly on the connection. When a transaction
            ' is open, the command must be enlisted in it or the provider rejects it.
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(query, DBdata)
            Else
                cmd = New OdbcCommand(query, DBdata, DBdataTran)
            End If
            ' ODBC binds "?" markers by position and ignores the names, so DITTA has to be added
            ' before CODDESTINAZIONE to match their order in the query text.
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            cmd.Parameters.AddWithValue("@CODDESTINAZIONE", (CodDest & "").Trim)
            Dim da As New OdbcDataAdapter(cmd)
            Dim tabella As New DataTable
            da.Fill(tabella)
            ' The enumerator is passed as it stands, so RiempiStrutturaRigaTariffaVettore reads
            ' the row that is current after each MoveNext. The resulting list keeps the ORDER BY
            ' sequence.
            Dim iEnumerator As IEnumerator(Of DataRow) = tabella.Rows.GetEnumerator
            Dim ris As New ArrayList
            While iEnumerator.MoveNext()
                ris.Add(RiempiStrutturaRigaTariffaVettore(iEnumerator))
            End While
            Return ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection just for the overlap check. The Finally block closes it even when
    ''' the inner check throws.
    ''' </summary>
    Public Function ControllaUnivocoRigaTariffa(ByVal ChiaveTariffa As Integer, ByVal TipoDestinazione As TipoDestinazione, ByVal CodDestinazione As String, ByVal validitaDa As Integer, ByVal ValiditaA As Integer, ByVal TipoControllo As TipoControllo, ByVal chiave As Integer, ByVal duplicariga As Boolean) As String
        Dim DBConnection As New OdbcConnection

        Try
            DBConnection.ConnectionString = Login.DBAziendaString
            DBConnection.Open()
            Dim ris As String = ControllaUnivocoRigaTariffa(DBConnection, Nothing, ChiaveTariffa, TipoDestinazione, CodDestinazione, validitaDa, ValiditaA, TipoControllo, chiave, duplicariga)
            DBConnection.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaUnivocoRigaTariffa"
        Finally
            If DBConnection.State <> ConnectionState.Closed Then DBConnection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Same overlap check on a caller's connection, run outside any transaction.
    ''' </summary>
    Public Function ControllaUnivocoRigaTariffa(ByRef DBData As OdbcConnection, ByVal ChiaveTariffa As Integer, ByVal TipoDestinazione As TipoDestinazione, ByVal CodDestinazione As String, ByVal validitaDa As Integer, ByVal ValiditaA As Integer, ByVal TipoControllo As TipoControllo, ByVal chiave As Integer, ByVal duplicariga As Boolean) As String
        Try
            Return ControllaUnivocoRigaTariffa(DBData, Nothing, ChiaveTariffa, TipoDestinazione, CodDestinazione, validitaDa, ValiditaA, TipoControllo, chiave, duplicariga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaUnivocoRigaTariffa"
        End Try
    End Function

    ''' <summary>
    ''' Returns "at_rigagiainserita" when another row of the same tariff, destination and control
    ''' type has a validity range that overlaps [ValiditaDa, ValiditaA]. A nonzero chiave means an
    ''' existing row is being edited, and its own bands are then left out of the count.
    ''' </summary>
    Public Function ControllaUnivocoRigaTariffa(ByRef DBData As OdbcConnection, ByRef DBDatatran As OdbcTransaction, ByVal ChiaveTariffa As Integer, ByVal TipoDestinazione As TipoDestinazione, ByVal CodDestinazione As String, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal TipoControllo As TipoControllo, ByVal chiave As Integer, ByVal duplicariga As Boolean) As String
        Try
            ' The range is checked against the values as passed, before a ValiditaDa of 0 is
            ' replaced further down.
            If ValiditaDa > ValiditaA Then Return "at_validitaerrata"
            Dim chiavieessicluse As String = ""
            If chiave > 0 Then  'se chiave=0 nuova riga, altrimenti modifica
                ' Fetches the bands linked to the edited row through the three-argument
                ' RecuperaScaglioni overload. Their keys are collected as a comma list, for
                ' example "5,7". A zero ValiditaDa takes the first band's start, and after that it
                ' stays fixed unless that start is also 0.
                Dim scaglioni As ArrayList = RecuperaScaglioni(DBData, DBDatatran, chiave)
                For Each riga As RigaTariffaVettore In scaglioni
                    If ValiditaDa = 0 Then ValiditaDa = riga.validitaDa
                    chiavieessicluse += riga.Chiave & ","
                Next
                chiavieessicluse = chiavieessicluse.TrimEnd(","c)
            End If

            Dim query As String = "SELECT COUNT(*) FROM dt_tarifvett_rows WHERE CHIAVETARIFFA=" & ChiaveTariffa
            query += " AND TIPODESTINAZIONE =" & TipoDestinazione
            query += " AND CODDESTINAZIONE = ?"
            query += " AND TIPOCONTROLLO = " & TipoControllo
            ' Two ranges overlap unless one ends before the other starts. For example, with an
            ' existing row 100–200, a new range 150–300 gives "150>200 OR 300<100" as false and is
            ' counted as overlapping. A new range 201–300 makes "201>200" true and is not counted.
            query += " AND NOT (" & ValiditaDa & " > VALIDITAA OR " & ValiditaA & " < VALIDITADA)"

            ' When duplicariga is set, the edited row's own bands are counted as well. In that
            ' case copying a row onto its own range is reported as a duplicate.
            If Not duplicariga AndAlso (chiavieessicluse & "").Trim <> "" Then
                query += " AND CHIAVE NOT IN(" & chiavieessicluse & ")"
            End If

            Dim cmd As OdbcCommand = Nothing
            If DBDatatran Is Nothing Then
                cmd = New OdbcCommand(query, DBData)
            Else
                cmd = New OdbcCommand(query, DBData, DBDatatran)
            End If
            cmd.Parameters.AddWithValue("@CODDESTINAZIONE", CodDestinazione & "")
            ' COUNT(*) comes back as a single number. Any value above zero means at least one
            ' overlapping row exists.
            If cmd.ExecuteScalar > 0 Then
                Return "at_rigagiainserita"
            End If
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaUnivocoRigaTariffa"
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection and a transaction for a single insert. It commits only when the inner
    ''' overload returns True. Otherwise it throws so that the catch block can roll back and return
    ''' False.
    ''' </summary>
    Public Function CreaRigaTariffaVettore(ByVal ChiaveTariffa As Integer, ByVal TipoDestinazione As TipoDestinazione, ByVal CodDestinazione As String, ByVal validitaDa As Integer, ByVal ValiditaA As Integer, ByVal TipoControllo As TipoControllo, ByVal NumeroScaglione As Integer, ByVal Qtada As Decimal, ByVal Valore As Decimal, ByVal TipoVal As TipoValore, ByVal Preferenziale As Boolean) As Boolean
        Dim DBConnection As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBConnection.ConnectionString = Login.DBAziendaString
            DBConnection.Open()
            DBDataTran = DBConnection.BeginTransaction
            If Not CreaRigaTariffaVettore(DBConnection, DBDataTran, ChiaveTariffa, TipoDestinazione, CodDestinazione, validitaDa, ValiditaA, TipoControllo, NumeroScaglione, Qtada, Valore, TipoVal, Preferenziale) _
                    Then Throw New Exception("er_CreaRigaTariffaVettore")
            DBDataTran.Commit()
            DBConnection.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBConnection.State <> ConnectionState.Closed Then DBConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one band row stamped with the session, user, program and company from Login. INUSE
    ''' is set to 0 and PRGINUSE and STATO are set to empty. Success means exactly one row was
    ''' affected.
    ''' </summary>
    Public Function CreaRigaTariffaVettore(ByRef DBData As OdbcConnection, ByRef DBDatatran As OdbcTransaction, ByVal ChiaveTariffa As Integer, ByVal TipoDestinazione As TipoDestinazione, ByVal CodDestinazione As String, ByVal validitaDa As Integer, ByVal ValiditaA As Integer, ByVal TipoControllo As TipoControllo, ByVal NumeroScaglione As Integer, ByVal Qtada As Decimal, ByVal Valore As Decimal, ByVal TipoVal As TipoValore, ByVal Preferenziale As Boolean) As Boolean
        Try
            Dim query As String = "INSERT INTO dt_tarifvett_rows (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVETARIFFA,TIPODESTINAZIONE,CODDESTINAZIONE,VALIDITADA,VALIDITAA,TIPOCONTROLLO,NUMEROSCAGLIONE,QTADA,VALORE,TIPOVALORE,PREFERITO)"
            query += " VALUES(0, ?, '', CURRENT_TIMESTAMP, ?, ?, ?, '', "
            ' The new CHIAVE is taken as the table's highest key plus one, or 1 when the table is
            ' empty, and is computed inside the same INSERT statement.
            query += " (SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_tarifvett_rows AS NEWK),"
            query += ChiaveTariffa & ","
            query += TipoDestinazione & ","
            query += " ?,"
            query += validitaDa & ","
            query += ValiditaA & ","
            query += TipoControllo & ","
            query += NumeroScaglione & ","
            ' The value is rounded to six decimals and any comma is turned into a dot, so that a
            ' culture with a comma decimal separator still writes valid SQL. For example, 12,5
            ' becomes 12.5.
            query += Math.Round(Qtada, 6).ToString.Replace(",", ".") & ","
            query += Math.Round(Valore, 6).ToString.Replace(",", ".") & ","
            query += TipoVal & ","
            query += CStr(Utility.Convert_BooleanToInt(Preferenziale))
            query += ")"
            Dim cmd As New OdbcCommand(query, DBData, DBDatatran)
            ' These five parameters fill the "?" markers in order: USERINUSE, PWUTENTE,
            ' PWPROGRAMMA, DITTA, CODDESTINAZIONE. Reordering either list would shift values into
            ' the wrong columns.
            cmd.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            cmd.Parameters.AddWithValue("@CODDESTINAZIONE", (CodDestinazione & "").Trim)
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciRiga")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Transaction wrapper for adding a band. A failure is logged with the row key and rolled back.
    ''' </summary>
    Public Function CreaNuovoScaglione(ByVal ChiaveRiga As Integer, ByVal Quantita As Decimal, ByVal Valore As Decimal, ByVal TipoVal As TipoValore, ByVal Preferenziale As Boolean) As Boolean
        Dim DBConnection As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBConnection.ConnectionString = Login.DBAziendaString
            DBConnection.Open()
            DBDataTran = DBConnection.BeginTransaction
            If Not CreaNuovoScaglione(DBConnection, DBDataTran, ChiaveRiga, Quantita, Valore, TipoVal, Preferenziale) Then Throw New Exception("er_CreaNuovoScaglione_" & ChiaveRiga)
            DBDataTran.Commit()
            DBConnection.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBConnection.State <> ConnectionState.Closed Then DBConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Appends a band to the group of the row ChiaveRiga. That row's group fields are copied, and
    ''' the band gets the next NUMEROSCAGLIONE after the highest one already in the group.
    ''' </summary>
    Public Function CreaNuovoScaglione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal Quantita As Decimal, ByVal Valore As Decimal, ByVal TipoVal As TipoValore, ByVal Preferenziale As Boolean) As Boolean
        Try
            ' Only the first returned row is used. If the lookup returns an empty list or Nothing,
            ' the indexing throws, which is logged and turned into False.
            Dim riga As RigaTariffaVettore = CType(RecuperaScaglioni(DBData, DBDataTran, ChiaveRiga)(0), RigaTariffaVettore)
            Dim query As String = "SELECT MAX(NUMEROSCAGLIONE) FROM dt_tarifvett_rows WHERE (DITTA IS NULL OR DITTA=? OR DITTA='') "
            query += " AND CHIAVETARIFFA=" & riga.ChiaveTariffa
            query += " AND TIPODESTINAZIONE=" & riga.TipoDestinazione & " AND CODDESTINAZIONE=?"
            query += " AND VALIDITADA=" & riga.validitaDa & " AND VALIDITAA=" & riga.ValiditaA
            query += " AND TIPOCONTROLLO = " & riga.TipoControllo
            Dim cmd As New OdbcCommand(query, DBData, DBDataTran)
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            cmd.Parameters.AddWithValue("@CODDESTINAZIONE", (riga.CodDestinazione & "").Trim)
            ' MAX over no rows yields DBNull, and concatenating it with "" gives "", which leaves
            ' Prog at 1. If the highest band number is 3, for example, the new band gets 4.
            Dim NumeroScaglione As String = cmd.ExecuteScalar & ""
            Dim Prog As Integer = 1
            If NumeroScaglione <> "" Then
                Prog = Integer.Parse(NumeroScaglione) + 1
            End If
            ' The insert runs in the caller's transaction, so the band number read above and the
            ' new row are written together.
            If Not CreaRigaTariffaVettore(DBData, DBDataTran, riga.ChiaveTariffa, riga.TipoDestinazione, riga.CodDestinazione, riga.validitaDa, riga.ValiditaA, riga.TipoControllo, Prog, Quantita, Valore, TipoVal, Preferenziale) Then
                Throw New Exception("er_CreaRigaTariffaVettore")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Transaction wrapper for changing a single band. It rolls back before logging when the inner
    ''' update fails.
    ''' </summary>
    Public Function ModificaScaglione(ByVal Chiave As Integer, ByVal Quantita As Decimal, ByVal Valore As Decimal, ByVal TipoVal As TipoValore, ByVal Preferenziale As Boolean) As Boolean
        Dim DBConnection As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBConnection.ConnectionString = Login.DBAziendaString
            DBConnection.Open()
            DBDataTran = DBConnection.BeginTransaction
            If Not ModificaScaglione(DBConnection, DBDataTran, Chiave, Quantita, Valore, TipoVal, Preferenziale) Then Throw New Exception("er_ModificaScaglione_" & Chiave)
            DBDataTran.Commit()
            DBConnection.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBConnection.State <> ConnectionState.Closed Then DBConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates the band's quantity, value, value type, preferred flag and audit fields by CHIAVE
    ''' alone. The group fields are left unchanged, and any row count other than one is reported as
    ''' failure.
    ''' </summary>
    Public Function ModificaScaglione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveScaglione As Integer, ByVal Quantita As Decimal, ByVal Valore As Decimal, ByVal TipoVal As TipoValore, ByVal Preferenziale As Boolean) As Boolean
        Try
            Dim query As String = "UPDATE dt_tarifvett_rows "
            query += " SET PWDATA=CURRENT_TIMESTAMP,"
            query += " PWUTENTE=?,"
            query += " PWPROGRAMMA=?,"
            ' Decimals are formatted with the same six-decimal rounding and comma-to-dot
            ' replacement as the insert, so that values stay consistent between creating and
            ' editing a band.
            query += " QTADA=" & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            query += " VALORE=" & Math.Round(Valore, 6).ToString.Replace(",", ".") & ","
            query += " TIPOVALORE = " & TipoVal & ","
            query += " PREFERITO = " & Utility.Convert_BooleanToInt(Preferenziale)
            query += " WHERE CHIAVE=" & ChiaveScaglione

            Dim cmd As New OdbcCommand(query, DBdata, DBdataTran)
            ' PWUTENTE and PWPROGRAMMA are the only "?" markers, in that order.
            cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaScaglione")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Transaction wrapper for deleting one band, which rolls back when the delete does not hit
    ''' exactly one row.
    ''' </summary>
    Public Function EliminaScaglione(ByVal ChiaveScaglione As Integer) As Boolean
        Dim DBConnection As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBConnection.ConnectionString = Login.DBAziendaString
            DBConnection.Open()
            DBDataTran = DBConnection.BeginTransaction
            If Not EliminaScaglione(DBConnection, DBDataTran, ChiaveScaglione) Then Throw New Exception("er_EliminaScaglione_" & ChiaveScaglione)
            DBDataTran.Commit()
            DBConnection.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBConnection.State <> ConnectionState.Closed Then DBConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the band through Utility.DeleteRecord, restricted to the current company and the
    ''' given key. Anything other than exactly one deleted row raises an error, so a band stored
    ''' with an empty DITTA is reported as a failure here.
    ''' </summary>
    Public Function EliminaScaglione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveScaglione As Integer) As Boolean
        Try
            Dim condizione As New Specialized.StringCollection
            condizione.Add("DITTA='" & Login.Azienda & "'")
            condizione.Add("CHIAVE='" & ChiaveScaglione & "'")

            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_tarifvett_rows", condizione, True) <> 1 Then
                Throw New Exception("er_EliminaRiga")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ritorna un messaggio di errore in caso di mancata validazione della quantità di uno scaglione
    ''' </summary>
    ''' <param name="ChiaveRiga">Chiave della testata</param>
    ''' <param name="QuantitaScaglione">Quantità dello scaglione oggetto di controllo</param>
    ''' <param name="ChiaveScaglione">La chiave dello scaglione. 0 se nuova</param>
    Public Function ControllaQuantitaScaglione(ByVal ChiaveRiga As Integer, ByVal QuantitaScaglione As Decimal, Optional ByVal ChiaveScaglione As Integer = 0) As String
        ' Opens a private connection for the quantity check and closes it in Finally whatever the
        ' outcome.
        Dim DBConnection As New OdbcConnection

        Try
            DBConnection.ConnectionString = Login.DBAziendaString
            DBConnection.Open()
            Dim ris As String = ControllaQuantitaScaglione(DBConnection, Nothing, ChiaveRiga, QuantitaScaglione, ChiaveScaglione)
            DBConnection.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controlloquantitascaglione"
        Finally
            If DBConnection.State <> ConnectionState.Closed Then DBConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs the quantity check on a caller's connection with no transaction.
    ''' </summary>
    Public Function ControllaQuantitaScaglione(ByRef DBData As OdbcConnection, ByVal ChiaveRiga As Integer, ByVal QuantitaScaglione As Decimal, Optional ByVal ChiaveScaglione As Integer = 0) As String
        Try
            Return ControllaQuantitaScaglione(DBData, Nothing, ChiaveRiga, QuantitaScaglione, ChiaveScaglione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controlloquantitascaglione"
        End Try
    End Function

    ''' <summary>
    ''' The group to check against comes from the band being edited, or for a new band from the row
    ''' ChiaveRiga. It returns "at_quantitascaglionenonvalida" when another band in that group
    ''' already starts at the same quantity.
    ''' </summary>
    Public Function ControllaQuantitaScaglione(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal QuantitaScaglione As Decimal, Optional ByVal ChiaveScaglione As Integer = 0) As String
        Try
            Dim riga As New RigaTariffaVettore
            If ChiaveScaglione <> 0 Then    'modifica di una riga
                riga = RecuperaRigaTariffaVettore(DBdata, DBDataTran, ChiaveScaglione)
            Else    'inserimento
                riga = RecuperaRigaTariffaVettore(DBdata, DBDataTran, ChiaveRiga)
            End If

            'se il valore dello scaglione non è cambiato, non fare nulla
            Dim daControllare As Boolean = True
            ' When an edit leaves the quantity unchanged, the query is skipped, because the only
            ' match would be the band itself.
            If ChiaveScaglione <> 0 AndAlso riga.Qtada = QuantitaScaglione Then daControllare = False

            If Not daControllare Then Return ""

            Dim Qry As String = "SELECT QTADA FROM dt_tarifvett_rows WHERE CHIAVETARIFFA=" & riga.ChiaveTariffa
            Qry += " AND TIPODESTINAZIONE=" & riga.TipoDestinazione
            Qry += " AND CODDESTINAZIONE=?"
            Qry += " AND VALIDITADA=" & riga.validitaDa
            Qry += " AND VALIDITAA=" & riga.ValiditaA
            Qry += " AND TIPOCONTROLLO = " & riga.TipoControllo
            ' The quantity is turned into a string and back in the current culture, then any comma
            ' becomes a dot for SQL. For example, 20,5 is written as 20.5.
            Qry += " AND QTADA=" & Decimal.Parse(CStr(QuantitaScaglione)).ToString.Replace(",", ".")
            ' On an edit the band's own key is excluded, so that only other bands in the group can
            ' conflict.
            If ChiaveScaglione <> 0 Then
                Qry += " AND CHIAVE<>" & ChiaveScaglione
            End If
            Qry += " ORDER BY QTADA DESC"

            Dim cmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(Qry, DBdata)
            Else
                cmd = New OdbcCommand(Qry, DBdata, DBDataTran)
            End If
            cmd.Parameters.AddWithValue("@CODDESTINAZIONE", ((riga.CodDestinazione) & "").Trim)
            Dim QtaInDB As Object = cmd.ExecuteScalar
            ' The result is tested for Nothing and DBNull before CDec, because ExecuteScalar
            ' returns Nothing when no row matches. For example, in a group with bands at 10 and
            ' 20, a new band at 20 finds 20 and is rejected, while a new band at 15 finds nothing
            ' and passes.
            If QtaInDB IsNot Nothing AndAlso Not IsDBNull(QtaInDB) AndAlso CDec(QtaInDB) = QuantitaScaglione Then
                'Esiste già uno scaglione con questa quantità
                Return "at_quantitascaglionenonvalida"
            Else
                'Modifica OK
                Return ""
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controlloquantitascaglione"
        End Try
    End Function

    ''' <summary>
    ''' Transaction wrapper for editing a tariff row. It delegates to the overload that takes a
    ''' connection and transaction, commits on True, and rolls back and returns False on any
    ''' failure.
    ''' </summary>
    Public Function ModificaRigaTariffaVettore(ByVal Chiave As Integer, ByVal TipoDestinazione As TipoDestinazione, ByVal CodDestinazione As String, ByVal validitaDa As Integer, ByVal ValiditaA As Integer, ByVal TipoControllo As TipoControllo, ByVal Qtada As Decimal, ByVal Valore As Decimal, ByVal TipoVal As TipoValore, ByVal Preferenziale As Boolean) As Boolean
        Dim DBConnection As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBConnection.ConnectionString = Login.DBAziendaString
            DBConnection.Open()
            DBDataTran = DBConnection.BeginTransaction
            If Not ModificaRigaTariffaVettore(DBConnection, DBDataTran, Chiave, TipoDestinazione, CodDestinazione, validitaDa, ValiditaA, TipoControllo, Qtada, Valore, TipoVal, Preferenziale) Then Throw New Exception("er_ModificaRigaTariffaVettore")
            DBDataTran.Commit()
            DBConnection.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBConnection.State <> ConnectionState.Closed Then DBConnection.Close()
        End Try
    End Function

#End Region

End Class

End Namespace
