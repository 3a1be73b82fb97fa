' Packs supplier electronic invoices (the XML files and, on request, their attachments) into zip
' archives, or queues a background job that builds such an archive, and adds invoice sequence
' numbers to an error queue table. The direct builders select notification keys with SQL assembled
' from the filters, bind the positional ? values in the order they were appended, load each
' notification and resolve its files through the document store or a stored path, then add them to
' a DotNetZip archive saved under the generic path. The job launchers only work out a timestamped
' archive name, pack the filters into a hyphen-separated string and pass it to LanciaJob,
' returning the job number. Overloads without a connection open one from Login.DBAziendaString and
' delegate, and each method logs any exception and returns an empty string, -1 or False.
Imports System.Collections.Generic
Imports System.IO
Imports Ionic.Zip
Imports TelnoVan

Partial Public Class FunzioniFattureFornitore

    ''' <summary>
    ''' Builds the archive straight away and returns its full path, or an empty string after logging
    ''' on any failure. Invoices are selected through their header row, so only headers with a
    ''' linked dt_fattele_suppl row count. Each invoice's XML goes to the archive root and its
    ''' attachments go to a folder named after the XML. Date filters apply only when Utility.IsDate
    ''' accepts the trimmed text, and empty number, supplier, causale or cost filters add no
    ''' condition.
    ''' </summary>
    Public Function GeneraZipFattureEle(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction,
                                           ByVal DataDa As String, ByVal DataA As String, ByVal NumeroDa As String, ByVal NumeroA As String,
                                           ByVal Fornitore As String, ByVal Causale As String,
                                           ByVal includiAllegati As Boolean,
                                           ByVal CercaCentroDiCosto As String, ByVal CercaVoceDiCosto As String,
                                           ByVal CercaAvanzamentoPagamento As String,
                                       ByVal DataUltPagDa As String, ByVal DataUltPagA As String) As String
        Try
            Dim NotificaFattele As New NotificaFattEleSuppl
            Dim Prop As New FunzioniDocumentale.DocumentProperty
            Dim FunzDoc As New FunzioniDocumentale(Login)

            Dim pathzip As String = ""

            Dim ValoriFiltro As New List(Of Object)
            ' The join on CHIAVEFATTURA yields one NOTKEY per supplementary row, and the header
            ' must belong to the current company or have none, and must have an empty or null
            ' STATO.
            Dim Sql As String = "SELECT dt_fattele_suppl.CHIAVE AS NOTKEY"
            Sql = Sql & " FROM dt_fatfor_head INNER JOIN dt_fattele_suppl ON dt_fatfor_head.CHIAVE = dt_fattele_suppl.CHIAVEFATTURA"
            Sql = Sql & " WHERE (dt_fatfor_head.DITTA IS NULL OR dt_fatfor_head.DITTA = '' OR dt_fatfor_head.DITTA = '" & Login.Azienda & "') AND (dt_fatfor_head.STATO IS NULL OR dt_fatfor_head.STATO = '') "
            ' Each date or number bound appends a "?" and its value together, because ODBC binds
            ' parameters by position; the values must stay in the same order as the placeholders
            ' they fill.
            If Utility.IsDate((DataDa & "").Trim) = True Then
                Sql = Sql & " AND dt_fatfor_head.DATAFATTURA >= ?"
                ValoriFiltro.Add((DataDa & "").Trim)
            End If
            If Utility.IsDate((DataA & "").Trim) = True Then
                Sql = Sql & " AND dt_fatfor_head.DATAFATTURA <= ?"
                ValoriFiltro.Add((DataA & "").Trim)
            End If

            If Utility.IsDate((DataUltPagDa & "").Trim) = True Then
                Sql = Sql & " AND dt_fatfor_head.DATAULTPAG >= ?"
                ValoriFiltro.Add((DataUltPagDa & "").Trim)
            End If
            If Utility.IsDate((DataUltPagA & "").Trim) = True Then
                Sql = Sql & " AND dt_fatfor_head.DATAULTPAG <= ?"
                ValoriFiltro.Add((DataUltPagA & "").Trim)
            End If
            If (NumeroDa & "").Trim <> "" Then
                Sql = Sql & " AND dt_fatfor_head.NUMEROFATTURA >= ?"
                ValoriFiltro.Add((NumeroDa & "").Trim)
            End If
            If (NumeroA & "").Trim <> "" Then
                Sql = Sql & " AND dt_fatfor_head.NUMEROFATTURA <= ?"
                ValoriFiltro.Add((NumeroA & "").Trim)
            End If
            If (Fornitore & "").Trim <> "" Then
                ' Supplier and causale are written into the SQL text after Utility.ValidateString,
                ' not bound as parameters, so they add no entry to ValoriFiltro.
                Sql = Sql & " AND dt_fatfor_head.CODICEELEMENTO = '" & Utility.ValidateString((Fornitore & "").Trim) & "'"
            End If
            If (Causale & "").Trim <> "" Then
                Sql = Sql & " AND dt_fatfor_head.CAUSALE = '" & Utility.ValidateString((Causale & "").Trim) & "'"
            End If
            If (CercaCentroDiCosto & "").Trim <> "" Then
                ' A comma-separated list becomes an IN list after any quote is doubled: "A,B"
                ' gives IN ('A','B') and "O'X" gives IN ('O''X'). The subquery keeps invoices that
                ' have at least one row with a matching cost centre.
                Sql = Sql & " AND dt_fatfor_head.CHIAVE IN (SELECT CHIAVEFATTURA FROM dt_fatfor_rows WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND CENTRODICOSTO IN ('" & (CercaCentroDiCosto & "").Trim.Replace("'", "''").Replace(",", "','") & "'))"
            End If
            If (CercaVoceDiCosto & "").Trim <> "" Then
                Sql = Sql & " AND dt_fatfor_head.CHIAVE IN (SELECT CHIAVEFATTURA FROM dt_fatfor_rows WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND VOCEDICOSTO IN ('" & (CercaVoceDiCosto & "").Trim.Replace("'", "''").Replace(",", "','") & "'))"
            End If
            ' Each case compares the net amount due, rounded to 2 decimals, with
            ' AVANZAMENTOPAGAMENTO. For VALORETOTALE 100 and TOTALEIMPOSTE 22 with every other
            ' total 0, the net is 122: a payment progress of 0 matches "X", 122 or more matches
            ' "V", and 50 matches "[]". Any other code adds no condition.
            If (CercaAvanzamentoPagamento & "").Trim <> "" Then
                Select Case (CercaAvanzamentoPagamento & "").Trim
                    Case "X"
                        Sql = Sql & " AND (Round((VALORETOTALE - TOTALERITENUTA - TOTALEACCONTO) + (TOTALEIMPOSTE - TOTALEIMPSPLIT) - (TOTALEIMPACCONTO - TOTALEIMPSPLITACCONTO),2) <> AVANZAMENTOPAGAMENTO AND AVANZAMENTOPAGAMENTO = 0)"
                    Case "V"
                        Sql = Sql & " AND Round((VALORETOTALE - TOTALERITENUTA - TOTALEACCONTO) + (TOTALEIMPOSTE - TOTALEIMPSPLIT) - (TOTALEIMPACCONTO - TOTALEIMPSPLITACCONTO),2) <= AVANZAMENTOPAGAMENTO"
                    Case "[]"
                        Sql = Sql & " AND (Round((VALORETOTALE - TOTALERITENUTA - TOTALEACCONTO) + (TOTALEIMPOSTE - TOTALEIMPSPLIT) - (TOTALEIMPACCONTO - TOTALEIMPSPLITACCONTO),2) <> AVANZAMENTOPAGAMENTO  AND AVANZAMENTOPAGAMENTO > 0)"
                End Select
            End If

            Dim Cmd As Odbc.OdbcCommand = Nothing
            ' The transaction is attached only when one was passed, so the query runs inside the
            ' caller's open transaction or, without one, straight on the connection.
            If DBDataTran Is Nothing Then
                Cmd = New Odbc.OdbcCommand(Sql, DBData)
            Else
                Cmd = New Odbc.OdbcCommand(Sql, DBData, DBDataTran)
            End If
            For i As Integer = 0 To ValoriFiltro.Count - 1
                ' The names p0, p1 and so on only label the values; binding follows the order of
                ' the list.
                Cmd.Parameters.AddWithValue("p" & i, ValoriFiltro(i))
            Next
            Dim Dat As New Odbc.OdbcDataAdapter(Cmd)
            Dim Dt As New DataTable
            Dat.Fill(Dt)

            Dim En As System.Collections.IEnumerator = Dt.Rows.GetEnumerator
            Using zip As New Ionic.Zip.ZipFile
                ' The archive always has the same file name in the generic folder, and any earlier
                ' copy is deleted first so that Save writes a new file.
                ' GeneraZipFattureEleDaNotifiche writes to the same name, so whichever call runs
                ' later replaces the other's output.
                pathzip = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC) & "\" & "ArchivioFattureXML_Passive.zip"
                If File.Exists((pathzip & "").Trim) Then
                    File.Delete((pathzip & "").Trim)
                End If

                zip.CompressionLevel = Ionic.Zlib.CompressionLevel.BestCompression
                While En.MoveNext = True
                    Dim KeyNotifica As Integer = 0
                    ' Rows whose key is not a positive integer are skipped without an error.
                    If Not Integer.TryParse((En.Current("NOTKEY") & "").Trim, KeyNotifica) OrElse KeyNotifica <= 0 Then
                        Continue While
                    End If
                    Dim url As String = ""
                    NotificaFattele = RecuperaNotificaSuppl(DBData, DBDataTran, KeyNotifica)
                    ' A notification that cannot be loaded aborts the whole archive, because the
                    ' exception jumps past Save to the outer handler, which returns an empty
                    ' string.
                    If NotificaFattele.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaNotificaSuppl_" & KeyNotifica)
                    End If
                    ' When KDocXml is not positive, url stays empty and the invoice adds no XML
                    ' entry, although its attachments can still be added below.
                    If NotificaFattele.KDocXml > 0 Then
                        Prop = FunzDoc.ProprietaDocumento(DBData, DBDataTran, NotificaFattele.KDocXml)
                        If Prop.Codice <= 0 Then
                            Throw New Exception("er_ProprietaDocumento_" & NotificaFattele.KDocXml)
                        End If

                        url = GeneraUrlFile(DBData, DBDataTran, Prop)
                        If (url & "").Trim = "" Then
                            Throw New Exception("er_GeneraUrlFile_" & Prop.Codice)
                        End If
                    End If
                    'INCLUSIONE ALLEGATI
                    Dim Pathallegato As String = "\"
                    If includiAllegati = True Then
                        ' The attachment folder uses the XML name up to its first dot:
                        ' "fattura.xml" gives "\ALLEGATI\fattura". If NomeDocXml is Nothing, Split
                        ' throws and the whole call returns an empty string.
                        Pathallegato = Pathallegato & "ALLEGATI\" & NotificaFattele.NomeDocXml.Split(".")(0)
                    End If

                    If (url & "").Trim <> "" Then
                        ' An XML that the document store resolves to a path missing on disk is
                        ' skipped without an error.
                        If File.Exists((url & "").Trim) Then
                            zip.AddFile((url & "").Trim, "\")
                        End If
                    End If
                    'metto allegati
                    If includiAllegati = True Then
                        ' Nothing from the lookup counts as a failure, while an empty list just
                        ' means there are no attachments.
                        Dim Allegati As ArrayList = RecuperaListaAllegatiNotifica(DBData, DBDataTran, NotificaFattele.Chiave)
                        If Allegati Is Nothing Then
                            Throw New Exception("er_RecuperaListaAllegatiNotifica_" & NotificaFattele.Chiave)
                        End If
                        If Allegati.Count > 0 Then
                            Dim url2 As String = ""
                            For Each Allegato As AllegatoNotifica In Allegati
                                url2 = ""
                                ' An attachment stored in the document archive takes priority, and
                                ' its direct Path is used only when it has no positive KDoc. An
                                ' attachment with neither is ignored.
                                If Allegato.KDoc > 0 Then
                                    Prop = FunzDoc.ProprietaDocumento(DBData, DBDataTran, Allegato.KDoc)
                                    If Prop.Codice <= 0 Then
                                        Throw New Exception("er_ProprietaDocumento_" & Allegato.KDoc)
                                    End If
                                    url2 = GeneraUrlFile(DBData, DBDataTran, Prop)
                                    If (url2 & "").Trim = "" Then
                                        Throw New Exception("er_GeneraUrlFile_" & Prop.Codice)
                                    End If
                                ElseIf (Allegato.Path & "").Trim <> "" Then
                                    url2 = (Allegato.Path & "").Trim
                                End If

                                If (url2 & "").Trim <> "" Then
                                    If File.Exists((url2 & "").Trim) Then
                                        Dim ZippatoBenne As Boolean = False
                                        ' Any failure of AddFile, such as an entry name that is
                                        ' already in the archive, is rethrown as an exception that
                                        ' names the file, the folder and the notification key, so
                                        ' the log shows which attachment stopped the archive.
                                        Try
                                            zip.AddFile((url2 & "").Trim, Pathallegato)
                                            ZippatoBenne = True
                                        Catch ex1 As Exception
                                            ZippatoBenne = False
                                        End Try

                                        If ZippatoBenne = False Then
                                            Throw New Exception("er_zip.AddFile " & (url2 & "").Trim & " IN " & Pathallegato & " KNOT: " & NotificaFattele.Chiave)
                                        End If
                                    End If
                                End If
                            Next

                        End If

                    End If
                End While
                ' Save runs only once every row has been processed, so a failure at any point
                ' leaves no archive at the returned path.
                zip.Save((pathzip & "").Trim)
                zip.Dispose()
            End Using
            Return (pathzip & "").Trim
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    'FATTURA PASSIVA'
    Public Function GeneraZipFattureElesemplificata(ByVal DataDa As String, ByVal DataA As String,
                                           ByVal NumeroDa As String, ByVal NumeroA As String, ByVal Fornitore As String,
                                           ByVal Causale As String, ByRef indirizzozip As String,
                                           ByVal CercaAvanzamentoPagamento As String,
                                                    ByVal DataUltPagDa As Integer, ByVal DataUltPagA As Integer) As Integer
        ' Creates no archive itself: it queues the "ZipPdfXMLSemplificati" system job, puts the
        ' encrypted archive path into indirizzozip, and returns the job sequence number, or -1
        ' after logging when launching fails.
        Try
            Dim funzionipw As New FunzioniPegasoWeb(Login)
            Dim pathzip As String = ""
            Using zip As New Ionic.Zip.ZipFile

                ' The timestamp to the second makes each request's file name distinct, so jobs
                ' launched in different seconds do not overwrite each other.
                pathzip = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC) & "ArchivioFattureXMLSemplificate_Passive" & Date.Now.ToString("yyyyMMddHHmmss") & ".zip"
            End Using
            ' The filters are joined with "-" into 16 fields: invoice dates from/to, two empty
            ' reception dates, numbers from/to, supplier, an empty field, causale, the search tag,
            ' user, encrypted path, group, payment progress code and the last payment dates
            ' from/to. A value that contains a hyphen adds a field and moves every field after it.
            Dim parametri As String = DataDa
            parametri = parametri & "-" & DataA
            'ricevimento
            parametri = parametri & "-" & "-"
            parametri = parametri & "-" & NumeroDa
            parametri = parametri & "-" & NumeroA
            parametri = parametri & "-" & Fornitore
            parametri = parametri & "-" & ""
            parametri = parametri & "-" & Causale 'ARG2
            parametri = parametri & "-" & "Ricerca_Fatture"
            parametri = parametri & "-" & Login.Utente
            ' The path travels encrypted in the parameters and goes back to the caller in the same
            ' encrypted form through indirizzozip.
            parametri = parametri & "-" & Utility.CryptData(pathzip)
            parametri = parametri & "-" & Login.Gruppo
            parametri = parametri & "-" & CercaAvanzamentoPagamento
            parametri = parametri & "-" & DataUltPagDa
            parametri = parametri & "-" & DataUltPagA
            indirizzozip = Utility.CryptData(pathzip)
            Dim seqjob As Integer = funzionipw.LanciaJob(, "ZipPdfXMLSemplificati", FunzioniPegasoWeb.jobsType.system, Login.Azienda, Login.Utente, Date.Now, Login.SessionID, parametri, , , , True)
            ' A negative sequence number from LanciaJob is turned into an exception so that the
            ' handler logs it and the caller gets -1.
            If seqjob < 0 Then
                Throw New Exception("er_LanciaJob")
            End If
            Return seqjob
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

