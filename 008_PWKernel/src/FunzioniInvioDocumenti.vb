' Manages documents queued for mail sending in the company database. It lists, adds and removes
' document codes in the transit table dt_arch_doctr, and takes documents out of the mail send
' queue in dt_arch_mailxinv_doc. It also builds a mail's subject and HTML body from a template and
' lists transit mail keys for a session. Most operations come in overload groups: an outer
' overload opens its own connection from Login.DBAziendaString, and for writes also a transaction
' that it commits or rolls back. The inner overload works on the caller's connection and optional
' transaction, so several steps can share one unit of work. Each overload catches exceptions, logs
' them with Login.Utente through Utility, and returns False or Nothing.
Imports System.Data.Odbc
Imports System.Web
Imports TelnoVan.TelnoVan
Imports System.Linq
Imports System.Collections.Generic

Partial Public Class FunzioniInvioDocumenti

    Public Const DimMaxMailDefault As Integer = 15728640 ' Dimensione default per gli allegati: 15MB = 15 * 1024 * 1024

    ''' <summary>
    ''' Built from Login in the constructor; in this class it is only used to log caught exceptions.
    ''' </summary>
    Dim Utility As TelnoVan.TelnoVan
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin

    ''' <summary>
    ''' Login must be assigned first because the utility instance is constructed from it; every
    ''' method later reads Login for the connection string, the company code and the user.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

#Region "Invio documenti"

#Region "Invio mail"

