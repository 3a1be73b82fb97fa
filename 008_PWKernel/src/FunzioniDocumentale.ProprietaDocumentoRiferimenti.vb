' Loads document records from the dt_arch table over ODBC and maps each row into a
' DocumentProperty. Each lookup comes in layers: one overload opens a connection from
' Login.DBAziendaString and closes it in Finally, a second takes the caller's connection and
' passes Nothing as the transaction, and a third builds the query, enlists the transaction when
' one is given, fills a DataTable and hands rows to RiempiStrutturaDocumentProperty. Every method
' catches its own exceptions and logs them with Utility.LogRecord. Most single-record lookups then
' return a blank DocumentProperty, while the list lookup returns Nothing. Reference-based searches
' add only the filters whose argument is non-empty and sort by VERSIONE descending, so the first
' row is the newest version.
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniDocumentale

#Region "Gestione Document Property"

#Region "Private"
    ''' <summary>Riempe la struttura DocumentProperty con la riga corrente dell'enumeratore ricevuto in ingresso</summary>
    ''' <param name="RigheDati">L'enumeratore delle righe che contengono i dati ricevuti dal DB</param>
    ''' <returns>La struttura dati compilata</returns>
    Public Function RiempiStrutturaDocumentProperty(ByVal RigheDati As IEnumerator(Of DataRow)) As DocumentProperty
        ' Reads every field from RigheDati.Current, so the caller must already have called
        ' MoveNext and got True; the enumerator is never advanced here. Any exception during the
        ' mapping, including reading Current on an unpositioned enumerator or a failed conversion
        ' of a column value, discards the partly filled record: the error is logged and a fresh
        ' DocumentProperty is returned instead.
        Try
            Dim ConData As New DocumentProperty
            ConData.Inuse = RigheDati.Current.Item("INUSE")
            ' Concatenating with an empty string turns a DBNull column into an empty string, so
            ' UserInuse, PrgInuse and Ditta never receive DBNull; most other columns are assigned
            ' as read.
            ConData.UserInuse = RigheDati.Current.Item("USERINUSE") & ""
            ConData.PrgInuse = RigheDati.Current.Item("PRGINUSE") & ""
            ConData.Ditta = RigheDati.Current.Item("DITTA") & ""
            ConData.Stato = RigheDati.Current.Item("STATO")
            ConData.Codice = RigheDati.Current.Item("CODICE")
            ConData.AliasCodice = RigheDati.Current.Item("ALIAS")
            ConData.TipoDocumento = RigheDati.Current.Item("TIPO")
            ConData.Numero = RigheDati.Current.Item("NUMERO")
            ConData.Data = RigheDati.Current.Item("DATA")
            ConData.DataOraSalvataggio = RigheDati.Current.Item("DATAORASALVATAGGIO")
            ConData.UtenteProprietario = RigheDati.Current.Item("UTENTEPROPRIETARIO")
            ' The path type is matched case-insensitively after upper-casing, so 'Relativo' maps
            ' to Relativo. There is no Case Else, so a null, empty or unknown value leaves
            ' TipoPercorso at the default of a new DocumentProperty.
            Select Case (RigheDati.Current.Item("TIPOPERCORSO") & "").ToString.ToUpper
                Case "ASSOLUTO"
                    ConData.TipoPercorso = FunzioniDocumentale.TipoPercorso.Assoluto
                Case "ARXIVAR"
                    ConData.TipoPercorso = FunzioniDocumentale.TipoPercorso.Arxivar
                Case "RELATIVO"
                    ConData.TipoPercorso = FunzioniDocumentale.TipoPercorso.Relativo
                Case "DATABASE"
                    ConData.TipoPercorso = FunzioniDocumentale.TipoPercorso.Database
                Case "PWARCHIVIO"
                    ConData.TipoPercorso = FunzioniDocumentale.TipoPercorso.PWArchivio
            End Select
            ' Trimmed so that leading or trailing blanks stored in PERCORSO do not reach the file
            ' path; a null PERCORSO becomes an empty string.
            ConData.File = (RigheDati.Current.Item("PERCORSO") & "").trim
            ConData.TipoRiferimento = RigheDati.Current.Item("TIPORIFERIMENTO")
            ConData.Riferimento = RigheDati.Current.Item("RIFERIMENTO")
            ConData.Versione = RigheDati.Current.Item("VERSIONE")
            ConData.Mime = RigheDati.Current.Item("MIME")
            ConData.Descrizione = RigheDati.Current.Item("DESCRIZIONE")
            ConData.Comunicazione = RigheDati.Current.Item("COMUNICAZIONE")
            ConData.Obsoleto = RigheDati.Current.Item("OBSOLETO")
            ConData.CodiceVersioneAtt = RigheDati.Current.Item("CODICEVERSIONEATT")
            ConData.StatoInvio = ConvertiStatoInvio_DaCodice_AEnumeratore(RigheDati.Current.Item("STATOINVIO"))
            ' Unlike the path type, this match is case-sensitive and has a fallback. Only the
            ' exact codes C, E and P are recognised; anything else, including null (which becomes
            ' empty) or a lowercase 'e', is treated as Corretto.
            Select Case RigheDati.Current.Item("CONTROLLOFILE") & ""
                Case "C"
                    ConData.ControlloFile = FunzioniDocumentale.ControlloFile.Corretto
                Case "E"
                    ConData.ControlloFile = FunzioniDocumentale.ControlloFile.Errato
                Case "P"
                    ConData.ControlloFile = FunzioniDocumentale.ControlloFile.Parziale
                Case Else
                    ConData.ControlloFile = FunzioniDocumentale.ControlloFile.Corretto
            End Select
            ' Same mapping for the user-level check: an unknown or missing code counts as
            ' Corretto, never as Errato.
            Select Case RigheDati.Current.Item("CONTROLLOFILEUTENTE") & ""
                Case "C"
                    ConData.ControlloFileUtente = FunzioniDocumentale.ControlloFile.Corretto
                Case "E"
                    ConData.ControlloFileUtente = FunzioniDocumentale.ControlloFile.Errato
                Case "P"
                    ConData.ControlloFileUtente = FunzioniDocumentale.ControlloFile.Parziale
                Case Else
                    ConData.ControlloFileUtente = FunzioniDocumentale.ControlloFile.Corretto
            End Select
            ConData.EleIntestatario = RigheDati.Current.Item("ELEINTESTATARIO")
            ConData.DocPadre = RigheDati.Current.Item("DOCPADRE")
            ConData.Criptato = RigheDati.Current.Item("CRIPTATO")
            ConData.StatoApprovazione = RigheDati.Current.Item("STATOAPPROVAZIONE")
            ConData.ChiaveTicket = RigheDati.Current.Item("CHIAVETICKET")
            ConData.UserApprovazione = RigheDati.Current.Item("USERAPPROVAZIONE")
            ' Only this column is tested for DBNull. When no approval date is stored,
            ' DataApprovazione keeps the default of a new DocumentProperty.
            If Not RigheDati.Current.Item("DATAAPPROVAZIONE") Is DBNull.Value Then
                ConData.DataApprovazione = RigheDati.Current.Item("DATAAPPROVAZIONE")
            End If
            Return ConData
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RiempiStrutturaDocumentProperty = New DocumentProperty
        End Try
    End Function
#End Region

#Region "Overload"
    ''' <summary>
    ''' Use this form when there is no open connection. It opens its own connection from
    ''' Login.DBAziendaString and runs the lookup outside any transaction. The connection is closed
    ''' after the call, or in Finally if Open or the lookup throws. Any failure gives a blank
    ''' DocumentProperty.
    ''' </summary>
    Public Function ProprietaDocumento(ByVal Codice As Long) As DocumentProperty
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The inner overload catches its own errors, so this Catch is reached mainly when
            ' opening the connection fails.
            ProprietaDocumento = ProprietaDocumento(DBData, Nothing, Codice)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ProprietaDocumento = New DocumentProperty
        Finally
            ' Runs only when the Try block did not reach its own Close, for example after an
            ' exception thrown by Open.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
#End Region

#End Region


#Region "Gestione Document Richiamati"


#Region "Overload con codice"
    ''' <summary>
    ''' Runs the lookup on the caller's open connection without a transaction. The caller keeps
    ''' ownership of the connection and must close it.
    ''' </summary>
    Public Function ProprietaDocumento(ByRef DBdata As OdbcConnection, Codice As Long) As DocumentProperty
        Try
            Return ProprietaDocumento(DBdata, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New DocumentProperty
        End Try
    End Function

#End Region

#Region "Original"
    ''' <summary>
    ''' Looks up a document by CODICE alone. Unlike PrelevaDocumentoDaCodice, it applies no DITTA or
    ''' STATO filter, so rows with any DITTA or a non-empty STATO are returned too. A missing code
    ''' is treated as an error: it is logged and a blank DocumentProperty is returned.
    ''' </summary>
    Public Function ProprietaDocumento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Codice As Long) As DocumentProperty
        Try
            Dim LineaSQL As String
            ProprietaDocumento = New DocumentProperty
            ' Codice is a Long, so it is concatenated as plain digits; for example, 42 gives
            ' SELECT * FROM dt_arch WHERE CODICE=42.
            LineaSQL = "SELECT * FROM dt_arch WHERE CODICE=" & Codice
            Dim DBCom As OdbcCommand = Nothing

            ' When the caller is inside a transaction, the command must be enlisted in it, because
            ' ADO.NET refuses to execute an ODBC command on a connection with a pending local
            ' transaction unless the command carries that transaction.
            If DBdataTran Is Nothing Then
                DBCom = New OdbcCommand(LineaSQL, DBdata)
            Else
                DBCom = New OdbcCommand(LineaSQL, DBdata, DBdataTran)
            End If

            Dim sqlDat As OdbcDataAdapter = New OdbcDataAdapter(DBCom)
            Dim dati As DataTable = New DataTable
            sqlDat.Fill(dati)
            If dati.Rows.Count > 0 Then
                ' The loop runs at most once. It positions the enumerator on the first row, which
                ' RiempiStrutturaDocumentProperty requires, and then exits. There is no ORDER BY,
                ' so if several rows share the code, the database decides which one comes first.
                Dim riga As IEnumerator(Of DataRow) = dati.Rows.GetEnumerator
                Do While riga.MoveNext
                    ProprietaDocumento = RiempiStrutturaDocumentProperty(riga)
                    Exit Do
                Loop
            Else
                ' Thrown only to reach the Catch below, so an unknown code is logged before the
                ' blank DocumentProperty is returned.
                Throw New Exception("Cannot find a document with CODICE = " & Codice.ToString)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ProprietaDocumento = New DocumentProperty
        End Try
    End Function
