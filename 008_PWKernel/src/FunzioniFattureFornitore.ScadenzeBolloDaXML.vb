' Supplier e-invoice support: it lists queued error entries, deletes one queue entry, and reads
' the invoice XML linked to a notification to build payment instalments, detect virtual stamp duty
' and return a DatiCigCupXML result. Most operations come as chained overloads: one opens its own
' connection from Login.DBAziendaString, one takes an open connection and passes Nothing as the
' transaction, and the last one does the work inside the optional transaction. Failures are logged
' with Utility.LogRecord and reported through a sentinel return (False, Nothing or -1) instead of
' an exception. The XML path is taken from the notification's archived document when one is
' referenced, falling back to its stored file path.
Imports System.IO
Imports System.Xml
Imports TelnoVan.TelnoVan
Imports System.Globalization

Partial Public Class FunzioniFattureFornitore

    ''' <summary>
    ''' Runs the deletion without a transaction; any error is logged and reported as False.
    ''' </summary>
    Public Function EliminaInCodaErrati(ByRef DBData As Odbc.OdbcConnection, ByVal SeqNumPassivo As Integer) As Boolean
        Try
            Return EliminaInCodaErrati(DBData, Nothing, SeqNumPassivo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The queue row is identified by SEQNUM plus TIPO 'P', so only the passive entry for this
    ''' sequence number is targeted.
    ''' </summary>
    Public Function EliminaInCodaErrati(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal SeqNumPassivo As Integer) As Boolean
        Try
            Dim SCString As New Specialized.StringCollection
            SCString.Add("SEQNUM = " & SeqNumPassivo)
            SCString.Add("TIPO = 'P'")
            ' Exactly one row must be deleted: zero or several affected rows are turned into an
            ' exception, which is logged, and the method returns False.
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_fattele_sq_er", SCString, True) <> 1 Then
                Throw New Exception("er_Utility.DeleteRecord dt_fattele_sq_er " & SeqNumPassivo & "_PASSIVO")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection for the whole call; on failure it logs and returns Nothing, so callers
    ''' must check for Nothing before iterating.
    ''' </summary>
    Public Function RecuperaNotificheErrate() As ArrayList
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim ArrayNot As ArrayList = RecuperaNotificheErrate(DBData)

            DBData.Close()

            Return ArrayNot

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Closes the connection when an exception happened after Open, because the Close in
            ' the Try block is skipped in that case.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Delegates with no transaction; Nothing means failure, while an empty list means no pending
    ''' entries.
    ''' </summary>
    Public Function RecuperaNotificheErrate(ByRef DBData As Odbc.OdbcConnection) As ArrayList
        Try
            Return RecuperaNotificheErrate(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Selects passive queue rows (TIPO 'P', SEQNUM &gt; 0) with no state yet that belong to the
    ''' current company or to no company, and returns their SEQNUM values in the order the driver
    ''' returns them, since the query has no ORDER BY.
    ''' </summary>
    Public Function RecuperaNotificheErrate(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction) As ArrayList
        Try
            Dim ArrayNot As New ArrayList

            Dim SQLString As String = "SELECT * FROM dt_fattele_sq_er WHERE (DITTA IS NULL OR DITTA  = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            SQLString &= " AND SEQNUM > 0 AND TIPO = 'P'"
            Dim ODBCCommand As Odbc.OdbcCommand = Nothing
            ' Attaching the caller's transaction keeps the read inside that transaction; without
            ' it the plain constructor is used.
            If DBDataTran Is Nothing Then
                ODBCCommand = New Odbc.OdbcCommand(SQLString, DBData)
            Else
                ODBCCommand = New Odbc.OdbcCommand(SQLString, DBData, DBDataTran)
            End If
            ' ODBC binds the ? marker by position, so the parameter name only documents intent;
            ' appending "" turns a Nothing company into an empty string.
            ODBCCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim ODBCDataReader As New Odbc.OdbcDataAdapter(ODBCCommand)
            Dim DTReader As New DataTable
            ODBCDataReader.Fill(DTReader)

            For Each DrwRow As DataRow In DTReader.Rows
                ' Values are added as read from the DataRow, so each element is an untyped Object.
                ArrayNot.Add(DrwRow("SEQNUM"))
            Next

            Return ArrayNot

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection for the lookup; Nothing is returned both on lookup failures and
    ''' on XML errors.
    ''' </summary>
    Public Function RecuperaListaScadenzeDaXML(ByVal KNotifica As Integer, ByVal KFatFor As Integer) As ArrayList
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim ArrayScad As ArrayList = RecuperaListaScadenzeDaXML(DBData, KNotifica, KFatFor)

            DBData.Close()

            Return ArrayScad

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaListaScadenzeDaXML(ByRef DBData As Odbc.OdbcConnection, ByVal KNotifica As Integer, ByVal KFatFor As Integer) As ArrayList
        Try
            Return RecuperaListaScadenzeDaXML(DBData, Nothing, KNotifica, KFatFor)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Resolves both keys first; a Chiave of zero or less means the record was not found and aborts
    ''' with a logged exception.
    ''' </summary>
    Public Function RecuperaListaScadenzeDaXML(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal KNotifica As Integer, ByVal KFatFor As Integer) As ArrayList
        Try
            Dim ObjNotifica As NotificaFattEleSuppl = RecuperaNotificaSuppl(DBData, DBDataTran, KNotifica)
            If ObjNotifica.Chiave <= 0 Then Throw New Exception("er_RecuperaNotificaSuppl_" & KNotifica)

            Dim ObjFatFor As TestataFatturaFornitore = RecuperaTestataFatturaFornitore(DBData, DBDataTran, KFatFor)
            If ObjFatFor.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaFornitore_" & KFatFor)

            Return RecuperaListaScadenzeDaXML(DBData, DBDataTran, ObjNotifica, ObjFatFor)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns each DettaglioPagamento element of the XML into a ScadenzaFatturaFornitore carrying
    ''' order, sign, payment type, invoice key, due date, amount and VAT split type.
    ''' </summary>
    Public Function RecuperaListaScadenzeDaXML(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ObjNotifica As NotificaFattEleSuppl, ByVal ObjFatFor As TestataFatturaFornitore) As ArrayList
        Try
            Dim FunzioneDoc As New FunzioniDocumentale(Login)
            Dim FunzioneAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim FunzioneModPag = New FunzioniModalitaPagamento(Login)
            ' The purchase reason and the payment mode must both resolve to a non-blank Codice;
            ' otherwise the whole list is abandoned.
            Dim ObjCausale As FunzioniAnagrafiche.CausaleAcquisto = FunzioneAnagrafiche.RecuperaCausaleAcquisto(DBData, DBDataTran, ObjFatFor.Causale)
            If (ObjCausale.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleAcquisto_" & ObjFatFor.Causale)
            Dim ObjModalitaPagamento As FunzioniModalitaPagamento.ModalitaPagamento = FunzioneModPag.RecuperaModalitaPagamento(DBData, DBDataTran, ObjFatFor.ModalitaPagamento, False)
            If (ObjModalitaPagamento.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaModalitaPagamento_" & ObjFatFor.ModalitaPagamento)

            Dim SFileXml As String = ""

            ' Path resolution order: an archived document (KDocXml > 0) wins; if its properties
            ' cannot be found, XmlFilePath is used or, when that is blank, an error is raised;
            ' without KDocXml only XmlFilePath is used.
            If ObjNotifica.KDocXml > 0 Then
                Dim ObjProprietaDoc As FunzioniDocumentale.DocumentProperty = FunzioneDoc.ProprietaDocumento(DBData, DBDataTran, ObjNotifica.KDocXml)
                If ObjProprietaDoc.Codice <= 0 Then
                    If (ObjNotifica.XmlFilePath & "").Trim <> "" Then
                        SFileXml = (ObjNotifica.XmlFilePath & "").Trim
                    Else
                        Throw New Exception("er_ProprietaDocumento_" & ObjNotifica.KDocXml)
                    End If
                Else
                    SFileXml = GeneraUrlFile(DBData, DBDataTran, ObjProprietaDoc)
                End If
            ElseIf (ObjNotifica.XmlFilePath & "").Trim <> "" Then
                SFileXml = (ObjNotifica.XmlFilePath & "").Trim
            End If

            ' An empty path or a file that does not exist on disk stops processing here.
            If (SFileXml & "").Trim = "" OrElse Not File.Exists((SFileXml & "").Trim) Then Throw New Exception("er_XmlFilePath_" & SFileXml)

            ' The file must not be locked by another process before XmlDocument.Load reads it.
            If Not Utility.isFileFree((SFileXml & "").Trim) Then Throw New Exception("er_FileNotFree_" & (SFileXml & "").Trim)

            Dim doc As New XmlDocument

            doc.Load((SFileXml & "").Trim)

            ' GetElementsByTagName returns every DatiPagamento in the document in document order,
            ' so several payment blocks all feed the same list with continuous numbering.
            Dim xmlNodeListPayments As XmlNodeList = doc.GetElementsByTagName("DatiPagamento")
            Dim Segno As String = "+"
            ' Credit-note reasons mark every instalment with "-", and their amounts are negated
            ' below.
            If ObjCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCreditoFornitore OrElse ObjCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCredFornitoreServizi Then Segno = "-"
            ' OrdineRata is shared across all payment blocks and advances only when a
            ' DettaglioPagamento with children is added.
            Dim OrdineRata As Integer = 1
            ' TipoRata lives outside the loop, so a DivisioneIva value not handled below keeps the
            ' previous instalment's value, starting from an empty string.
            Dim TipoRata As String = ""

            Dim RetArray As New ArrayList

            For Each XMLNodePayment As XmlNode In xmlNodeListPayments
                If XMLNodePayment.HasChildNodes Then
                    For Each XMLNodeDetails As XmlNode In XMLNodePayment.ChildNodes
                        Select Case (XMLNodeDetails.Name & "").Trim
                            Case "DettaglioPagamento"
                                If XMLNodeDetails.HasChildNodes Then
                                    Dim ObjScadenza As New ScadenzaFatturaFornitore
                                    ObjScadenza.Ordine = OrdineRata
                                    ' Segno is set before the child elements are read, so the
                                    ' negation of ImportoPagamento works whatever order the
                                    ' elements appear in.
                                    ObjScadenza.Segno = Segno
                                    ObjScadenza.Tipopagamento = ObjModalitaPagamento.TipologiaPagamento
                                    ObjScadenza.ChiaveFattura = ObjFatFor.Chiave
                                    For Each XMLNodePaymentDetails As XmlNode In XMLNodeDetails.ChildNodes
                                        Select Case (XMLNodePaymentDetails.Name & "").Trim
                                            Case "DataScadenzaPagamento"
                                                ' The date must be exactly yyyy-MM-dd; any other
                                                ' format throws, and the catch turns that into
                                                ' Nothing for the whole list. The text is rewritten
                                                ' as yyyyMMdd and stored as an integer.
                                                Dim DataScad As String = Date.ParseExact(XMLNodePaymentDetails.InnerText.Trim, "yyyy-MM-dd", New DateTimeFormatInfo).ToString("yyyyMMdd")
                                                If Not Utility.IsDate(DataScad) Then Throw New Exception("er_Utility.IsDate_" & DataScad)
                                                If Not Integer.TryParse(DataScad, ObjScadenza.DataScadenza) Then Throw New Exception("er_TryParse_" & DataScad)
                                            Case "ImportoPagamento"
                                                ' The XML amount uses a dot for decimals, so it is
                                                ' parsed with the invariant culture. A
                                                ' detail without ImportoPagamento keeps whatever
                                                ' Importo the new object starts with.
                                                If Not Decimal.TryParse((XMLNodePaymentDetails.InnerText & "").Trim, NumberStyles.Number, CultureInfo.InvariantCulture, ObjScadenza.Importo) Then Throw New Exception("er_ImportoPagamento")
                                                ' Credit notes store negative amounts, for example
                                                ' 150.00 becomes -150.00.
                                                If ObjScadenza.Segno = "-" Then ObjScadenza.Importo *= -1
                                        End Select
                                    Next
                                    ' Example with three instalments: Prima_Rata_Solo_Iva gives
                                    ' "tuttaiva", "rata", "rata"; Tutto_PrimaRata gives
                                    ' "rata+tuttaiva", "rata", "rata"; Uniforme gives
                                    ' "rata+ivauniforme" for every instalment.
                                    If OrdineRata = 1 AndAlso ObjModalitaPagamento.DivisioneIva = FunzioniModalitaPagamento.DistribuzioneIva.Prima_Rata_Solo_Iva Then
                                        TipoRata = "tuttaiva"
                                    Else
                                        If ObjModalitaPagamento.DivisioneIva = FunzioniModalitaPagamento.DistribuzioneIva.Tutto_PrimaRata Then
                                            If OrdineRata = 1 Then
                                                TipoRata = "rata+tuttaiva"
                                            Else
                                                TipoRata = "rata"
                                            End If
                                        ElseIf ObjModalitaPagamento.DivisioneIva = FunzioniModalitaPagamento.DistribuzioneIva.Uniforme Then
                                            TipoRata = "rata+ivauniforme"
                                        ElseIf ObjModalitaPagamento.DivisioneIva = FunzioniModalitaPagamento.DistribuzioneIva.Prima_Rata_Solo_Iva Then
                                            TipoRata = "rata"
                                        End If
                                    End If
                                    ObjScadenza.TipoRata = (TipoRata & "").Trim
                                    RetArray.Add(ObjScadenza)
                                    OrdineRata += 1
                                End If
                        End Select
                    Next
                End If
            Next

            ' An XML without any DettaglioPagamento yields an empty list, which differs from
            ' Nothing, the value returned on error.
            Return RetArray

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns 1 when virtual stamp duty is declared, 0 when it is not, and -1 on any error.
    ''' </summary>
    Public Function RecuperaPresenzaBolloDaXML(ByVal KNotifica As Integer) As Integer
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim PresBolloXML As Integer = RecuperaPresenzaBolloDaXML(DBData, KNotifica)

            DBData.Close()

            Return PresBolloXML

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaPresenzaBolloDaXML(ByRef DBData As Odbc.OdbcConnection, ByVal KNotifica As Integer) As Integer
        Try
            Return RecuperaPresenzaBolloDaXML(DBData, Nothing, KNotifica)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Uses the same path resolution, existence check and lock check as the instalment reader
    ''' before loading the XML.
    ''' </summary>
    Public Function RecuperaPresenzaBolloDaXML(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal KNotifica As Integer) As Integer
        Try
            Dim FunzioneDoc As New FunzioniDocumentale(Login)
            Dim ObjNotifica As NotificaFattEleSuppl = RecuperaNotificaSuppl(DBData, DBDataTran, KNotifica)
            If ObjNotifica.Chiave <= 0 Then Throw New Exception("er_RecuperaNotificaSuppl_" & KNotifica)

            Dim SFileXml As String = ""

            If ObjNotifica.KDocXml > 0 Then
                Dim ObjProprietaDoc As FunzioniDocumentale.DocumentProperty = FunzioneDoc.ProprietaDocumento(DBData, DBDataTran, ObjNotifica.KDocXml)
                If ObjProprietaDoc.Codice <= 0 Then
                    If (ObjNotifica.XmlFilePath & "").Trim <> "" Then
                        SFileXml = (ObjNotifica.XmlFilePath & "").Trim
                    Else
                        Throw New Exception("er_ProprietaDocumento_" & ObjNotifica.KDocXml)
                    End If
                Else
                    SFileXml = GeneraUrlFile(DBData, DBDataTran, ObjProprietaDoc)
                End If
            ElseIf (ObjNotifica.XmlFilePath & "").Trim <> "" Then
                SFileXml = (ObjNotifica.XmlFilePath & "").Trim
            End If

            If (SFileXml & "").Trim = "" OrElse Not File.Exists((SFileXml & "").Trim) Then Throw New Exception("er_XmlFilePath_" & SFileXml)

            If Not Utility.isFileFree((SFileXml & "").Trim) Then Throw New Exception("er_FileNotFree_" & (SFileXml & "").Trim)

            Dim doc As New XmlDocument

            doc.Load((SFileXml & "").Trim)

            ' Every DatiBollo element in the document is scanned; when there is none, the result
            ' stays 0.
            Dim xmlNodeListPayments As XmlNodeList = doc.GetElementsByTagName("DatiBollo")
            Dim RetValue As Integer = 0

            For Each XMLNodePayment As XmlNode In xmlNodeListPayments
                If XMLNodePayment.HasChildNodes Then
                    For Each XMLNodeDetails As XmlNode In XMLNodePayment.ChildNodes
                        Select Case (XMLNodeDetails.Name & "").Trim
                            Case "BolloVirtuale"
                                ' The comparison ignores case and surrounding spaces, and once any
                                ' BolloVirtuale reads SI the result stays 1.
                                If (XMLNodeDetails.InnerText & "").Trim.ToUpper = "SI" Then RetValue = 1
                        End Select
                    Next
                End If
            Next

            Return RetValue

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and returns Nothing on failure, so callers must test the result
    ''' before reading its fields.
    ''' </summary>
    Public Function RecuperaPresenzaDatiCigCupXML(ByVal KNotifica As Integer) As DatiCigCupXML
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim DatiXML As DatiCigCupXML = RecuperaPresenzaDatiCigCupXML(DBData, KNotifica)

            DBData.Close()

            Return DatiXML

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Delegates with no transaction; errors are logged and reported as Nothing.
    ''' </summary>
    Public Function RecuperaPresenzaDatiCigCupXML(ByRef DBData As Odbc.OdbcConnection, ByVal KNotifica As Integer) As DatiCigCupXML
        Try
            Return RecuperaPresenzaDatiCigCupXML(DBData, Nothing, KNotifica)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