#Region "Documenti in area di transito"
    ''' <summary>
    ''' Data la tipologia dell'intestatario data ed il tipo di documento, recupera la lista dei documenti in area di transito
    ''' </summary>
    Public Function RecuperaDocumentiInAreaDiTransito(ByVal EleIntestatario As String, ByVal TipoDocumento As String) As ArrayList
        ' Opens a private connection and delegates with no transaction. The Finally closes the
        ' connection even when Open or the inner call throws. A failure yields Nothing, which
        ' callers can tell apart from an empty list.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ret As ArrayList = RecuperaDocumentiInAreaDiTransito(DBdata, Nothing, EleIntestatario, TipoDocumento)
            DBdata.Close()
            Return ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's already open connection without a transaction and leaves that connection
    ''' open.
    ''' </summary>
    Public Function RecuperaDocumentiInAreaDiTransito(ByRef DBdata As OdbcConnection, ByVal EleIntestatario As String, ByVal TipoDocumento As String) As ArrayList
        Try
            Return RecuperaDocumentiInAreaDiTransito(DBdata, Nothing, EleIntestatario, TipoDocumento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Two-step lookup. It first collects every transit code of this company whose STATO is empty,
    ''' then keeps only the codes that dt_arch also lists with the given holder type and document
    ''' type. With no transit rows it returns an empty ArrayList, not Nothing.
    ''' </summary>
    Public Function RecuperaDocumentiInAreaDiTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal EleIntestatario As String, ByVal TipoDocumento As String) As ArrayList
        Try
            Dim Documenti As New ArrayList
            Dim ListaCodici As String = ""
            Dim Query As String = "SELECT CODICE FROM dt_arch_doctr WHERE DITTA=? AND STATO=''"
            Dim cmd As OdbcCommand = Nothing
            ' When the connection has a pending local transaction, ADO.NET requires the command to
            ' carry it. The command is therefore built with the transaction only when one is
            ' supplied.
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(Query, DBdata)
            Else
                cmd = New OdbcCommand(Query, DBdata, DBdataTran)
            End If
            ' ODBC parameters bind by position to the ? markers, so the order of AddWithValue
            ' calls must follow the query; & "" turns a Nothing company code into an empty string.
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim adapter As New OdbcDataAdapter(cmd)
            Dim dataTable As New DataTable
            adapter.Fill(dataTable)
            For Each row In dataTable.Rows
                ' Builds a comma list from the codes. For example, rows 12 and 40 give "12,40,"
                ' before the trailing comma is cut.
                ListaCodici &= row("CODICE") & ","
            Next
            If ListaCodici.EndsWith(",") Then ListaCodici = ListaCodici.Remove(ListaCodici.Length - 1, 1)
            ' An empty list would produce "IN()", which is not valid SQL, so the second query runs
            ' only when at least one code was found.
            If Not (ListaCodici Is Nothing OrElse ListaCodici.Trim = "") Then
                Query = "SELECT CODICE FROM dt_arch WHERE DITTA=? AND ELEINTESTATARIO=? AND TIPO=? AND CODICE IN(" & ListaCodici & ")"
                If DBdataTran Is Nothing Then
                    cmd = New OdbcCommand(Query, DBdata)
                Else
                    cmd = New OdbcCommand(Query, DBdata, DBdataTran)
                End If
                cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                ' If() replaces Nothing with an empty string, so the parameter value is never
                ' null.
                cmd.Parameters.AddWithValue("@ELEINTESTATARIO", If(EleIntestatario, ""))
                cmd.Parameters.AddWithValue("@TIPO", If(TipoDocumento, ""))
                adapter = New OdbcDataAdapter(cmd)
                dataTable = New DataTable
                adapter.Fill(dataTable)
                For Each row In dataTable.Rows
                    ' Contains compares the boxed values with Equals, so a code returned on
                    ' several dt_arch rows is added once.
                    If Not Documenti.Contains(row("CODICE")) Then
                        Documenti.Add(row("CODICE"))
                    End If
                Next
            End If
            Return Documenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the insert in its own transaction. A False result from the inner overload is turned
    ''' into an exception so the Catch rolls back. Commit happens only after the whole insert
    ''' succeeded.
    ''' </summary>
    Public Function InserisciInDocumentiInAreaDiTransito(ByVal Codice As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim dataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            dataTran = DBdata.BeginTransaction()
            If Not InserisciInDocumentiInAreaDiTransito(DBdata, dataTran, Codice) Then Throw New Exception("er_InserisciInDocumentiInAreaDiTransito")

            dataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If dataTran IsNot Nothing Then dataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Loads the document properties inside the caller's transaction and delegates to the
    ''' property-based overload.
    ''' </summary>
    Public Function InserisciInDocumentiInAreaDiTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As Integer) As Boolean
        Try


            Dim fd As New FunzioniDocumentale(Login)

            Dim Documento As FunzioniDocumentale.DocumentProperty = fd.ProprietaDocumento(DBdata, DBdataTran, Codice)
            ' A Codice of zero or less on the returned properties is treated as a failed lookup,
            ' so nothing is inserted.
            If Documento.Codice <= 0 Then Throw New Exception("er_ProprietaDocumento_" & Codice)

            If Not InserisciInDocumentiInAreaDiTransito(DBdata, DBdataTran, Documento) Then Throw New Exception("er_InserisciInDocumentiInAreaDiTransito_" & Codice)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts the transit row only when none exists for the code. Calling it twice for the same
    ''' document therefore adds one row, and the second call returns True without touching the send
    ''' status.
    ''' </summary>
    Public Function InserisciInDocumentiInAreaDiTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Documento As FunzioniDocumentale.DocumentProperty) As Boolean
        Try
            Dim fd As New FunzioniDocumentale(Login)

            Dim Query As String = "SELECT COUNT(*) FROM dt_arch_doctr WHERE CODICE=" & Documento.Codice
            Dim cmd As New OdbcCommand(Query, DBdata, DBdataTran)
            ' ExecuteScalar returns an Object, which is converted implicitly to Integer here.
            Dim tmpCount As Integer = cmd.ExecuteScalar
            If tmpCount <= 0 Then
                Query = "INSERT INTO dt_arch_doctr (INUSE,USERINUSE,PRGINUSE,DITTA,STATO,CODICE)"
                ' The new row has an empty STATO, which is exactly what
                ' RecuperaDocumentiInAreaDiTransito filters on, so the document shows up in that
                ' list straight away.
                Query = Query & " VALUES(0,'','',?,''," & Documento.Codice & ")"
                cmd = New OdbcCommand(Query, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                ' Exactly one affected row is required; any other count aborts before the status
                ' is changed.
                If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciInDocumentiInAreaDiTransito")

                ' The status is set only after the insert succeeded and in the same transaction,
                ' so a failure here also undoes the insert once the caller rolls back.
                If Not fd.SettaStatoInvioDocumento(DBdata, DBdataTran, Documento, FunzioniDocumentale.StatoInvioDocumento.InAreaTransito) Then Throw New Exception("er_SettaStatoInvioDocumento")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Processes the whole list in one transaction. If any code fails, the removals already made
    ''' for earlier codes in the same call are rolled back.
    ''' </summary>
    Public Function EliminaListaDocumentiDaAreaDiTransito(ByVal ListaCodiciDoc As String, ByVal RicalcolaStatoInvioDoc As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim dataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            dataTran = DBdata.BeginTransaction()
            If Not EliminaListaDocumentiDaAreaDiTransito(DBdata, dataTran, ListaCodiciDoc, RicalcolaStatoInvioDoc) Then Throw New Exception("er_EliminaListaDocumentiDaAreaDiTransito")

            dataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If dataTran IsNot Nothing Then dataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Takes a comma-separated list of codes. For example, " 5,,7" splits into "5", "" and "7": the
    ''' blank entry is skipped, and 5 and 7 are processed in order. Codes of zero or less are
    ''' ignored. A non-numeric entry makes Integer.Parse throw, so the call logs and returns False.
    ''' </summary>
    Public Function EliminaListaDocumentiDaAreaDiTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ListaCodiciDoc As String, ByVal RicalcolaStatoInvioDoc As Boolean) As Boolean
        Try
            Dim fd As New FunzioniDocumentale(Login)
            For Each CodDoc In If(ListaCodiciDoc, "").ToString.Trim.Split(",")
                If Not (CodDoc Is Nothing OrElse CodDoc.ToString.Trim = "") Then
                    If Integer.Parse(CodDoc) > 0 Then

                        Dim Query = "DELETE FROM dt_arch_doctr WHERE CODICE=" & Integer.Parse(CodDoc)
                        Dim Adapter As New OdbcCommand(Query, DBdata, DBdataTran)
                        ' Only a negative count is rejected. Deleting a code that has no transit
                        ' row affects zero rows and still continues.
                        If Adapter.ExecuteNonQuery < 0 Then Throw New Exception("er_EliminaDaDocumentiDaAreaDiTransito")


                        ' The document's transit mail entries are removed as well, even when it
                        ' had no row in dt_arch_doctr.
                        If Not EliminaMailInTransito_Documento(DBdata, DBdataTran, Integer.Parse(CodDoc)) Then Throw New Exception("er_EliminaMailInTransito_Documento")

                        ' The recalculation runs after both removals and inside the same
                        ' transaction. The new status is then written back for this code only.
                        If RicalcolaStatoInvioDoc Then
                            Dim StatoInvio As FunzioniDocumentale.StatoInvioDocumento = fd.CalcolaStatoInvioDocumento(DBdata, DBdataTran, Integer.Parse(CodDoc))
                            If Not fd.SettaStatoInvioDocumento(DBdata, DBdataTran, Integer.Parse(CodDoc), StatoInvio) Then Throw New Exception("er_SettaStatoInvioDocumento")
                        End If
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Documenti in area di invio mail"

    ''' <summary>
    ''' Same transaction wrapper as the transit removal: one failing code rolls back the whole list.
    ''' </summary>
    Public Function EliminaListaDocumentiDaAreaDiInvioMail(ByVal ListaCodiciDoc As String, ByVal RicalcolaStatoInvioDoc As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim dataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            dataTran = DBdata.BeginTransaction()
            If Not EliminaListaDocumentiDaAreaDiInvioMail(DBdata, dataTran, ListaCodiciDoc, RicalcolaStatoInvioDoc) Then Throw New Exception("er_EliminaListaDocumentiDaAreaDiInvioMail")

            dataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If dataTran IsNot Nothing Then dataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' For each valid code, finds the queued mail holding the document. If that mail has other
    ''' attachments, only the document's rows are dropped; otherwise the whole mail leaves the
    ''' queue. The transit entries are cleaned up afterwards, and the status is recalculated if
    ''' requested.
    ''' </summary>
    Public Function EliminaListaDocumentiDaAreaDiInvioMail(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ListaCodiciDoc As String, ByVal RicalcolaStatoInvioDoc As Boolean) As Boolean
        Try
            Dim fd As New FunzioniDocumentale(Login)
            For Each CodDoc In If(ListaCodiciDoc, "").ToString.Trim.Split(",")
                If Not (CodDoc Is Nothing OrElse CodDoc.ToString.Trim = "") Then
                    If Integer.Parse(CodDoc) > 0 Then
                        Dim ChiaveMail As Integer = 0
                        ' ExecuteScalar reads the first row only. If the document sits in several
                        ' queued mails, just one key is examined here.
                        Dim Query As String = "SELECT CHIAVEMAIL FROM dt_arch_mailxinv_doc WHERE CODICEDOCUMENTO=" & Integer.Parse(CodDoc)
                        Dim Adapter As New OdbcCommand(Query, DBdata, DBdataTran)
                        Dim tmpScalar = Adapter.ExecuteScalar
                        If Not (tmpScalar Is Nothing OrElse tmpScalar Is DBNull.Value) Then
                            ' A missing row or a NULL leaves ChiaveMail at 0, which skips the
                            ' queue step while the transit cleanup below still runs.
                            ChiaveMail = Integer.Parse(tmpScalar)
                        End If
                        If ChiaveMail > 0 Then
                            Query = "SELECT COUNT(*) FROM dt_arch_mailxinv_doc WHERE CHIAVEMAIL=" & ChiaveMail
                            Adapter = New OdbcCommand(Query, DBdata, DBdataTran)
                            ' Example: mail 9 holds documents 3 and 4. Removing 3 finds a count of
                            ' 2 and deletes only the rows for document 3. Removing 4 later finds a
                            ' count of 1 and drops mail 9 entirely.
                            If Adapter.ExecuteScalar > 1 Then ' Nella coda d'invio è presente una mail comprendente n allegati. Rimuovo il documento dalla lista degli allegati
                                Query = "DELETE FROM dt_arch_mailxinv_doc WHERE CODICEDOCUMENTO=" & Integer.Parse(CodDoc)
                                Adapter = New OdbcCommand(Query, DBdata, DBdataTran)
                                If Adapter.ExecuteNonQuery < 0 Then Throw New Exception("er_delete_dt_arch_mailxinv_doc_" & CodDoc)
                            Else ' Elimino interamente la mail dalla coda d'invio
                                If Not EliminaMailDaCodaInvio(DBdata, DBdataTran, ChiaveMail) Then Throw New Exception("er_EliminaMailDaCodaInvio_" & ChiaveMail)
                            End If
                        End If

                        ' Runs whether or not the document was found in the send queue.
                        If Not EliminaMailInTransito_Documento(DBdata, DBdataTran, Integer.Parse(CodDoc)) Then Throw New Exception("er_EliminaMailInTransito_Documento_" & CodDoc)

                        If RicalcolaStatoInvioDoc Then
                            Dim StatoInvio As FunzioniDocumentale.StatoInvioDocumento = fd.CalcolaStatoInvioDocumento(DBdata, DBdataTran, Integer.Parse(CodDoc))
                            If Not fd.SettaStatoInvioDocumento(DBdata, DBdataTran, Integer.Parse(CodDoc), StatoInvio) Then Throw New Exception("er_SettaStatoInvioDocumento_" & CodDoc)
                        End If
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Composizione corpo mail"

    ''' <summary>
    ''' oggettoMail and corpoMail are ByRef, so the caller's variables receive the generated subject
    ''' and body. If a step fails midway, the subject may already have been substituted when False
    ''' is returned.
    ''' </summary>
    Public Function GeneraOggettoCorpoMail(ByRef oggettoMail As String, ByRef corpoMail As Object, ByVal cssMail As String, ByVal LinguaModello As String, ByVal listaValDinamici As ArrayList, ByVal Language As Dictionary(Of String, String)) As Boolean

        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            If Not GeneraOggettoCorpoMail(DBdata, Nothing, oggettoMail, corpoMail, cssMail, LinguaModello, listaValDinamici, Language) Then Throw New Exception("er_GeneraOggettoCorpoMail_" & oggettoMail)
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Works on the caller's open connection without a transaction and leaves it open.
    ''' </summary>
    Public Function GeneraOggettoCorpoMail(ByRef DBdata As OdbcConnection, ByRef oggettoMail As String, ByRef corpoMail As Object, ByVal cssMail As String, ByVal LinguaModello As String, ByVal listaValDinamici As ArrayList, ByVal Language As Dictionary(Of String, String)) As Boolean
        Try

            Return GeneraOggettoCorpoMail(DBdata, Nothing, oggettoMail, corpoMail, cssMail, LinguaModello, listaValDinamici, Language)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills the subject and body in place: corpoMail goes in as the template and comes out as
    ''' a full HTML document. Substitution order is subject values, body values, reusable
    ''' blocks, then the DALLEVAN fragments. Because blocks are inserted after the values,
    ''' %CODE% placeholders inside a block body are not replaced with dynamic values. A Nothing
    ''' listaValDinamici makes the loop throw, so the call logs and returns False.
    ''' </summary>
    Public Function GeneraOggettoCorpoMail(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef oggettoMail As String, ByRef corpoMail As Object, ByVal cssMail As String, ByVal LinguaModello As String, ByVal listaValDinamici As ArrayList, ByVal Language As Dictionary(Of String, String)) As Boolean
        Try

            ' Replace substitutes every occurrence. For example, subject "Order %NUM%" with Codice
            ' NUM and Valore 123 becomes "Order 123". A Nothing subject is skipped, and the
            ' IndexOf test only avoids needless Replace calls.
            For Each tmpValDinamico As FunzioniPagineSito.ValoreDinamico In listaValDinamici

                If Not (oggettoMail Is Nothing OrElse oggettoMail.Trim.IndexOf("%" & tmpValDinamico.Codice & "%") = -1) Then
                    oggettoMail = oggettoMail.Replace("%" & tmpValDinamico.Codice & "%", tmpValDinamico.Valore)
                End If

            Next

            ' & "" converts the Object template to a String and turns Nothing into an empty body
            ' rather than failing.
            Dim bodyTemp As String = corpoMail & ""
            For Each tmpValDinamico As FunzioniPagineSito.ValoreDinamico In listaValDinamici
                If Not (bodyTemp Is Nothing OrElse bodyTemp.Trim.IndexOf("%" & tmpValDinamico.Codice & "%") = -1) Then
                    bodyTemp = bodyTemp.Replace("%" & tmpValDinamico.Codice & "%", tmpValDinamico.Valore)
                End If
            Next
            Dim fps As New FunzioniPagineSito(Login)
            ' Block models are loaded for the template language. If the list comes back as
            ' Nothing, the For Each throws and the method returns False.
            Dim modelliBlocchi As ArrayList = fps.RecuperaListaModelloBlocco(DBdata, DBdataTran, LinguaModello)
            For Each modelloBlocco As FunzioniPagineSito.ModelloBlocco In modelliBlocchi
                ' Blocks are applied in list order. A placeholder for another block inside a block
                ' body is expanded only if that other block comes later in the list.
                If Not bodyTemp.ToString.IndexOf("%" & modelloBlocco.codice & "%") = -1 Then
                    bodyTemp = bodyTemp.Replace("%" & modelloBlocco.codice & "%", modelloBlocco.Corpo)
                End If
            Next

            ' Gestione modalità DALLEVAN
            ' ----------------------------------------------
            If Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso (Login.ParametriAziendali("MODALITASTAMPA") & "").trim = "DALLEVAN" Then
                ' These placeholders are replaced only when the company parameter
                ' MODALITASTAMPA, trimmed, equals DALLEVAN; otherwise they stay in the body as
                ' literal text.
                If Not (bodyTemp.ToString.IndexOf("%DETTAGLIOORDINEDALLEVAN%") = -1) Then bodyTemp = bodyTemp.Replace("%DETTAGLIOORDINEDALLEVAN%", fps.Dallevan_RecuperaBloccoOrdine(listaValDinamici, Language).ToString)
                ' Each of these fragments is built from the same dynamic values and Language
                ' dictionary as the rest of the mail, and only when its placeholder is actually
                ' present.
                If Not (bodyTemp.ToString.IndexOf("%INDIRIZZOFATTURAZIONEDALLEVAN%") = -1) Then bodyTemp = bodyTemp.Replace("%INDIRIZZOFATTURAZIONEDALLEVAN%", fps.Dallevan_RecuperaIndirizzoFatturazione(listaValDinamici, Language).ToString)
                If Not (bodyTemp.ToString.IndexOf("%INDIRIZZOSPEDIZIONEDALLEVAN%") = -1) Then bodyTemp = bodyTemp.Replace("%INDIRIZZOSPEDIZIONEDALLEVAN%", fps.Dallevan_RecuperaIndirizzoSpedizione(listaValDinamici, Language).ToString)
            End If

            ' From here corpoMail is overwritten: the template is gone, and the result is an XHTML
            ' document with an inline style sheet and the substituted body.
            corpoMail = "<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">"
            corpoMail &= "<html xmlns=""http://www.w3.org/1999/xhtml""><head>"
            corpoMail &= "<style type=""text/css"">"
            Dim readerCss As IO.StreamReader = Nothing
            If Not cssMail Is Nothing AndAlso Not cssMail = "" Then
                ' The style sheet is read from RootPath/Style. When the name is empty or the file
                ' is missing, the style element is left empty and the mail is still produced.
                If New IO.FileInfo(Login.RootPath & "/Style/" & cssMail).Exists Then
                    readerCss = IO.File.OpenText(Login.RootPath & "/Style/" & cssMail)
                    Do While readerCss.Peek <> -1
                        Dim strLine As String = readerCss.ReadLine
                        ' ReadLine strips line endings, so the CSS lines are joined into a single
                        ' line inside the style element.
                        corpoMail &= strLine
                    Loop
                    readerCss.Close()
                End If
            End If
            corpoMail &= "</style></head>"
            corpoMail &= "<body>" & bodyTemp & "</body></html>"

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region


#Region "SessionID"

    ''' <summary>
    ''' Recupera la lista delle chiavi delle mail associate ad un sessionID
    ''' </summary>
    Public Function RecuperaMailInTransitoDaSessionID(ByVal SessionID As String) As ArrayList
        ' Opens a private connection, closes it in Finally, and returns Nothing on failure so that
        ' callers can tell an error apart from a session with no mails.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ret As ArrayList = RecuperaMailInTransitoDaSessionID(DBdata, Nothing, SessionID)
            DBdata.Close()
            Return ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera la lista delle chiavi delle mail associate ad un sessionID
    ''' </summary>
    Public Function RecuperaMailInTransitoDaSessionID(ByRef DBdata As OdbcConnection, ByVal SessionID As String) As ArrayList
        ' Uses the caller's open connection without a transaction and leaves it open.
        Try
            Return RecuperaMailInTransitoDaSessionID(DBdata, Nothing, SessionID)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Recupera la lista delle chiavi delle mail associate ad un sessionID
    ''' </summary>
    Public Function RecuperaMailInTransitoDaSessionID(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SessionID As String) As ArrayList
        ' Returns every CHIAVE of dt_arch_mailtr for the session, in the order the query returns
        ' them, without removing duplicates. A Nothing SessionID is queried as an empty string,
        ' and a session with no rows gives an empty list.
        Try
            Dim Mail As New ArrayList

            Dim Query As String = "SELECT CHIAVE FROM dt_arch_mailtr WHERE SESSIONID=?"
            Dim cmd As OdbcCommand = Nothing
            ' The transaction is attached only when supplied, as a command on a connection with a
            ' pending transaction must carry it.
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(Query, DBdata)
            Else
                cmd = New OdbcCommand(Query, DBdata, DBdataTran)
            End If
            cmd.Parameters.AddWithValue("@SESSIONID", If(SessionID, ""))
            Dim adapter As New OdbcDataAdapter(cmd)
            Dim dataTable As New DataTable
            adapter.Fill(dataTable)
            For Each row In dataTable.Rows
                Mail.Add(row("CHIAVE"))
            Next
            Return Mail
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#End Region

#End Region

End Class