#End Region

#End Region

#Region "Gestione Document DatiAggiuntivi"


#Region "Overload"
    ''' <summary>
    ''' Opens and closes its own connection like the other connection-less overloads, and returns a
    ''' blank DocumentProperty on any failure.
    ''' </summary>
    Public Function RecuperaDocumentoDaRiferimenti(ByVal Riferimento As String, ByVal TipoRiferimento As String, ByVal NumeroDelDocumento As String, ByVal TipoDocumento As String, ByVal EleIntestatario As String) As DocumentProperty
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            RecuperaDocumentoDaRiferimenti = RecuperaDocumentoDaRiferimenti(DBdata, Riferimento, TipoRiferimento, NumeroDelDocumento, TipoDocumento, EleIntestatario)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaDocumentoDaRiferimenti = New DocumentProperty
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
#End Region

#End Region

#Region "Gestione Document DatiAggiuntivi CrossDatabase"

#Region "Overload"
    ''' <summary>
    ''' Uses the caller's open connection and passes Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaDocumentoDaRiferimenti(ByRef DBdata As OdbcConnection, ByVal Riferimento As String, ByVal TipoRiferimento As String, ByVal NumeroDelDocumento As String, ByVal TipoDocumento As String, ByVal EleIntestatario As String) As DocumentProperty
        Try
            Return RecuperaDocumentoDaRiferimenti(DBdata, Nothing, Riferimento, TipoRiferimento, NumeroDelDocumento, TipoDocumento, EleIntestatario)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New DocumentProperty
        End Try
    End Function
