' Archives a proforma invoice's file as a versioned document and checks whether a proforma invoice
' number is unique. Each public overload without connection arguments opens its own connections
' and delegates to the overload that receives them. The archiving wrapper opens the company and
' archive databases, starts a transaction on each, and commits both only if the inner routine
' returns a positive document key. The inner routine loads the invoice header, removes or detaches
' any previous document, saves the new file, records search filters, retires the old version,
' flags the invoice as printed and queues or updates its sending state. Errors are logged and
' reported as 0 or False instead of being thrown to the caller.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Globalization
Partial Public Class FunzioniFattureProforma

    ''' <summary>
    ''' Returns the new document key, or 0 when anything fails; in that case both transactions are
    ''' rolled back.
    ''' </summary>
    Public Function ArchiviaDocFatturaProforma(ByVal ChiaveFattura As String, ByVal IndirizzoFileTemporaneo As String, Optional ByVal InsInAreaTransitoInvioMail As Boolean = False, Optional ByVal InsertAllegato As Boolean = False, Optional ByVal OriginalUploadedFile As String = "") As Integer
        Dim DBDati As New OdbcConnection
        Dim DBDatiTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            DBDatiTran = DBDati.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            Dim ChiaveDoc As Integer = ArchiviaDocFatturaProforma(DBDati, DBDatiTran, DBArchivio, DBArchivioTran, ChiaveFattura, IndirizzoFileTemporaneo, InsInAreaTransitoInvioMail, InsertAllegato, OriginalUploadedFile)

            ' The inner overload logs its own errors and returns 0, so throwing here sends control
            ' to the Catch that rolls back both databases.
            If ChiaveDoc <= 0 Then
                Throw New Exception("er_ArchiviaDocFatturaProforma")
            End If

            DBDatiTran.Commit()
            ' Clearing the reference means that, if the archive commit then throws, the Catch does
            ' not try to roll back a transaction that is already committed.
            DBDatiTran = Nothing
            DBArchivioTran.Commit()

            DBDati.Close()
            DBArchivio.Close()

            Return ChiaveDoc
        Catch ex As Exception
            If Not DBDatiTran Is Nothing Then DBDatiTran.Rollback()
            If Not DBArchivioTran Is Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)

            Return 0
        Finally
            ' A State of 0 is Closed; this closes whichever connection an exception left open.
            If Not (DBDati.State = 0) Then DBDati.Close()
            If Not (DBArchivio.State = 0) Then DBArchivio.Close()
        End Try
    End Function
    ''' <summary>
    ''' Works inside the caller's transactions and never commits or rolls back itself; on failure it
    ''' logs and returns 0, leaving any partial writes for the caller to roll back.
    ''' </summary>
    Public Function ArchiviaDocFatturaProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveFattura As String, ByVal IndirizzoFileTemporaneo As String, ByVal InsInAreaTransitoInvioMail As Boolean, ByVal InsertAllegato As Boolean, ByVal OriginalUploadedFile As String) As Integer
        Try

            Dim DocFun As New FunzioniDocumentale(Login)
            Dim InvioMailFun As New FunzioniInvioDocumenti(Login)
            Dim AnagFun As New FunzioniAnagrafiche(Login)

            Dim objFattura As TestataFatturaProforma = RecuperaTestataFatturaProforma(DBdata, DBdataTran, ChiaveFattura)
            If objFattura.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaProforma")
            End If

            ' Looks up any document already archived for this invoice key under the
            ' FATTURAPROFORMA division.
            Dim CurrDoc As FunzioniDocumentale.DocumentProperty = DocFun.PrelevaDocumentoDaChiaveDoc(DBdata, DBdataTran, objFattura.Chiave, "FATTURAPROFORMA")
            If CurrDoc.Codice > 0 Then
                If CurrDoc.Versione = -1 Then
                    'è un doc eliminato logicamente
                    If Not DocFun.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, CurrDoc) Then Throw New Exception("er_EliminaFile_" & CurrDoc.Codice)
                Else
                    ' A live previous version is taken out of the mail sending and transit areas
                    ' so that it is not sent alongside the new one.
                    If Not InvioMailFun.EliminaListaDocumentiDaAreaDiInvioMail(DBdata, DBdataTran, CurrDoc.Codice, False) Then
                        Throw New Exception("er_EliminaListaDocumentiDaAreaDiInvioMail_" & CurrDoc.Codice)
                    End If
                    If Not InvioMailFun.EliminaListaDocumentiDaAreaDiTransito(DBdata, DBdataTran, CurrDoc.Codice, False) Then
                        Throw New Exception("er_EliminaListaDocumentiDaAreaDiTransito_" & CurrDoc.Codice)
                    End If
                End If
            End If

            ' First archive gives version 0, otherwise previous version plus one: an existing
            ' version 2 becomes 3, and a logically deleted one (version -1) restarts at 0.
            Dim NewVerNum As Integer = 0
            If CurrDoc.Codice > 0 Then
                NewVerNum = CurrDoc.Versione + 1
            End If

            ' For invoice number 12 at version 3 the name becomes FTP_12_3; version 0 gets no
            ' suffix.
            Dim NomeFile As String = "FTP_" & objFattura.NumeroFattura
            Dim Estensione As String = ""
            If NewVerNum > 0 Then
                '27/01/2010 Stringa che identifica se il documento è un altra versione
                NomeFile = NomeFile & "_" & NewVerNum
            End If

            ' The extension is the text after the last dot, so scan.jpeg yields jpeg and
            ' FTP_12_3.jpeg. A name without a dot makes LastIndexOf return -1, so the whole name
            ' becomes the extension.
            If InsertAllegato AndAlso OriginalUploadedFile <> "" Then
                'prelevo l'effettiva estensione del file uploadato
                Estensione = OriginalUploadedFile.Substring(OriginalUploadedFile.LastIndexOf(".") + 1, OriginalUploadedFile.Length - OriginalUploadedFile.LastIndexOf(".") - 1)
                NomeFile = NomeFile & "." & Estensione
            Else
                Estensione = "pdf"
                NomeFile = NomeFile & ".pdf"
            End If

            '27/01/2010 creo la descrizione del documento
            Dim Descrizione As String = ""
            If Login.Lingua.ToUpper = "IT" Then
                ' DataFattura must be an eight-digit yyyyMMdd string; any other format makes
                ' ParseExact throw and the routine returns 0. The description shows the date as
                ' dd/MM/yyyy.
                Descrizione = "Fattura Proforma " & objFattura.NumeroFattura & " del " & Date.ParseExact(objFattura.DataFattura, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy")
            Else
                Descrizione = "Proforma invoice " & objFattura.NumeroFattura & " date " & Date.ParseExact(objFattura.DataFattura, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy")
            End If
            '07/03/2006 In base alla causale della fattura prelevo il tipo documento associato alla fattura. Se non riesce a prelevarlo salva un errore e return 0
            Dim objCaus As FunzioniAnagrafiche.CausaleVendita = AnagFun.RecuperaCausaleVendita(DBdata, DBdataTran, objFattura.Causale)
            ' An empty Codice means the sales causal of the invoice could not be found.
            If objCaus.Codice = "" Then
                Throw New Exception("er_RecuperaCausaleVendita_" & objFattura.Causale)
            End If

            ' The document type is resolved from the causal's type and code for the FATPRO
            ' context; without one the file cannot be saved.
            Dim TipoDoc As String = DocFun.RecuperaTipoDoc_DaCausale(DBdata, DBdataTran, "FATPRO", FunzioniAnagrafiche.TipoCausale.Vendita, objCaus.TipoCausale, objCaus.Codice)
            If TipoDoc Is Nothing OrElse TipoDoc = "" Then
                Throw New Exception("Er_RecuperaTipoDoc_DaCausale_FATPRO_" & objFattura.Causale)
            End If

            Dim NomeDiv As String = "FATTURAPROFORMA"

            ' The invoice key is passed both as the document's owner key and as its reference. The
            ' file name is first cleaned by ValidateString using the AtributoFileCorretto match
            ' type.
            Dim ChiaveDoc As Integer = DocFun.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Utility.ValidateString(NomeFile, TelnoVan.TelnoVan.MatchType.AtributoFileCorretto), IndirizzoFileTemporaneo, objFattura.Chiave, Descrizione, TipoDoc, objFattura.NumeroFattura, NomeDiv, objFattura.Chiave, Login.Utente, NewVerNum, Estensione, objFattura.DataFattura, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, objFattura.IntestatarioOriginale, 0)
            If ChiaveDoc <= 0 Then
                Throw New Exception("er_SalvaFile")
            End If

            ' Only this argument position gets the value with Nothing replaced by an empty string;
            ' the earlier position receives the raw value.
            Dim IntestatarioOrig As String = ""
            If objFattura.IntestatarioOriginale Is Nothing Then
                IntestatarioOrig = ""
            Else
                IntestatarioOrig = objFattura.IntestatarioOriginale
            End If
            If Not DocFun.SettaFiltriRicercaDocumento(DBdata, DBdataTran, ChiaveDoc, objFattura.IntestatarioOriginale, "", 0, "", objFattura.ClienteFatturazione, IntestatarioOrig, "", "", "", "", objFattura.Causale, "", "", 0, "", Decimal.Zero, Nothing) Then
                Throw New Exception("er_SettaFiltriRicercaDocumento")
            End If

            ' Only a replacement version has an older document to mark as obsolete in favour of
            ' the new key.
            If NewVerNum > 0 Then
                '10/04/2016 se è in aggiornamento devo rendere obsoleta la vecchia versione del documento
                If Not DocFun.SettaObsoletoXNewVersione(DBdata, DBdataTran, "FATTURAPROFORMA", objFattura.Chiave, ChiaveDoc) Then
                    Throw New Exception("er_SettaObsoletoXNewVersione_" & ChiaveDoc)
                End If
            End If

            ' With NewVerNum at 0 or above, the invoice header is flagged as printed.
            If NewVerNum > -1 Then
                If Not SettaFlagStampatoTestataFatturaProforma(DBdata, DBdataTran, ChiaveFattura, True) Then
                    Throw New Exception("er_SettaFlagStampatoTestataFatturaProforma")
                End If
            End If

            ' The new document is either queued in the transit area, or its sending state is
            ' recalculated and stored.
            If InsInAreaTransitoInvioMail Then
                '26/03/2012 salvo il documento nelle aree di transito e invio mail
                If Not InvioMailFun.InserisciInDocumentiInAreaDiTransito(DBdata, DBdataTran, ChiaveDoc) Then
                    Throw New Exception("er_InserisciInDocumentiInAreaDiTransito")
                End If
            Else
                If NewVerNum > -1 Then
                    Dim valo As FunzioniDocumentale.StatoInvioDocumento = DocFun.CalcolaStatoInvioDocumento(DBdata, DBdataTran, ChiaveDoc)
                    If Not DocFun.SettaStatoInvioDocumento(DBdata, DBdataTran, ChiaveDoc, valo) Then
                        Throw New Exception("er_SettaStatoInvioDocumento")
                    End If
                End If
            End If

            ' Adds a row linking the saved document to the invoice as an attachment; a result of 0
            ' or less counts as failure.
            If InsertAllegato Then
                If InserisciRigaAllegatoProforma(DBdata, DBdataTran, objFattura.Chiave, ChiaveDoc, Descrizione, "FATTURAPROFORMA") <= 0 Then
                    Throw New Exception("er_InserisciRigaAllegato")
                End If
            End If


            Return ChiaveDoc

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection without a transaction. False means either that the number is
    ''' already in use or that the check failed and was logged.
    ''' </summary>
    Public Function ControllaNumeroFatturaProformaUnivoco(ByVal NumeroFattura As String, ByVal ChiaveFattura As Integer) As Boolean

        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Pron As Boolean = ControllaNumeroFatturaProformaUnivoco(DBData, NumeroFattura, ChiaveFattura)

            DBData.Close()

            Return Pron

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        Finally
            If Not (DBData.State = 0) Then DBData.Close()

        End Try
    End Function
    Public Function ControllaNumeroFatturaProformaUnivoco(ByRef DBdata As OdbcConnection, ByVal NumeroFattura As String, ByVal ChiaveFattura As Integer) As Boolean

        Try

            ' A nonzero ChiaveFattura excludes that invoice itself, so re-saving an invoice with
            ' its own number is not treated as a duplicate.
            Dim Comando As String = "SELECT NUMEROFATTURA FROM dt_fatpro_head"
            Comando = Comando & " WHERE NUMEROFATTURA=?"
            If (ChiaveFattura <> 0) Then
                Comando = Comando & " AND CHIAVE<>" & ChiaveFattura
            End If

            Dim cmd As New OdbcCommand(Comando, DBdata)
            ' The ODBC ? placeholder is bound by position; a Nothing number is sent as an empty
            ' string.
            cmd.Parameters.AddWithValue("@NumeroFattura", If(NumeroFattura, ""))
            ' ExecuteScalar gives Nothing when no row matches; concatenating with an empty string
            ' turns that into text. A blank result means no other invoice uses the number, so it
            ' is unique.
            If (((cmd.ExecuteScalar() & "") & "").Trim = "") Then
                Return True
            End If

            Return False

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function
End Class
