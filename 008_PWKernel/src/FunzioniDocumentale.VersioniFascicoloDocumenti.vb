REM  *******************************************************************************
REM  PWDocumentale: contiene le classi e funzioni per la gestione del documentale
REM  Natura dei parametri dell'identificatore documento:
REM      CodiceDocumento è un lungo , può essere diverso a seconda della versione del documento
REM      AliasDocumento è un lungo costante ed identifica la serie di versioni di un documento
REM  *******************************************************************************

Imports System.IO

Imports System.Web
Imports System.Runtime.Serialization.Formatters.Binary
Imports Ionic.Zip
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan.TelnoVanWeb


Partial Public Class FunzioniDocumentale

#Region "Lettura DocumentProperty senza versionati"

    ''' <summary>
    ''' Metodo che ritorna una struttura documento corrispondente al file versione 
    ''' originale del documento specificato dalla codice del documento senza versione
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="ChiaveDocumento">Identificativo del documento phisycal asset</param>
    ''' <param name="TipoRiferimento">Tipo Riferimento documetni Wcs</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PrelevaDocumentoDaChiaveDoc(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveDocumento As Integer, _
                                                ByVal TipoRiferimento As String) As DocumentProperty
        Try
            Dim Documento = New FunzioniDocumentale.DocumentProperty
            Dim DBCmd As OdbcCommand
            Dim DBAdapter As Odbc.OdbcDataAdapter   ' adapter dei dati di lavoro
            Dim DBValiditaResult As DataTable

            Dim strSQLSquery As String = "SELECT * FROM dt_arch"
            ' Rows with a NULL or empty DITTA are visible to every company. Other rows are visible
            ' only to the company of the current login.
            strSQLSquery &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            ' Only rows with no STATO value are read. Rows carrying any state are left out of this
            ' lookup.
            strSQLSquery &= " AND (STATO IS NULL OR STATO='')"
            ' The same key filters both the numeric ALIAS column and the text RIFERIMENTO column.
            ' A row matches only when both hold it: for key 42, ALIAS=42 and RIFERIMENTO='42'.
            strSQLSquery &= " AND ALIAS=" & ChiaveDocumento
            ' This is the only bound parameter in the query. Any "?" added before it shifts the
            ' positional binding.
            strSQLSquery &= " AND TIPORIFERIMENTO=?"
            strSQLSquery &= " AND RIFERIMENTO='" & ChiaveDocumento & "'"

            strSQLSquery &= " ORDER BY VERSIONE DESC"

            DBCmd = Nothing
            ' A command on a connection with a pending transaction must be enlisted in it, or
            ' ADO.NET rejects it. Passing Nothing runs the query outside any transaction.
            If DBDataTran Is Nothing Then
                DBCmd = New OdbcCommand(strSQLSquery, DBdata)
            Else
                DBCmd = New OdbcCommand(strSQLSquery, DBdata, DBDataTran)
            End If
            ' ODBC binds "?" placeholders by position, not by name, so this must stay the only
            ' parameter and match the single "?". A Nothing reference type becomes an empty
            ' string. That matches rows whose TIPORIFERIMENTO is empty, but not rows where it is
            ' NULL.
            DBCmd.Parameters.AddWithValue("@TipoRiferimento", If(TipoRiferimento, ""))
            DBAdapter = New Odbc.OdbcDataAdapter(DBCmd)
            DBValiditaResult = New DataTable
            DBAdapter.Fill(DBValiditaResult)
            ' Rows arrive in descending VERSIONE order, so the first row is the highest version
            ' and the loop stops after it. With no rows the result is Nothing, the same value
            ' returned on an error.
            If DBValiditaResult.Rows.Count > 0 Then
                For Each DBValiditaRow As DataRow In DBValiditaResult.Rows
                    Documento = RiempiStrutturaDocumentProperty(DBValiditaRow)
                    Exit For
                Next
            Else
                Return Nothing
            End If
            Return Documento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Lista DocumentProperty versioni originali"

    ''' <summary>
    ''' Metodo che ritorna la lista delle strutture documento corrispondenti ai file versione 
    ''' originali del documento
    ''' </summary>
    ''' <param name="ChiaveDocumento"></param>
    ''' <param name="TipoRiferimento"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaDocumentoDaChiaveDoc(ByVal ChiaveDocumento As Integer, ByVal TipoRiferimento As String) As ArrayList
        ' This overload owns its connection. It opens the connection from the login's company
        ' connection string and does not start a transaction.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing
            Dim Documento = RecuperaListaDocumentoDaChiaveDoc(DBdata, DBdataTran, ChiaveDocumento, TipoRiferimento)
            DBdata.Close()
            Return Documento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' This closes the connection when the inner call throws before the explicit Close
            ' above.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Metodo che ritorna la lista delle strutture documento corrispondenti ai file versione 
    ''' originali del documento
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="ChiaveDocumento"></param>
    ''' <param name="TipoRiferimento"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaDocumentoDaChiaveDoc(ByRef DBdata As OdbcConnection, ByVal ChiaveDocumento As Integer, ByVal TipoRiferimento As String) As ArrayList
        Try
            ' Passing Nothing means the command is built without a transaction. The caller's
            ' connection must already be open and must have no pending transaction.
            Return RecuperaListaDocumentoDaChiaveDoc(DBdata, Nothing, ChiaveDocumento, TipoRiferimento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Metodo che ritorna la lista delle strutture documento corrispondenti ai file versione 
    ''' originali del documento
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="ChiaveDocumento"></param>
    ''' <param name="TipoRiferimento"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaDocumentoDaChiaveDoc(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveDocumento As Integer, _
                                                          ByVal TipoRiferimento As String) As ArrayList
        Try
            Dim listDoc As New ArrayList
            Dim DBCmd As OdbcCommand
            Dim DBAdapter As Odbc.OdbcDataAdapter   ' adapter dei dati di lavoro
            Dim DBResult As DataTable

            Dim strSQLSquery As String = "SELECT * FROM dt_arch"
            strSQLSquery &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            strSQLSquery &= " AND (STATO IS NULL OR STATO='')"
            strSQLSquery &= " AND ALIAS=" & ChiaveDocumento
            strSQLSquery &= " AND TIPORIFERIMENTO=?"
            strSQLSquery &= " AND RIFERIMENTO='" & ChiaveDocumento & "'"

            strSQLSquery &= " ORDER BY VERSIONE DESC"

            DBCmd = Nothing
            If DBDataTran Is Nothing Then
                DBCmd = New OdbcCommand(strSQLSquery, DBdata)
            Else
                DBCmd = New OdbcCommand(strSQLSquery, DBdata, DBDataTran)
            End If
            DBCmd.Parameters.AddWithValue("@TipoRiferimento", If(TipoRiferimento, ""))
            DBAdapter = New Odbc.OdbcDataAdapter(DBCmd)
            DBResult = New DataTable
            DBAdapter.Fill(DBResult)

            For Each DBRow As DataRow In DBResult.Rows
                listDoc.Add(RiempiStrutturaDocumentProperty(DBRow))
            Next

            Return listDoc
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Lettura DocumentProperty senza versionati"

    ''' <summary>
    ''' Restituisce il documento corrispondente al codice univoco
    ''' </summary>
    ''' <param name="Codice">Codice del documento senza versione</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaDocumentoDaCodice(ByVal Codice As String) As DocumentProperty
        ' This overload owns its connection, which is closed in Finally on both the success and
        ' error paths.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing
            Dim Documento = RecuperaDocumentoDaCodice(DBdata, DBdataTran, Codice)
            DBdata.Close()
            Return Documento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Restituisce il documento corrispondente al codice univoco
    ''' </summary>
    ''' <param name="DBData">Codice del documento senza versione</param>
    ''' <param name="Codice"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaDocumentoDaCodice(ByRef DBData As OdbcConnection, ByVal Codice As String) As DocumentProperty
        Try
            Return RecuperaDocumentoDaCodice(DBData, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce il documento corrispondente al codice univoco
    ''' </summary>
    ''' <param name="DBData">Codice del documento senza versione</param>
    ''' <param name="DBDataTran">Apertura transazione per scrittura dati</param>
    ''' <param name="Codice"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaDocumentoDaCodice(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String) As DocumentProperty
        Try
            Dim Documento = New FunzioniDocumentale.DocumentProperty
            Dim DBCmd As OdbcCommand
            Dim DBAdapter As Odbc.OdbcDataAdapter   ' adapter dei dati di lavoro
            Dim DBValiditaResult As DataTable

            Dim strSQLSquery As String = "SELECT * FROM dt_arch"
            strSQLSquery &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            strSQLSquery &= " AND (STATO IS NULL OR STATO='')"
            ' The code is compared as a quoted text literal after passing through
            ' Utility.ValidateString. Unlike TipoRiferimento, it is not bound as a parameter.
            strSQLSquery &= " AND CODICE = '" & Utility.ValidateString(Codice, MatchType.Exact) & "'"

            ' This ordering decides which row the loop below leaves as the result.
            strSQLSquery &= " ORDER BY VERSIONE DESC"

            DBCmd = Nothing
            If DBDataTran Is Nothing Then
                DBCmd = New OdbcCommand(strSQLSquery, DBData)
            Else
                DBCmd = New OdbcCommand(strSQLSquery, DBData, DBDataTran)
            End If
            DBAdapter = New Odbc.OdbcDataAdapter(DBCmd)
            DBValiditaResult = New DataTable
            DBAdapter.Fill(DBValiditaResult)

            ' Each row overwrites the previous one. With the descending VERSIONE order, the result
            ' therefore comes from the lowest-version row. If no row matches, the caller gets an
            ' empty DocumentProperty rather than Nothing, unlike PrelevaDocumentoDaChiaveDoc.
            For Each DBValiditaRow As DataRow In DBValiditaResult.Rows
                Documento = RiempiStrutturaDocumentProperty(DBValiditaRow)
            Next

            Return Documento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Liste di codici versioni Documento"

    ''' <summary>
    ''' Metodo che ritorna la lista dei codici delle versioni di un documento. 
    ''' La lista è in ordine di versione discendente e separati da una "," 
    ''' partendo dall'ultima versione/versione attiva(CodiceVersioneAtt)
    ''' </summary>
    ''' <param name="CodiceDoc">Alias del documento che si vuole ricercare</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaCodiciVersioniDocumento(ByVal CodiceDoc As Integer) As String
        ' This overload owns its connection. It returns "" on error, matching the inner overloads.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing
            Dim ListaCodici As String = RecuperaListaCodiciVersioniDocumento(DBdata, DBdataTran, CodiceDoc)
            DBdata.Close()
            Return ListaCodici
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Metodo che ritorna la lista dei codici delle versioni di un documento. 
    ''' La lista è in ordine di versione discendente e separati da una "," 
    ''' partendo dall'ultima versione/versione attiva(CodiceVersioneAtt)
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="CodiceDoc">Codice dell'oggetto documento che si vuole ricercare</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaCodiciVersioniDocumento(ByRef DBdata As OdbcConnection, ByVal CodiceDoc As Integer) As String
        Try
            Return RecuperaListaCodiciVersioniDocumento(DBdata, Nothing, CodiceDoc)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Metodo che ritorna la lista dei codici delle versioni di un documento. 
    ''' La lista è in ordine di versione discendente e separati da una "," 
    ''' partendo dall'ultima versione/versione attiva(CodiceVersioneAtt)
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="CodiceDoc">Codice dell'oggetto documento che si vuole ricercare</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaCodiciVersioniDocumento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceDoc As Integer) As String
        Try
            Dim Documento As DocumentProperty = ProprietaDocumento(DBdata, DBdataTran, CodiceDoc)
            ' A Codice of zero or less is treated as no document found. The exception only carries
            ' the requested code into the log, and the method then returns "".
            If Documento.Codice <= 0 Then Throw New Exception("er_ProprietaDocumento_" & CodiceDoc)

            Return RecuperaListaCodiciVersioniDocumento(DBdata, DBdataTran, Documento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' An error and a document with no other versions both give "". Callers cannot tell
            ' them apart.
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' CodiceVersioneAtt groups every version of one document, so all rows sharing it are versions
    ''' of the same series.
    ''' </summary>
    Public Function RecuperaListaCodiciVersioniDocumento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Documento As FunzioniDocumentale.DocumentProperty) As String
        Try
            Dim ListCodVersionati As String = ""
            Dim DBCmd As OdbcCommand
            Dim DBAdapter As Odbc.OdbcDataAdapter   ' adapter dei dati di lavoro
            Dim DBResult As DataTable
            ' Unlike the other queries, this one filters on neither DITTA nor STATO. It excludes
            ' the document's own code and sorts by CODICE, not VERSIONE. For example, with rows
            ' 12, 9 and 7 and the document's own code 12, the result is "9,7".
            Dim strSQLSquery As String = "SELECT * FROM dt_arch" _
                                         & " WHERE CODICEVERSIONEATT=" & Documento.CodiceVersioneAtt _
                                         & " AND CODICE<>" & Documento.Codice
            strSQLSquery &= " ORDER BY CODICE DESC"
            DBCmd = Nothing
            If DBdataTran Is Nothing Then
                DBCmd = New OdbcCommand(strSQLSquery, DBdata)
            Else
                DBCmd = New OdbcCommand(strSQLSquery, DBdata, DBdataTran)
            End If
            DBAdapter = New Odbc.OdbcDataAdapter(DBCmd)
            DBResult = New DataTable
            DBAdapter.Fill(DBResult)
            For Each DBValiditaRow As DataRow In DBResult.Rows
                ListCodVersionati &= DBValiditaRow!CODICE & ","
            Next
            ' Only the trailing separator from the loop is removed. An empty result stays "".
            If ListCodVersionati.EndsWith(",") Then ListCodVersionati = ListCodVersionati.TrimEnd(","c)
            Return ListCodVersionati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

#End Region

#Region "Lista versioni degli oggetti documento"
    ''' <summary>
    ''' Metodo che ritorna la lista delle versioni di un documento.
    ''' </summary>
    ''' <param name="CodiceDoc">Codice dell'oggetto documento che si vuole ricercare</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaVersioniDocumento(ByVal CodiceDoc As Integer) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing
            Dim ListaDoc As ArrayList = RecuperaListaVersioniDocumento(DBdata, DBdataTran, CodiceDoc)
            DBdata.Close()
            Return ListaDoc
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function


    ''' <summary>
    ''' Metodo che ritorna la lista delle versioni di un documento.
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="CodiceDoc">Codice dell'oggetto documento che si vuole ricercare</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaVersioniDocumento(ByRef DBdata As OdbcConnection, ByVal CodiceDoc As Integer) As ArrayList
        Try
            Return RecuperaListaVersioniDocumento(DBdata, Nothing, CodiceDoc)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Metodo che ritorna la lista delle versioni di un documento.
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="CodiceDoc">Codice dell'oggetto documento che si vuole ricercare</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaVersioniDocumento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceDoc As Integer) As ArrayList
        Try
            'recupera la proprietà del documento
            Dim Documento As DocumentProperty = ProprietaDocumento(DBdata, DBdataTran, CodiceDoc)
            'verifica se esiste un documento strutturato
            If Documento.Codice <= 0 Then Throw New Exception("er_ProprietaDocumento_" & CodiceDoc)

            ' The lookup has already confirmed a Codice greater than zero, so the list query
            ' always receives a resolved document.
            Return RecuperaListaVersioniDocumento(DBdata, DBdataTran, Documento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Metodo che ritorna la lista delle versioni di un documento.
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="Documento">Oggetto documento di cui si vogliono le versioni</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaVersioniDocumento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Documento As FunzioniDocumentale.DocumentProperty) As ArrayList
        Try
            Dim listDoc As New ArrayList
            Dim DBCmd As OdbcCommand
            Dim DBAdapter As Odbc.OdbcDataAdapter   ' adapter dei dati di lavoro
            Dim DBResult As DataTable

            ' The document's own row is included, because only the company and CODICEVERSIONEATT
            ' are filtered. STATO is not checked here.
            Dim strSQLSquery As String = "SELECT * FROM dt_arch" _
                                         & " WHERE (DITTA IS NULL OR DITTA=''" _
                                         & " OR DITTA='" & Login.Azienda & "')" _
                                         & " AND CODICEVERSIONEATT=" & Documento.CodiceVersioneAtt
            ' The order is by CODICE, descending, not by VERSIONE.
            strSQLSquery &= " ORDER BY CODICE DESC"

            DBCmd = Nothing
            If DBdataTran Is Nothing Then
                DBCmd = New OdbcCommand(strSQLSquery, DBdata)
            Else
                DBCmd = New OdbcCommand(strSQLSquery, DBdata, DBdataTran)
            End If
            DBAdapter = New Odbc.OdbcDataAdapter(DBCmd)
            DBResult = New DataTable
            DBAdapter.Fill(DBResult)

            For Each DBRow As DataRow In DBResult.Rows
                listDoc.Add(RiempiStrutturaDocumentProperty(DBRow))
            Next

            Return listDoc
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Controllo documenti nel fascicolo"
    ''' <summary>
    ''' This overload owns its connection and returns Errore on any failure, including a failed
    ''' connection.
    ''' </summary>
    Public Function ControllaPresenzaDocumentiInFascicolo(ByVal CodiceDoc As Integer) As stResult
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing
            Dim Risultato As stResult = ControllaPresenzaDocumentiInFascicolo(DBdata, DBdataTran, CodiceDoc)
            ' Errore from the inner call is raised here, so the log records the requested code.
            ' The caller still receives Errore, so there are three outcomes: Vero, Falso, Errore.
            If Risultato = stResult.Errore Then Throw New Exception("er_ControllaPresenzaDocumentiInFascicolo_" & CodiceDoc)
            DBdata.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Errore
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' The caller's connection must be open and must have no pending transaction, since the command
    ''' is built without one.
    ''' </summary>
    Public Function ControllaPresenzaDocumentiInFascicolo(ByRef DBdata As OdbcConnection, ByVal Codice As Integer) As stResult
        Try
            Return ControllaPresenzaDocumentiInFascicolo(DBdata, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Errore
        End Try
    End Function

    Public Function ControllaPresenzaDocumentiInFascicolo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As Integer) As stResult
        Try
            Dim DBCmd As OdbcCommand

            ' Only active versions count (rows where CODICE equals CODICEVERSIONEATT) whose
            ' DOCPADRE is the given code. The given code itself is excluded by the next condition.
            Dim strSQLSquery As String = "SELECT COUNT(CODICE) FROM dt_arch" _
                                         & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')" _
                                         & " AND CODICE = CODICEVERSIONEATT" _
                                         & " AND DOCPADRE = " & Codice
            ' Without this, a document whose DOCPADRE points to itself would count as one of its
            ' own children.
            strSQLSquery &= " AND CODICE <> " & Codice

            DBCmd = Nothing
            If DBdataTran Is Nothing Then
                DBCmd = New OdbcCommand(strSQLSquery, DBdata)
            Else
                DBCmd = New OdbcCommand(strSQLSquery, DBdata, DBdataTran)
            End If

            ' ExecuteScalar returns an Object, and this comparison relies on late binding to
            ' compare it with zero. COUNT yields a number even when no rows match.
            If DBCmd.ExecuteScalar() > 0 Then Return stResult.Vero

            Return stResult.Falso
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Errore
        End Try
    End Function
#End Region

#Region "Liste documenti per comunicazione"
    ''' <summary>
    ''' This overload owns its connection. Nothing means an error, while an empty list means the
    ''' lookup succeeded with nothing to list.
    ''' </summary>
    Public Function RecuperaListaDocumentiFascicolo(ByVal CodiceDoc As Integer, ByVal IncludiDocPadre As Boolean) As List(Of DocumentProperty)
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing
            Dim ListaDoc As List(Of DocumentProperty) = RecuperaListaDocumentiFascicolo(DBdata, DBdataTran, CodiceDoc, IncludiDocPadre)
            DBdata.Close()
            Return ListaDoc
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaListaDocumentiFascicolo(ByRef DBdata As OdbcConnection, ByVal CodiceDoc As Integer, ByVal IncludiDocPadre As Boolean) As List(Of DocumentProperty)
        Try
            Return RecuperaListaDocumentiFascicolo(DBdata, Nothing, CodiceDoc, IncludiDocPadre)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaListaDocumentiFascicolo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                            ByVal CodiceDoc As Integer, ByVal IncludiDocPadre As Boolean) As List(Of DocumentProperty)
        Try
            'recupera la proprietà del documento
            Dim Documento As DocumentProperty = ProprietaDocumento(DBdata, DBdataTran, CodiceDoc)
            'verifica se esiste un documento strutturato
            If Documento.Codice <= 0 Then Throw New Exception("er_ProprietaDocumento_" & CodiceDoc)

            Return RecuperaListaDocumentiFascicolo(DBdata, DBdataTran, Documento, IncludiDocPadre)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' The given Documento is added as passed, without being re-read. The child rows are read fresh
    ''' from dt_arch.
    ''' </summary>
    Public Function RecuperaListaDocumentiFascicolo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                           ByVal Documento As FunzioniDocumentale.DocumentProperty, ByVal IncludiDocPadre As Boolean) As List(Of DocumentProperty)
        Try
            Dim listDoc As New List(Of DocumentProperty)
            ' When requested, the parent goes first, ahead of the children. The children follow in
            ' descending CODICE order.
            If IncludiDocPadre Then listDoc.Add(Documento)

            Dim DBCmd As OdbcCommand
            Dim DBAdapter As Odbc.OdbcDataAdapter   ' adapter dei dati di lavoro
            Dim DBResult As DataTable

            Dim strSQLSquery As String = "SELECT * FROM dt_arch" _
                                         & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')" _
                                         & " AND CODICE = CODICEVERSIONEATT" _
                                         & " AND DOCPADRE = " & Documento.CodiceVersioneAtt
            ' Excluding the parent's own code keeps it from appearing twice when IncludiDocPadre
            ' is True and its DOCPADRE points to itself.
            strSQLSquery &= " AND CODICE <> " & Documento.Codice
            strSQLSquery &= " ORDER BY CODICE DESC"

            DBCmd = Nothing
            If DBdataTran Is Nothing Then
                DBCmd = New OdbcCommand(strSQLSquery, DBdata)
            Else
                DBCmd = New OdbcCommand(strSQLSquery, DBdata, DBdataTran)
            End If
            DBAdapter = New Odbc.OdbcDataAdapter(DBCmd)
            DBResult = New DataTable
            DBAdapter.Fill(DBResult)

            For Each DBRow As DataRow In DBResult.Rows
                listDoc.Add(RiempiStrutturaDocumentProperty(DBRow))
            Next

            Return listDoc
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' This overload owns its connection and closes it in Finally whether the inner call succeeds
    ''' or throws.
    ''' </summary>
    Public Function RecuperaListaDocumentiComunicazione(ByVal ChiaveComunicazione As Integer) As List(Of DocumentProperty)
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing
            Dim ListaDoc As List(Of DocumentProperty) = RecuperaListaDocumentiComunicazione(DBdata, DBdataTran, ChiaveComunicazione)
            DBdata.Close()
            Return ListaDoc
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Nothing is passed as the transaction. The connection must be open and must have no pending
    ''' transaction.
    ''' </summary>
    Public Function RecuperaListaDocumentiComunicazione(ByRef DBdata As OdbcConnection, _
                                                        ByVal ChiaveComunicazione As Integer) As List(Of DocumentProperty)
        Try
            Return RecuperaListaDocumentiComunicazione(DBdata, Nothing, ChiaveComunicazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
#End Region

End Class