#Region "Notifiche"
    ''' <summary>
    ''' FATTURA PASSIVA DA NOTIFICHE
    ''' </summary>
    Public Function GeneraZipFattureEleDaNotifiche(ByVal DataDa As String, ByVal DataA As String, ByVal DataRicDa As String, ByVal DataRicA As String, ByVal NumeroDa As String, ByVal NumeroA As String,
                                           ByVal Fornitore As String,
                                           ByVal TipoDoc As String,
                                                     ByVal includiAllegati As Boolean) As String
        ' Opens a connection of its own on the company database, delegates, and closes it; Finally
        ' closes it again if an exception left it open.
        Dim Conn As New Odbc.OdbcConnection
        Try
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()
            Dim ritorno As String = GeneraZipFattureEleDaNotifiche(Conn, DataDa, DataA, DataRicDa, DataRicA, NumeroDa, NumeroA, Fornitore, TipoDoc, includiAllegati)
            Conn.Close()
            Return ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If Conn.State <> ConnectionState.Closed Then Conn.Close()
        End Try
    End Function
    Public Function GeneraZipFattureEleDaNotifiche(ByRef DBData As Odbc.OdbcConnection, ByVal DataDa As String, ByVal DataA As String, ByVal DataRicDa As String, ByVal DataRicA As String, ByVal NumeroDa As String, ByVal NumeroA As String,
                                           ByVal Fornitore As String,
                                           ByVal TipoDoc As String,
                                                     ByVal includiAllegati As Boolean) As String
        Try
            ' Passes Nothing as the transaction, so the query runs straight on the given
            ' connection.
            Return GeneraZipFattureEleDaNotifiche(DBData, Nothing, DataDa, DataA, DataRicDa, DataRicA, NumeroDa, NumeroA, Fornitore, TipoDoc, includiAllegati)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Like GeneraZipFattureEle, but it selects rows straight from dt_fattele_suppl, so
    ''' notifications with no supplier invoice header count too. It can filter on reception date and
    ''' document type, and it uses XmlFilePath when no document-store key exists. It returns the
    ''' archive path, or an empty string after logging.
    ''' </summary>
    Public Function GeneraZipFattureEleDaNotifiche(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal DataDa As String, ByVal DataA As String, ByVal DataRicDa As String, ByVal DataRicA As String, ByVal NumeroDa As String, ByVal NumeroA As String,
                                           ByVal Fornitore As String,
                                           ByVal TipoDoc As String,
                                                     ByVal includiAllegati As Boolean) As String
        Try
            Dim notificaFattele As New NotificaFattEleSuppl
            Dim Prop As New FunzioniDocumentale.DocumentProperty
            Dim FunzDoc As New FunzioniDocumentale(Login)
            Dim pathzip As String = ""
            Dim valoriFiltro As New List(Of Object)
            ' Company and STATO rules match the header-based query, but supplier and document type
            ' are compared with the notification's own FORNITORE and TIPODOC columns.
            Dim sql As String = "SELECT CHIAVE FROM dt_fattele_suppl"
            sql = sql & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') "
            ' Each placeholder and its value are appended together so that positional binding
            ' lines up.
            If Utility.IsDate((DataDa & "").Trim) = True Then
                sql = sql & " AND DATAFATTURA >= ?"
                valoriFiltro.Add((DataDa & "").Trim)
            End If
            If Utility.IsDate((DataA & "").Trim) = True Then
                sql = sql & " AND DATAFATTURA <= ?"
                valoriFiltro.Add((DataA & "").Trim)
            End If
            If Utility.IsDate((DataRicDa & "").Trim) = True Then
                sql = sql & " AND DATARICEZIONE >= ?"
                valoriFiltro.Add((DataRicDa & "").Trim)
            End If
            If Utility.IsDate((DataRicA & "").Trim) = True Then
                sql = sql & " AND DATARICEZIONE <= ?"
                valoriFiltro.Add((DataRicA & "").Trim)
            End If

            If (NumeroDa & "").Trim <> "" Then
                sql = sql & " AND NUMEROFATTURA >= ?"
                valoriFiltro.Add((NumeroDa & "").Trim)
            End If
            If (NumeroA & "").Trim <> "" Then
                sql = sql & " AND NUMEROFATTURA <= ?"
                valoriFiltro.Add((NumeroA & "").Trim)
            End If

            If (Fornitore & "").Trim <> "" Then
                sql = sql & " AND FORNITORE = '" & Utility.ValidateString((Fornitore & "").Trim) & "'"
            End If
            If (TipoDoc & "").Trim <> "" Then
                sql = sql & " AND TIPODOC = '" & Utility.ValidateString((TipoDoc & "").Trim) & "'"
            End If
            ' The transaction goes straight to the command constructor; the overload without a
            ' transaction passes Nothing here.
            Dim sqlcomm As New Odbc.OdbcCommand(sql, DBData, DBDataTran)
            For i As Integer = 0 To valoriFiltro.Count - 1
                sqlcomm.Parameters.AddWithValue("p" & i, valoriFiltro(i))
            Next
            Dim adapter As New Odbc.OdbcDataAdapter(sqlcomm)
            Dim dt As New DataTable
            adapter.Fill(dt)
            Dim enumeratore As System.Collections.IEnumerator = dt.Rows.GetEnumerator
            Using zip As New Ionic.Zip.ZipFile
                ' Same fixed file name as GeneraZipFattureEle, deleted before the new archive is
                ' built.
                pathzip = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC) & "\" & "ArchivioFattureXML_Passive.zip"
                If File.Exists((pathzip & "").Trim) Then
                    File.Delete((pathzip & "").Trim)
                End If
                zip.CompressionLevel = Ionic.Zlib.CompressionLevel.BestCompression
                While enumeratore.MoveNext = True
                    Dim knot As Integer = 0
                    ' A key that is not numeric or not positive skips the row.
                    If Not Integer.TryParse((enumeratore.Current("CHIAVE") & "").Trim, knot) OrElse knot <= 0 Then
                        Continue While
                    End If
                    Dim url As String = ""
                    notificaFattele = RecuperaNotificaSuppl(DBData, DBDataTran, knot)
                    If notificaFattele.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaNotificaSuppl_" & knot)
                    End If
                    'INCLUSIONE ALLEGATI
                    Dim Pathallegato As String = "\"
                    If includiAllegati = True Then
                        ' The folder name is worked out before the XML lookup, so a null
                        ' NomeDocXml fails here even when the notification has no XML.
                        Pathallegato = Pathallegato & "ALLEGATI\" & notificaFattele.NomeDocXml.Split(".")(0)
                    End If
                    ' The document-store key wins, and XmlFilePath is the fallback only when it
                    ' points to an existing file. With neither, no XML entry is added.
                    If notificaFattele.KDocXml > 0 Then
                        Prop = FunzDoc.ProprietaDocumento(DBData, DBDataTran, notificaFattele.KDocXml)
                        If Prop.Codice <= 0 Then
                            Throw New Exception("er_ProprietaDocumento_" & notificaFattele.KDocXml)
                        End If
                        url = GeneraUrlFile(DBData, DBDataTran, Prop)
                        If (url & "").Trim = "" Then
                            Throw New Exception("er_GeneraUrlFile_" & Prop.Codice)
                        End If
                    ElseIf (notificaFattele.XmlFilePath & "").Trim <> "" Then
                        If File.Exists((notificaFattele.XmlFilePath & "").Trim) Then
                            url = (notificaFattele.XmlFilePath & "").Trim
                        End If
                    End If
                    If (url & "").Trim <> "" Then
                        If File.Exists((url & "").Trim) Then
                            zip.AddFile((url & "").Trim, "\")

                        End If
                    End If
                    'metto allegati
                    If includiAllegati = True Then
                        ' The attachment handling matches GeneraZipFattureEle: KDoc first, then
                        ' Path, and any AddFile failure aborts the archive.
                        Dim Allegati As ArrayList = RecuperaListaAllegatiNotifica(DBData, DBDataTran, notificaFattele.Chiave)
                        If Allegati Is Nothing Then
                            Throw New Exception("er_RecuperaListaAllegatiNotifica_" & notificaFattele.Chiave)
                        End If
                        If Allegati.Count > 0 Then
                            Dim url2 As String = ""
                            For Each Allegato As AllegatoNotifica In Allegati
                                url2 = ""
                                If Allegato.KDoc > 0 Then
                                    Prop = FunzDoc.ProprietaDocumento(DBData, DBDataTran, Allegato.KDoc)
                                    If Prop.Codice <= 0 Then
                                        Throw New Exception("er_ProprietaDocumento_" & Allegato.KDoc)
                                    End If
                                    url2 = GeneraUrlFile(DBData, DBDataTran, Prop)
                                    If (url2 & "").Trim = "" Then
                                        Throw New Exception("er_GeneraUrlFile_" & Prop.Codice)
                                    End If
                                ElseIf (Allegato.Path & "").Trim <> "" Then
                                    url2 = (Allegato.Path & "").Trim
                                End If

                                If (url2 & "").Trim <> "" Then
                                    If File.Exists((url2 & "").Trim) Then
                                        Dim ZippatoBenne As Boolean = False
                                        Try
                                            zip.AddFile((url2 & "").Trim, Pathallegato)
                                            ZippatoBenne = True
                                        Catch ex1 As Exception
                                            ZippatoBenne = False
                                        End Try

                                        If ZippatoBenne = False Then
                                            Throw New Exception("er_zip.AddFile " & (url2 & "").Trim & " IN " & Pathallegato & " KNOT: " & notificaFattele.Chiave)
                                        End If
                                    End If
                                End If
                            Next

                        End If

                    End If

                End While
                ' Saving after the loop means that a thrown lookup or zip error leaves no file at
                ' the returned path.
                zip.Save((pathzip & "").Trim)
                zip.Dispose()
            End Using
            Return (pathzip & "").Trim
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
        End Try
    End Function
    'FATTURA PASSIVA DA NOTIFICHE'
    Public Function GeneraZipFattureEleSempDaNotifiche(ByVal DataDa As String, ByVal DataA As String, ByVal DataRicDa As String, ByVal DataRicA As String, ByVal NumeroDa As String, ByVal NumeroA As String,
                                           ByVal Fornitore As String,
                                           ByVal TipoDoc As String,
              ByVal includiAllegati As Boolean,
                                           ByRef indirizzozip As String) As Integer
        ' Queues the "ZipPdfFatEleSem" job instead of building the archive, and returns its
        ' sequence number, or -1 after logging. The encrypted target path goes back through
        ' indirizzozip.
        Try
            Dim funzionipw As New FunzioniPegasoWeb(Login)
            Dim pathzip As String = ""
            pathzip = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC) & "ArchivioFattureXMLSemplificate_Passive" & Date.Now.ToString("yyyyMMddHHmmss") & ".zip"
            ' The 16 hyphen-separated fields follow the same layout as
            ' GeneraZipFattureElesemplificata: dates, reception dates, numbers, supplier, document
            ' type, an empty causale, the search tag "Fattura_Fornitore", user, encrypted path,
            ' group, an empty payment code, and "0" for both last payment dates.
            Dim parametri As String = DataDa
            parametri = parametri & "-" & DataA
            parametri = parametri & "-" & DataRicDa
            parametri = parametri & "-" & DataRicA
            parametri = parametri & "-" & NumeroDa
            parametri = parametri & "-" & NumeroA
            parametri = parametri & "-" & Fornitore
            parametri = parametri & "-" & TipoDoc
            parametri = parametri & "-" & "" 'ARG2
            parametri = parametri & "-" & "Fattura_Fornitore"
            parametri = parametri & "-" & Login.Utente
            parametri = parametri & "-" & Utility.CryptData(pathzip)
            parametri = parametri & "-" & Login.Gruppo
            parametri = parametri & "-" & ""
            parametri = parametri & "-" & "0"
            parametri = parametri & "-" & "0"
            indirizzozip = Utility.CryptData(pathzip)
            Dim seqjob As Integer = funzionipw.LanciaJob(, "ZipPdfFatEleSem", FunzioniPegasoWeb.jobsType.system, Login.Azienda, Login.Utente, Date.Now, Login.SessionID, parametri, , , , True)
            If seqjob < 0 Then
                Throw New Exception("er_LanciaJob")
            End If
            Return seqjob
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Opens a connection of its own on the company database, inserts through the transaction-aware
    ''' overload, and makes sure the connection is closed even after a failure.
    ''' </summary>
    Public Function InserisciInCodaErrati(ByVal SeqNumPassivo As Integer) As Boolean
        Dim Conn As New Odbc.OdbcConnection
        Try
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()
            Dim ritorno As Boolean = InserisciInCodaErrati(Conn, SeqNumPassivo)
            Conn.Close()
            Return ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Conn.State <> ConnectionState.Closed Then Conn.Close()
        End Try
    End Function

    Public Function InserisciInCodaErrati(ByRef DBData As Odbc.OdbcConnection, ByVal SeqNumPassivo As Integer) As Boolean
        'gestisce il caso in cui si debba cmq fare l'upload della fattura elettronica 
        Try
            Return InserisciInCodaErrati(DBData, Nothing, SeqNumPassivo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the INSERT with literal values: not in use, the current user, CURRENT_TIMESTAMP, the
    ''' current application, an empty state, the current company, the given sequence number, and
    ''' TIPO 'P'.
    ''' </summary>
    Public Function InserisciInCodaErrati(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal SeqNumPassivo As Integer) As Boolean
        Try
            'gestisce il caso in cui si debba cmq fare l'upload della fattura elettronica 
            Dim sql As String = "INSERT INTO dt_fattele_sq_er (INUSE, USERINUSE, PRGINUSE, PWUTENTE, PWDATA, PWPROGRAMMA, STATO, DITTA, SEQNUM, TIPO) VALUES"
            sql = sql & "(0, '', '', '" & Login.Utente & "', CURRENT_TIMESTAMP, '" & Login.ApplicazioneDelTab & "', '', '" & Login.Azienda & "'," & SeqNumPassivo & ", 'P')"
            Dim daErr As Odbc.OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                daErr = New Odbc.OdbcCommand(sql, DBData)
            Else
                daErr = New Odbc.OdbcCommand(sql, DBData, DBDataTran)
            End If
            Dim verificaerrRig As Integer = daErr.ExecuteNonQuery
            ' Anything other than exactly one inserted row is turned into an exception, so the
            ' caller gets False and the log records the sequence number.
            If verificaerrRig <> 1 Then
                Throw New Exception("er_InserisciInCodaErrati_PASSIVO_" & SeqNumPassivo)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection on the company database, delegates to the overload that takes a
    ''' connection, and returns its result. If an exception escapes, it logs it, closes the
    ''' connection in Finally, and returns False.
    ''' </summary>
    Public Function EliminaInCodaErrati(ByVal SeqNumPassivo As Integer) As Boolean
        Dim Conn As New Odbc.OdbcConnection
        Try
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()
            Dim ritorno As Boolean = EliminaInCodaErrati(Conn, SeqNumPassivo)
            Conn.Close()
            Return ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Conn.State <> ConnectionState.Closed Then Conn.Close()
        End Try
    End Function

End Class