#End Region

#Region "Original"
    ''' <summary>
    ''' Returns the newest matching version of a document found by its references. It returns a
    ''' blank DocumentProperty when nothing matches or the search fails. Each empty argument drops
    ''' its filter, and a Nothing argument also counts as empty, because in Visual Basic Nothing =
    ''' "" is True.
    ''' </summary>
    Public Function RecuperaDocumentoDaRiferimenti(ByRef DBdata As OdbcConnection, ByVal DBdataTran As OdbcTransaction, ByVal Riferimento As String, ByVal TipoRiferimento As String, ByVal NumeroDelDocumento As String, ByVal TipoDocumento As String, ByVal EleIntestatario As String) As DocumentProperty
        Try
            Dim LineaSQL As String
            Dim Parametri As New List(Of String)
            RecuperaDocumentoDaRiferimenti = New DocumentProperty
            ' At least one of Riferimento, TipoRiferimento or NumeroDelDocumento must be
            ' non-empty. TipoDocumento and EleIntestatario alone do not pass this check, so such a
            ' call is logged and yields a blank record.
            If Riferimento = "" AndAlso TipoRiferimento = "" AndAlso NumeroDelDocumento = "" Then
                Throw New Exception("per prelevare il documento necessario almeno un parametro")
            End If
            LineaSQL = "SELECT * FROM dt_arch"
            ' Rows match when DITTA is null, empty or equal to Login.Azienda, and only rows with a
            ' null or empty STATO qualify. The first ? belongs to the DITTA test, which is why
            ' Login.Azienda is the first entry added to Parametri.
            LineaSQL &= " WHERE (DITTA IS NULL OR DITTA=? OR DITTA='') AND " & _
                                                               " (STATO IS NULL OR STATO='')"
            Parametri.Add(Login.Azienda & "")
            ' Riferimento is written into the SQL text after Utility.ValidateString instead of
            ' being bound, so it adds no entry to Parametri. This keeps the list in step with the
            ' ? markers that follow.
            If Not Riferimento = "" Then LineaSQL = LineaSQL & " AND RIFERIMENTO='" & Utility.ValidateString(Riferimento, TelnoVan.TelnoVan.MatchType.Beginning) & "'"
            If Not TipoRiferimento = "" Then
                ' ODBC binds ? markers by position, so each marker appended here must have its
                ' value added in the same order. For example, with TipoRiferimento 'ORD' and
                ' TipoDocumento 'FT', Parametri becomes Azienda, 'ORD', 'FT', matching the three
                ' markers.
                LineaSQL = LineaSQL & " AND TIPORIFERIMENTO=?"
                Parametri.Add(TipoRiferimento)
            End If
            If Not NumeroDelDocumento = "" Then
                LineaSQL = LineaSQL & " AND NUMERO=?"
                Parametri.Add(NumeroDelDocumento)
            End If
            If Not TipoDocumento = "" Then
                LineaSQL = LineaSQL & " AND TIPO=?"
                Parametri.Add(TipoDocumento)
            End If
            If Not EleIntestatario = "" Then
                LineaSQL = LineaSQL & " AND ELEINTESTATARIO=?"
                Parametri.Add(EleIntestatario)
            End If
            ' Newest first: if versions 1, 2 and 3 match, the first row is version 3, and that is
            ' the one returned.
            LineaSQL = LineaSQL & " ORDER BY VERSIONE DESC"
            Dim DBCom As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCom = New OdbcCommand(LineaSQL, DBdata)
            Else
                DBCom = New OdbcCommand(LineaSQL, DBdata, DBdataTran)
            End If
            ' Every value is bound as a string under the name '?'. ODBC ignores the name, so only
            ' the order of these calls matters.
            For Each Valore As String In Parametri
                DBCom.Parameters.AddWithValue("?", Valore)
            Next
            Dim sqlDat As OdbcDataAdapter = New OdbcDataAdapter(DBCom)
            Dim dati As DataTable = New DataTable
            sqlDat.Fill(dati)
            If dati.Rows.Count > 0 Then
                Dim riga As IEnumerator(Of DataRow) = dati.Rows.GetEnumerator
                ' Reads only the first row, which has the highest VERSIONE, then leaves the loop.
                Do While riga.MoveNext
                    RecuperaDocumentoDaRiferimenti = RiempiStrutturaDocumentProperty(riga)
                    Exit Do
                Loop
            Else
                ' No match is not treated as an error here. Nothing is logged, unlike in
                ' ProprietaDocumento.
                RecuperaDocumentoDaRiferimenti = New DocumentProperty
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaDocumentoDaRiferimenti = New DocumentProperty
        End Try
    End Function
