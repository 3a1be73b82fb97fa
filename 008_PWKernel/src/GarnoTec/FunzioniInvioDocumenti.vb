' Reads queued outgoing-mail data from the company database: document attachments from
' dt_arch_mailatr_doc and recipients from dt_arch_mailatr_des, turning each row into a
' DocMailInTransito or DestinatarioMailInTransito. Each lookup has three overloads: one opens and
' closes its own ODBC connection from Login.DBAziendaString, one borrows an open connection, and
' one also takes an optional transaction. The first two forward to the third, which runs the
' query, fills a DataTable and hands each row to a private filler. Every method logs exceptions
' through Utility.LogRecord and returns Nothing (or False) instead of rethrowing.
' CalcolaMailInTransito wraps the calculation in a transaction on one connection while giving the
' callee a second, separate connection.
Imports PWKernel
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Data.Common

Namespace Global.PWKernel
Partial Public Class FunzioniInvioDocumenti


#Region "Gestione Mail Under Processing (Documenti)"

    ''' <summary>
    ''' Expects an enumerator already moved onto a DataRow by the caller's MoveNext. Columns are
    ''' read by name through late binding on Current. Any failed read or conversion ends in the
    ''' Catch, so the caller receives Nothing for that row.
    ''' </summary>
    Private Function RiempiStrutturaDocMailInTransito(ByVal RigheDati As System.Collections.IEnumerator) As DocMailInTransito
        Try
            Dim DocMail As New DocMailInTransito

            DocMail.Inuse = RigheDati.Current("INUSE")
            DocMail.UserInuse = RigheDati.Current("USERINUSE")
            DocMail.PrgInuse = RigheDati.Current("PRGINUSE")

            DocMail.Chiave = RigheDati.Current("CHIAVE")
            DocMail.ChiaveMail = RigheDati.Current("CHIAVEMAIL")

            DocMail.CodiceDoc = RigheDati.Current("CODICEDOC")
            DocMail.NumeroDoc = RigheDati.Current("NUMERODOC")
            DocMail.TipoDoc = RigheDati.Current("TIPODOC")
            DocMail.DataDoc = RigheDati.Current("DATADOC")
            DocMail.VersioneDoc = RigheDati.Current("VERSIONEDOC")
            DocMail.MimeDoc = RigheDati.Current("MIMEDOC")
            DocMail.DescrizioneDoc = RigheDati.Current("DESCRIZIONEDOC")

            ' Appending "" turns a DBNull into an empty string so the comparison works. A value
            ' other than the five listed sets no case and leaves TipoPercorsoDoc at its default.
            Select Case RigheDati.Current("TIPOPERCORSODOC") & ""
                Case "ASSOLUTO"
                    DocMail.TipoPercorsoDoc = FunzioniDocumentale.TipoPercorso.Assoluto
                Case "RELATIVO"
                    DocMail.TipoPercorsoDoc = FunzioniDocumentale.TipoPercorso.Relativo
                Case "DATABASE"
                    DocMail.TipoPercorsoDoc = FunzioniDocumentale.TipoPercorso.Database
                Case "ARXIVAR"
                    DocMail.TipoPercorsoDoc = FunzioniDocumentale.TipoPercorso.Arxivar
                Case "PWARCHIVIO"
                    DocMail.TipoPercorsoDoc = FunzioniDocumentale.TipoPercorso.PWArchivio
            End Select

            DocMail.PercorsoDoc = RigheDati.Current("PERCORSODOC")

            ' Unlike the path type, unknown codes fall back to Corretto. A NULL column becomes "",
            ' reaches Case Else and is treated as a correct file.
            Select Case RigheDati.Current("CONTROLLOFILE") & ""
                Case "C"
                    DocMail.ControlloFile = FunzioniDocumentale.ControlloFile.Corretto
                Case "E"
                    DocMail.ControlloFile = FunzioniDocumentale.ControlloFile.Errato
                Case "P"
                    DocMail.ControlloFile = FunzioniDocumentale.ControlloFile.Parziale
                Case Else
                    DocMail.ControlloFile = FunzioniDocumentale.ControlloFile.Corretto
            End Select

            ' Same C/E/P mapping and Corretto fallback, applied to the user-side check column.
            Select Case RigheDati.Current("CONTROLLOFILEUTENTE") & ""
                Case "C"
                    DocMail.ControlloFileUtente = FunzioniDocumentale.ControlloFile.Corretto
                Case "E"
                    DocMail.ControlloFileUtente = FunzioniDocumentale.ControlloFile.Errato
                Case "P"
                    DocMail.ControlloFileUtente = FunzioniDocumentale.ControlloFile.Parziale
                Case Else
                    DocMail.ControlloFileUtente = FunzioniDocumentale.ControlloFile.Corretto
            End Select

            DocMail.Comunicazione = RigheDati.Current("COMUNICAZIONE")
            DocMail.Obsoleto = RigheDati.Current("OBSOLETO")

            Return DocMail
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection and runs without a transaction, for callers that have no open
    ''' connection.
    ''' </summary>
    Public Function RecuperaListaDocMailInTransito(ByVal ChiaveMail As Integer) As System.Collections.ArrayList
        Dim DBdata As New OdbcConnection
        Try


            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Risultato As System.Collections.ArrayList
            Risultato = RecuperaListaDocMailInTransito(DBdata, Nothing, ChiaveMail)

            ' Closed here on success; the Finally only closes again if an exception skipped this
            ' line.
            DBdata.Close()

            Return Risultato


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Reached after an exception between Open and the explicit Close, so the connection is
            ' not left open.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without closing it; the caller keeps ownership.
    ''' </summary>
    Public Function RecuperaListaDocMailInTransito(ByRef DBdata As OdbcConnection, ByVal ChiaveMail As Integer) As System.Collections.ArrayList
        Try
            Dim Risultato As System.Collections.ArrayList
            Risultato = RecuperaListaDocMailInTransito(DBdata, Nothing, ChiaveMail)

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Core query for all attachments of one mail. The other two overloads end up here with
    ''' DBdataTran set to Nothing.
    ''' </summary>
    Public Function RecuperaListaDocMailInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveMail As Integer) As System.Collections.ArrayList
        Try
            Dim Risultato As New System.Collections.ArrayList

            Dim Query As String

            ' ChiaveMail is an Integer, so the concatenated text is only digits. For example, 42
            ' gives "... WHERE CHIAVEMAIL=42".
            Query = "SELECT * FROM dt_arch_mailatr_doc WHERE CHIAVEMAIL=" & ChiaveMail

            Dim TMPCommand As OdbcCommand = Nothing
            ' When the connection has a pending local transaction, ADO.NET requires the command to
            ' be bound to it. Without that binding, execution fails, so the transaction is passed
            ' whenever one is supplied.
            If DBdataTran Is Nothing Then
                TMPCommand = New OdbcCommand(Query, DBdata)
            Else
                TMPCommand = New OdbcCommand(Query, DBdata, DBdataTran)
            End If
            Dim TMPDataAdapter As New OdbcDataAdapter(TMPCommand)
            Dim TMPDataTable As New DataTable

            ' Fill reads every matching row into memory before the mapping loop starts.
            TMPDataAdapter.Fill(TMPDataTable)

            Dim TMPEnumerator As System.Collections.IEnumerator = TMPDataTable.Rows.GetEnumerator()

            ' Adds one entry per row. Zero rows return an empty list; Nothing is returned only
            ' when an exception is caught. A row whose mapping fails adds a Nothing element rather
            ' than stopping the loop.
            While TMPEnumerator.MoveNext
                Risultato.Add(RiempiStrutturaDocMailInTransito(TMPEnumerator))
            End While

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up one attachment by its own CHIAVE rather than by the mail key, using a private
    ''' connection.
    ''' </summary>
    Public Function RecuperaDocMailInTransito(ByVal ChiaveDocMail As Integer) As DocMailInTransito
        Dim DBdata As New OdbcConnection
        ' Left as Nothing so the core overload builds its command without a transaction.
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Risultato As DocMailInTransito
            Risultato = RecuperaDocMailInTransito(DBdata, DBdataTran, ChiaveDocMail)

            DBdata.Close()

            Return Risultato


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Borrowed-connection variant; it does not open or close DBdata.
    ''' </summary>
    Public Function RecuperaDocMailInTransito(ByRef DBdata As OdbcConnection, ByVal ChiaveDocMail As Integer) As DocMailInTransito
        Try
            Dim DBdataTran As OdbcTransaction = Nothing

            Dim Risultato As DocMailInTransito
            Risultato = RecuperaDocMailInTransito(DBdata, DBdataTran, ChiaveDocMail)

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaDocMailInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDocMail As Integer) As DocMailInTransito
        Try
            ' Starts from an empty structure, so a key with no matching row returns a blank
            ' DocMailInTransito, not Nothing.
            Dim Risultato As New DocMailInTransito
            Dim Query As String

            Query = "SELECT * FROM dt_arch_mailatr_doc WHERE CHIAVE=" & ChiaveDocMail

            Dim TMPCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                TMPCommand = New OdbcCommand(Query, DBdata)
            Else
                TMPCommand = New OdbcCommand(Query, DBdata, DBdataTran)
            End If
            Dim TMPDataAdapter As New OdbcDataAdapter(TMPCommand)
            Dim TMPDataTable As New DataTable

            TMPDataAdapter.Fill(TMPDataTable)

            Dim TMPEnumerator As System.Collections.IEnumerator = TMPDataTable.Rows.GetEnumerator()

            ' Every row overwrites Risultato. If two rows shared the key, the second row's data
            ' would be returned.
            While TMPEnumerator.MoveNext
                Risultato = RiempiStrutturaDocMailInTransito(TMPEnumerator)
            End While

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recipient counterpart of the document filler. No column goes through a string mapping, so
    ''' each value is assigned as read, and a failing conversion yields Nothing.
    ''' </summary>
    Private Function RiempiStrutturaDestinatarioMailInTransito(ByVal RigheDati As System.Collections.IEnumerator) As DestinatarioMailInTransito
        Try
            Dim DestMail As New DestinatarioMailInTransito

            DestMail.Chiave = RigheDati.Current("CHIAVE")
            DestMail.ChiaveMail = RigheDati.Current("CHIAVEMAIL")

            DestMail.TipoDestinatario = RigheDati.Current("TIPODESTINATARIO")
            DestMail.CodiceDestinatario = RigheDati.Current("CODICEDESTINATARIO")
            DestMail.CodiceContattoDest = RigheDati.Current("CODICECONTATTODEST")
            DestMail.IndirizzoDestinatario = RigheDati.Current("INDIRIZZODESTINATARIO")

            DestMail.DimensioniMassimeMail = RigheDati.Current("DIMENSIONIMASSIMEMAIL")

            Return DestMail
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists all recipients of one mail on a connection opened here and closed in the Finally.
    ''' </summary>
    Public Function RecuperaDestinatarioMailInTransito(ByVal ChiaveMail As Integer) As System.Collections.ArrayList
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Risultato As System.Collections.ArrayList
            Dim DBdataTran As OdbcTransaction = Nothing
            Risultato = RecuperaDestinatarioMailInTransito(DBdata, DBdataTran, ChiaveMail)

            DBdata.Close()

            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Borrowed-connection variant; the caller's connection stays open afterwards.
    ''' </summary>
    Public Function RecuperaDestinatarioMailInTransito(ByRef DBdata As OdbcConnection, ByVal ChiaveMail As Integer) As System.Collections.ArrayList
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            Dim Risultato As System.Collections.ArrayList
            Risultato = RecuperaDestinatarioMailInTransito(DBdata, DBdataTran, ChiaveMail)

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same read pattern as the attachment list, against the recipients table. It returns an empty
    ''' list when the mail has no recipients.
    ''' </summary>
    Public Function RecuperaDestinatarioMailInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveMail As Integer) As System.Collections.ArrayList
        Try
            Dim Risultato As New System.Collections.ArrayList
            Dim Query As String

            Query = "SELECT * FROM dt_arch_mailatr_des WHERE CHIAVEMAIL=" & ChiaveMail

            Dim TMPCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                TMPCommand = New OdbcCommand(Query, DBdata)
            Else
                TMPCommand = New OdbcCommand(Query, DBdata, DBdataTran)
            End If

            ' The command already carries the transaction when one was given, so the adapter's
            ' read sees that transaction's uncommitted changes.
            Dim TMPDataAdapter As New OdbcDataAdapter(TMPCommand)
            Dim TMPDataTable As New DataTable

            TMPDataAdapter.Fill(TMPDataTable)

            Dim TMPEnumerator As System.Collections.IEnumerator = TMPDataTable.Rows.GetEnumerator()

            While TMPEnumerator.MoveNext
                Risultato.Add(RiempiStrutturaDestinatarioMailInTransito(TMPEnumerator))
            End While

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Public entry point that sets up the connections and transaction and reports success as a
    ''' Boolean.
    ''' </summary>
    Public Function CalcolaMailInTransito(ByVal SessionID As String, _
                                          ByVal FiltraTipiDocAutorizzati As Boolean, _
                                          ByVal filtraCodDocs As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        ' A second connection with no transaction of its own. Statements run through it are not
        ' part of DBdataTran, so the Rollback below does not undo them.
        Dim DBInsertMail As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' The transaction is started before the second connection is opened. A failure while
            ' opening that connection still reaches the Rollback.
            DBdataTran = DBdata.BeginTransaction

            DBInsertMail.ConnectionString = Login.DBAziendaString
            DBInsertMail.Open()

            ' A False result is turned into an exception, so a reported failure and a thrown error
            ' follow the same log-and-rollback path.
            If CalcolaMailInTransito(DBdata, DBdataTran, DBInsertMail, _
                                                         SessionID, _
                                                         FiltraTipiDocAutorizzati, _
                                                         filtraCodDocs, _
                                                         0) = False Then
                ' The message is a fixed key string that is written to the log by the Catch below.
                Throw New Exception("er_CalcolaMailInTransito")
            End If

            DBInsertMail.Close()

            ' Committed only after the calculation returned True and the second connection was
            ' closed.
            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' DBdataTran is still Nothing if Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            Return False
        Finally
            ' Both connections are closed here whatever happened. On the success path they are
            ' already closed, and the state checks skip them.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
            If DBInsertMail.State <> ConnectionState.Closed Then
                DBInsertMail.Close()
            End If
        End Try
    End Function

#End Region

End Class
End Namespace