#End Region

#End Region

#Region "Gestione Document DatiAggiuntivi LISTA"

#Region "Overload"
    ''' <summary>
    ''' Connection-less form of the list search. On failure it returns Nothing rather than an empty
    ''' list.
    ''' </summary>
    Public Function RecuperaDocumentiDaRiferimenti(ByVal Riferimento As String, ByVal TipoRiferimento As String, ByVal NumeroDelDocumento As String, ByVal TipoDocumento As String, ByVal EleIntestatario As String) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            RecuperaDocumentiDaRiferimenti = RecuperaDocumentiDaRiferimenti(DBdata, Riferimento, TipoRiferimento, NumeroDelDocumento, TipoDocumento, EleIntestatario)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaDocumentiDaRiferimenti = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

#End Region

#End Region

#Region "Gestione Document DatiAggiuntivi LISTA CROSSDATABASE"

#Region "Overload"
    ''' <summary>
    ''' Uses the caller's open connection outside any transaction; failures return Nothing.
    ''' </summary>
    Public Function RecuperaDocumentiDaRiferimenti(ByRef DBdata As OdbcConnection, ByVal Riferimento As String, ByVal TipoRiferimento As String, ByVal NumeroDelDocumento As String, ByVal TipoDocumento As String, ByVal EleIntestatario As String) As ArrayList
        Try
            Return RecuperaDocumentiDaRiferimenti(DBdata, Nothing, Riferimento, TipoRiferimento, NumeroDelDocumento, TipoDocumento, EleIntestatario)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Original"
    ''' <summary>
    ''' Uses the same filters, parameter order and version sort as RecuperaDocumentoDaRiferimenti,
    ''' but returns every matching row as a DocumentProperty in an ArrayList. An empty ArrayList
    ''' means no match. Nothing means the search failed, which includes a call without Riferimento,
    ''' TipoRiferimento or NumeroDelDocumento.
    ''' </summary>
    Public Function RecuperaDocumentiDaRiferimenti(ByRef DBdata As OdbcConnection, ByVal DBdataTran As OdbcTransaction, ByVal Riferimento As String, ByVal TipoRiferimento As String, ByVal NumeroDelDocumento As String, ByVal TipoDocumento As String, ByVal EleIntestatario As String) As ArrayList
        Try
            Dim nDocProp As New DocumentProperty
            Dim LineaSQL As String
            Dim ArrayRitorno As New ArrayList
            Dim Parametri As New List(Of String)
            If Riferimento = "" AndAlso TipoRiferimento = "" AndAlso NumeroDelDocumento = "" Then
                Throw New Exception("per prelevare il documento necessario almeno un parametro")
            End If
            LineaSQL = "SELECT * FROM dt_arch"
            LineaSQL = LineaSQL & " WHERE (DITTA IS NULL OR DITTA=? OR DITTA='') AND " & _
                                                               " (STATO IS NULL OR STATO='')"
            Parametri.Add(Login.Azienda & "")
            If Not Riferimento = "" Then LineaSQL = LineaSQL & " AND RIFERIMENTO='" & Utility.ValidateString(Riferimento, TelnoVan.TelnoVan.MatchType.Beginning) & "'"
            If Not TipoRiferimento = "" Then
                LineaSQL = LineaSQL & " AND TIPORIFERIMENTO=?"
                Parametri.Add(TipoRiferimento)
            End If
            If Not NumeroDelDocumento = "" Then
                LineaSQL = LineaSQL & " AND NUMERO=?"
                Parametri.Add(NumeroDelDocumento)
            End If
            If Not TipoDocumento = "" Then
                LineaSQL = LineaSQL & " AND TIPO=?"
                Parametri.Add(TipoDocumento)
            End If
            If Not EleIntestatario = "" Then
                LineaSQL = LineaSQL & " AND ELEINTESTATARIO=?"
                Parametri.Add(EleIntestatario)
            End If
            LineaSQL = LineaSQL & " ORDER BY VERSIONE DESC"

            Dim DBCom As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCom = New OdbcCommand(LineaSQL, DBdata)
            Else
                DBCom = New OdbcCommand(LineaSQL, DBdata, DBdataTran)
            End If
            For Each Valore As String In Parametri
                DBCom.Parameters.AddWithValue("?", Valore)
            Next

            Dim sqlDat As OdbcDataAdapter = New OdbcDataAdapter(DBCom)
            Dim dati As DataTable = New DataTable
            sqlDat.Fill(dati)
            If dati.Rows.Count > 0 Then
                Dim riga As IEnumerator(Of DataRow) = dati.Rows.GetEnumerator
                ' Each row is mapped on its own. A row whose mapping fails is still added, as the
                ' blank DocumentProperty that RiempiStrutturaDocumentProperty returns from its
                ' Catch.
                Do While riga.MoveNext
                    nDocProp = RiempiStrutturaDocumentProperty(riga)
                    ArrayRitorno.Add(nDocProp)
                Loop
            End If
            ' The list keeps the descending VERSIONE order, so index 0 holds the newest version.
            RecuperaDocumentiDaRiferimenti = ArrayRitorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaDocumentiDaRiferimenti = Nothing
        End Try
    End Function
#End Region

#End Region

#Region "Gestione Document Codice"

#Region "Overload"
    ''' <summary>
    ''' Opens its own connection, looks the document up by code and closes the connection. A blank
    ''' DocumentProperty is returned on failure.
    ''' </summary>
    Public Function PrelevaDocumentoDaCodice(ByVal CodiceDoc As Integer) As DocumentProperty
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            PrelevaDocumentoDaCodice = PrelevaDocumentoDaCodice(DBData, Nothing, CodiceDoc)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            PrelevaDocumentoDaCodice = New DocumentProperty
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
#End Region

#Region "Overload con Codice"
    ''' <summary>
    ''' Runs on the caller-owned connection without a transaction.
    ''' </summary>
    Public Function PrelevaDocumentoDaCodice(ByRef DBdata As OdbcConnection, ByVal CodiceDoc As Integer) As DocumentProperty
        Try
            Return PrelevaDocumentoDaCodice(DBdata, Nothing, CodiceDoc)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New DocumentProperty
        End Try
    End Function
#End Region

#Region "Original"
    ''' <summary>
    ''' Looks up a document by CODICE like ProprietaDocumento, but also applies the DITTA and STATO
    ''' filters of the reference searches. A code whose row has a non-empty STATO or a different
    ''' DITTA therefore yields a blank DocumentProperty. No match returns that blank record without
    ''' logging.
    ''' </summary>
    Public Function PrelevaDocumentoDaCodice(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceDoc As Integer) As DocumentProperty
        Dim LineaSQL As String
        Try
            Dim DocProp As New DocumentProperty
            LineaSQL = "SELECT * FROM dt_arch WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?  ) AND (STATO IS NULL OR STATO='')"
            ' CodiceDoc is an Integer concatenated as digits, so the only bound parameter is the
            ' DITTA value.
            LineaSQL = LineaSQL & " AND CODICE = " & CodiceDoc
            ' If several rows share the code, the descending VERSIONE sort makes the highest
            ' version the one returned.
            LineaSQL = LineaSQL & " ORDER BY VERSIONE DESC"
            Dim DBCom As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DBCom = New OdbcCommand(LineaSQL, DBdata)
            Else
                DBCom = New OdbcCommand(LineaSQL, DBdata, DBDataTran)
            End If
            ' Binds the single ? in the DITTA condition. It must be added before Fill executes the
            ' command.
            DBCom.Parameters.AddWithValue("?", Login.Azienda & "")
            Dim sqlDat As OdbcDataAdapter = New OdbcDataAdapter(DBCom)
            Dim dati As DataTable = New DataTable
            sqlDat.Fill(dati)
            If dati.Rows.Count > 0 Then
                Dim riga As IEnumerator(Of DataRow) = dati.Rows.GetEnumerator
                Do While riga.MoveNext
                    DocProp = RiempiStrutturaDocumentProperty(riga)
                    Exit Do
                Loop
            Else
                Return New DocumentProperty
            End If
            Return DocProp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            PrelevaDocumentoDaCodice = New DocumentProperty
        End Try
    End Function
#End Region

#End Region

#Region "Gestione Document ChiaveDoc"

#Region "Overload"
    ''' <summary>
    ''' Opens its own connection and runs the key-based lookup outside any transaction. It returns a
    ''' blank DocumentProperty when opening the connection or the lookup fails.
    ''' </summary>
    Public Function PrelevaDocumentoDaChiaveDoc(ByVal ChiaveDocumento As Integer, ByVal TipoRiferimento As String) As DocumentProperty
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            PrelevaDocumentoDaChiaveDoc = PrelevaDocumentoDaChiaveDoc(DBdata, Nothing, ChiaveDocumento, TipoRiferimento)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            PrelevaDocumentoDaChiaveDoc = New DocumentProperty
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
#End Region

#Region "Overload con Codice"
    ''' <summary>
    ''' Uses the caller's open connection without a transaction. On failure this overload returns
    ''' Nothing, not a blank DocumentProperty as the other single-record overloads do, so callers
    ''' must test for Nothing.
    ''' </summary>
    Public Function PrelevaDocumentoDaChiaveDoc(ByRef DBdata As OdbcConnection, ByVal ChiaveDocumento As Integer, ByVal TipoRiferimento As String) As DocumentProperty
        Try
            Return PrelevaDocumentoDaChiaveDoc(DBdata, Nothing, ChiaveDocumento, TipoRiferimento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#End Region

End Class
