' Reorders the rows of a sales order by swapping ORDINAMENTO values with the nearest neighbouring
' row. It also archives the order's confirmation document as a new version in a separate archive
' database, and sets the printed and approval flags on the order header. Most public methods come
' in pairs: one overload opens a connection, begins a transaction and calls the overload that
' takes a connection and transaction, committing only if it succeeds and rolling back otherwise.
' The transaction-taking overloads do not commit; on failure they log and return False or 0, so
' the caller must roll back. Besides saving the file, archiving updates search filters, marks
' older versions obsolete, sets the printed flag, updates the send areas, writes attachment rows
' and records the order addresses.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniVendita

#Region "Variabili"

#End Region

#Region "Funzioni Griglia Ordini"

    ''' <summary>
    ''' Moves a row up by swapping its ORDINAMENTO with the row that has the largest ORDINAMENTO
    ''' below it in the same order. Both updates run on the caller's transaction, which this method
    ''' does not commit or roll back. It returns True only when both single-row updates succeed;
    ''' otherwise it logs and returns False, and the caller's rollback must undo a first update
    ''' whose partner failed.
    ''' </summary>
    Public Function OrdinaRigheSpostaInAlto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer)
        Try

            Dim Riga As RigaOrdine = RecuperaRigaOrdineVendita(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A key of zero or less signals a failed lookup; throwing turns it into the False
            ' return.
            If Riga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVendita")
            Dim nOrdinamento As Integer = Riga.Ordinamento

            'recupero la riga dell'ordine con ordinamento minore dell'attuale
            Dim ChiaveRigaOrdineGreaterThan As Integer = 0
            ' Descending order makes ExecuteScalar, which reads the first column of the first row,
            ' return the nearest row above. Example: with rows at ORDINAMENTO 10, 20 and 30,
            ' moving the row at 30 selects the row at 20.
            Dim SQLString As String = "SELECT CHIAVE FROM dt_ordven_rows WHERE CHIAVEORDINE=" & Riga.ChiaveOrdine & " AND ORDINAMENTO<" & Riga.Ordinamento & " ORDER BY ORDINAMENTO DESC "
            Dim DbCmd As OdbcCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            Dim DBRes As Object = DbCmd.ExecuteScalar()
            ' When no row lies above (the row is already first), the key stays 0, and the lookup
            ' below must still yield a key above 0 or the method throws.
            If Not DBRes Is Nothing AndAlso Not DBRes Is DBNull.Value Then ChiaveRigaOrdineGreaterThan = Integer.Parse(DBRes)

            'recupera la riga che devo spostare in basso
            Dim RigaOrdinamentoTraRighe As RigaOrdine = RecuperaRigaOrdineVendita(DBdata, DBdataTran, ChiaveRigaOrdineGreaterThan, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If RigaOrdinamentoTraRighe.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVendita")
            Dim nOrdinamentoTraRighe As Integer = RigaOrdinamentoTraRighe.Ordinamento

            Dim campiFiltro As StringCollection = New StringCollection
            campiFiltro.Add("CHIAVE=" & Riga.Chiave)
            ' Puts the neighbour's value on the moved row; any SetFlag result other than 1 counts
            ' as failure. Continuing the example, the row at 30 gets 20 and the row at 20 then
            ' gets 30, so only these two rows exchange places.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ordven_rows", nOrdinamentoTraRighe, "ORDINAMENTO", campiFiltro) <> 1 Then Throw New Exception("er_OrdinaRigheSpostaInBasso")

            campiFiltro = New StringCollection
            campiFiltro.Add("CHIAVE=" & RigaOrdinamentoTraRighe.Chiave)
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ordven_rows", nOrdinamento, "ORDINAMENTO", campiFiltro) <> 1 Then Throw New Exception("er_OrdinaRigheSpostaInBasso")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection on Login.DBAziendaString and begins a transaction around the
    ''' transaction-taking overload, so the two-row swap is committed as a unit.
    ''' </summary>
    Public Function OrdinaRigheSpostaInBasso(ByVal ChiaveRiga As Integer)
        Dim DBdata As OdbcConnection = New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' The transaction is committed only when the inner call returned True; otherwise the
            ' rollback below undoes a half-done swap.
            Dim result As Boolean = OrdinaRigheSpostaInBasso(DBdata, DBdataTran, ChiaveRiga)
            If Not result Then Throw New Exception("er_OrdinaRigheSpostaInBasso")

            DBdataTran.Commit()
            DBdata.Close()
            Return result
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' State 0 is ConnectionState.Closed; this close covers exits through the Catch, where
            ' the connection is still open.
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Mirror of the move-up method: swaps ORDINAMENTO with the row that has the smallest
    ''' ORDINAMENTO above the current one in the same order, on the caller's transaction, and
    ''' returns False after logging on any failure.
    ''' </summary>
    Public Function OrdinaRigheSpostaInBasso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer)
        Try


            Dim Riga As RigaOrdine = RecuperaRigaOrdineVendita(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If Riga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVendita")
            Dim nOrdinamento As Integer = Riga.Ordinamento

            'recupero la riga dell'ordine con ordinamento maggiore dell'attuale
            Dim ChiaveRigaOrdineGreaterThan As Integer = 0
            ' Ascending order makes ExecuteScalar return the nearest row below; with 10, 20 and
            ' 30, moving the row at 10 picks the row at 20. For the last row nothing is found and
            ' the key stays 0.
            Dim SQLString As String = "SELECT CHIAVE FROM dt_ordven_rows WHERE CHIAVEORDINE=" & Riga.ChiaveOrdine & " AND ORDINAMENTO>" & Riga.Ordinamento & " ORDER BY ORDINAMENTO"
            Dim DbCmd As OdbcCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            Dim DBRes As Object = DbCmd.ExecuteScalar()
            If Not DBRes Is Nothing AndAlso Not DBRes Is DBNull.Value Then ChiaveRigaOrdineGreaterThan = Integer.Parse(DBRes)

            'recupera la riga che devo spostare in alto
            Dim RigaOrdinamentoTraRighe As RigaOrdine = RecuperaRigaOrdineVendita(DBdata, DBdataTran, ChiaveRigaOrdineGreaterThan, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If RigaOrdinamentoTraRighe.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVendita")
            Dim nOrdinamentoTraRighe As Integer = RigaOrdinamentoTraRighe.Ordinamento

            Dim campiFiltro As StringCollection = New StringCollection
            campiFiltro.Add("CHIAVE=" & Riga.Chiave)
            ' The two updates exchange values (10 gets 20, then 20 gets 10); if the second fails
            ' after the first succeeded, only the caller's rollback restores the previous order.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ordven_rows", nOrdinamentoTraRighe, "ORDINAMENTO", campiFiltro) <> 1 Then Throw New Exception("er_OrdinaRigheSpostaInBasso")

            campiFiltro = New StringCollection
            campiFiltro.Add("CHIAVE=" & RigaOrdinamentoTraRighe.Chiave)
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ordven_rows", nOrdinamento, "ORDINAMENTO", campiFiltro) <> 1 Then Throw New Exception("er_OrdinaRigheSpostaInBasso")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region "Funzioni Testata Docuemtnale"

    ''' <summary>
    ''' Archives the order's document using three connections on two databases: DBdata reads the
    ''' company database outside any transaction, DBdataInsert writes to it inside a transaction,
    ''' and DBArchivio writes to the archive database inside its own transaction. Returns the new
    ''' file key, or 0 after rolling back whatever transactions are still held.
    ''' </summary>
    Public Function ArchiviaDocOrdineVendita(ByVal ChiaveOrdine As String, ByVal IndirizzoFileTemporaneo As String, ByVal InsInAreaTransitoInvioMail As Boolean, ByVal InsertAllegato As Boolean, ByVal OriginalUploadedFile As String) As Integer
        Dim DBdata As OdbcConnection = New OdbcConnection
        Dim DBdataInsert As New OdbcConnection
        Dim DBdataInsertTran As OdbcTransaction = Nothing

        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataInsert.ConnectionString = Login.DBAziendaString
            DBdataInsert.Open()
            DBdataInsertTran = DBdataInsert.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            ' The argument order differs from the parameter names: the writing connection is
            ' passed as DBdata and the plain reading connection as DBdataRead.
            Dim ChiaveFile As Integer = ArchiviaDocOrdineVendita(DBdataInsert, DBdataInsertTran, DBArchivio, DBArchivioTran, DBdata, ChiaveOrdine, IndirizzoFileTemporaneo, InsInAreaTransitoInvioMail, InsertAllegato, OriginalUploadedFile)
            If ChiaveFile <= 0 Then Throw New Exception("er_ArchiviaDocOrdineVendita")

            'INSERIMENTO RIGA ALLEGATO
            'richiamata all'interno della funzione ArchiviaDocOrdineVendita (rif ¬tk 5225)

            DBdataInsertTran.Commit()
            ' Cleared after the commit so that, if the archive commit below throws, the Catch does
            ' not try to roll back the company transaction that is already committed.
            DBdataInsertTran = Nothing
            DBArchivioTran.Commit()
            DBdata.Close()
            DBdataInsert.Close()
            DBArchivio.Close()

            Return ChiaveFile
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBdataInsertTran Is Nothing Then DBdataInsertTran.Rollback()
            If Not DBArchivioTran Is Nothing Then DBArchivioTran.Rollback()
            Return 0
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
            If DBdataInsert.State <> 0 Then DBdataInsert.Close()
            If DBArchivio.State <> 0 Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Saves the temporary file as the next version of the order's archived document, then updates
    ''' the related records, all on the caller's two transactions. DBdataRead is used only for the
    ''' causale and document-type lookups. Returns the new file key, or 0 after logging if any step
    ''' fails.
    ''' </summary>
    Public Function ArchiviaDocOrdineVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByRef DBdataRead As OdbcConnection, ByVal ChiaveOrdine As String, ByVal IndirizzoFileTemporaneo As String, ByVal InsInAreaTransitoInvioMail As Boolean, ByVal InsertAllegato As Boolean, ByVal OriginalUploadedFile As String) As Integer
        Try
            Dim Funzioni As New FunzioniDocumentale(Login)
            Dim FuncInvioDoc As New FunzioniInvioDocumenti(Login)

            'recupero testata ordine di vendita
            Dim testataOrd As TestataOrdineVendita = RecuperaTestataOrdineVendita(DBdata, DBdataTran, ChiaveOrdine)
            If testataOrd.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineVendita")

            ' Looks up any document already archived for this order header under the search kind
            ' "ORDINEVENDITA"; Codice > 0 means one exists.
            Dim docProperty As FunzioniDocumentale.DocumentProperty = Funzioni.PrelevaDocumentoDaChiaveDoc(DBdata, DBdataTran, testataOrd.Chiave, "ORDINEVENDITA")
            If docProperty.Codice > 0 Then
                ' An existing document with Versione -1 has its file deleted. A document with a
                ' real version is only removed from the mail-sending and transit areas, because
                ' the new version saved below supersedes it.
                If docProperty.Versione = -1 Then
                    If Not Funzioni.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, docProperty) Then Throw New Exception("er_EliminaFile_" & docProperty.Codice)
                Else
                    'elimino il documento precedente dall'area di invio/transito
                    If Not FuncInvioDoc.EliminaListaDocumentiDaAreaDiInvioMail(DBdata, DBdataTran, docProperty.Codice, False) Then Throw New Exception("er_EliminaListaDocumentiDaAreaDiInvioMail_" & docProperty.Codice)
                    If Not FuncInvioDoc.EliminaListaDocumentiDaAreaDiTransito(DBdata, DBdataTran, docProperty.Codice, False) Then Throw New Exception("er_EliminaListaDocumentiDaAreaDiTransito_" & docProperty.Codice)
                End If
            End If

            Dim nVersione As Integer = 0
            ' Version numbering: with no previous document the version is 0; a previous Versione 2
            ' gives 3; a previous Versione -1 gives 0, the same as having no document.
            If docProperty.Codice > 0 Then nVersione = docProperty.Versione + 1

            'salvo il documento in archivio preso dalla temporanea 
            Dim NuovoNomeFile As String = ""
            Dim Estensione As String = ""
            ' allegati od originale
            If InsertAllegato AndAlso OriginalUploadedFile <> "" Then
                'in caso di allegato memorizzo l'originale
                Estensione = OriginalUploadedFile.Substring(OriginalUploadedFile.LastIndexOf(".") + 1, OriginalUploadedFile.Length - OriginalUploadedFile.LastIndexOf(".") - 1)
                ' Name pattern: "COV_" plus the order number, with "_" and the version added only
                ' from version 1 on. In the PDF branch, order 123 at version 2 becomes
                ' "COV_123_2.pdf".
                NuovoNomeFile = "COV_" & testataOrd.NumeroOrdine
                If nVersione > 0 Then NuovoNomeFile = NuovoNomeFile & "_" & nVersione
                NuovoNomeFile = NuovoNomeFile & "." & Estensione
            Else
                Estensione = "pdf"
                NuovoNomeFile = "COV_" & testataOrd.NumeroOrdine
                If nVersione > 0 Then NuovoNomeFile = NuovoNomeFile & "_" & nVersione
                NuovoNomeFile = NuovoNomeFile & ".pdf"
            End If

            Dim descrizioneDoc As String = ""
            ' Italian text is used when the language is Nothing, blank or "IT" in any case; OrElse
            ' stops before ToUpper when Lingua is Nothing. DataOrdine must be in yyyyMMdd form and
            ' is shown as dd/MM/yyyy; any other form makes ParseExact throw and the method return
            ' 0.
            If (Login.Lingua Is Nothing OrElse Login.Lingua.ToUpper = "IT" OrElse Login.Lingua.Trim = "") Then
                descrizioneDoc = "Conferma Ordine Vendita " & testataOrd.NumeroOrdine & " del " & Date.ParseExact(testataOrd.DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            Else
                descrizioneDoc = "Sales order confirmation " & testataOrd.NumeroOrdine & " date " & Date.ParseExact(testataOrd.DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            End If

            Dim FunzioniAnagrafiche As FunzioniAnagrafiche = New FunzioniAnagrafiche(Login)
            ' The document type is derived from the order's causale. The causale must exist
            ' (non-empty Codice) and must map to a non-empty type for the "ORDVEN" kind; its
            ' TipoCausale enum is passed as its numeric value in text form.
            Dim causale As FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBdataRead, testataOrd.Causale)
            If causale.Codice = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & testataOrd.Causale)
            Dim TipoDocumento As String = Funzioni.RecuperaTipoDoc_DaCausale(DBdataRead, "ORDVEN", FunzioniAnagrafiche.TipoCausale.Vendita, CStr(CInt(causale.TipoCausale)), causale.Codice)
            If TipoDocumento Is Nothing OrElse TipoDocumento = "" Then Throw New Exception("Er_RecuperaTipoDoc_DaCausale_ORDVEN_" & testataOrd.Causale)

            Dim tipoRicerca As String = "ORDINEVENDITA"

            ' The file name goes through Utility.ValidateString with file-name matching before
            ' saving. The version, extension, order date and original holder are stored with the
            ' file; a returned key of 0 or less means the save failed.
            Dim ChiaveFile As Integer = Funzioni.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Utility.ValidateString(NuovoNomeFile, MatchType.FileNameValidation), IndirizzoFileTemporaneo, testataOrd.Chiave, descrizioneDoc, TipoDocumento, testataOrd.NumeroOrdine, tipoRicerca, CStr(testataOrd.Chiave), Login.Utente, nVersione, Estensione, testataOrd.DataOrdine, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, testataOrd.IntestatarioOriginale, 0)
            If ChiaveFile <= 0 Then
                Throw New Exception("er_SalvaFile")
            End If

            'inserisco i dati di ricerca anche nel db mysql
            If Not Funzioni.SettaFiltriRicercaDocumento(DBdata, DBdataTran, ChiaveFile, testataOrd.IntestatarioOriginale, "", 0, "", testataOrd.ClienteFatturazione, testataOrd.IntestatarioOriginale, "", "", "", "", testataOrd.Causale, "", "", 0, "", 0, Nothing) Then
                Throw New Exception("er_SettaFiltriRicercaDocumento")
            End If

            'se è presente un altra versione di documento setto il precedente come obsoleto
            If nVersione > 0 Then
                If Not Funzioni.SettaObsoletoXNewVersione(DBdata, DBdataTran, "ORDINEVENDITA", testataOrd.Chiave, ChiaveFile) Then Throw New Exception("er_SettaObsoletoXNewVersione_" & ChiaveFile)
            End If

            'setto il flag se è stato stampato l'ordine
            If nVersione > -1 Then
                If Not SettaFlagStampatoTestataOrdineVendita(DBdata, DBdataTran, ChiaveOrdine, True) Then Throw New Exception("er_SettaFlagStampatoTestataOrdineVendita")
            End If

            ' These are alternatives, not steps: either the new file is queued in the transit
            ' area, or its send state is recalculated and written.
            If InsInAreaTransitoInvioMail Then
                'se richiesto inserisco nell'area di invio mail senza spostare il documento
                If Not FuncInvioDoc.InserisciInDocumentiInAreaDiTransito(DBdata, DBdataTran, ChiaveFile) Then Throw New Exception("er_InserisciInDocumentiInAreaDiTransito")
            Else

                If nVersione > -1 Then
                    ' ricalcolo lo stato di invio 
                    Dim statoInvio As FunzioniDocumentale.StatoInvioDocumento = Funzioni.CalcolaStatoInvioDocumento(DBdata, DBdataTran, ChiaveFile)
                    'scrittura stato invio
                    If Not Funzioni.SettaStatoInvioDocumento(DBdata, DBdataTran, ChiaveFile, statoInvio) Then Throw New Exception("er_SettaStatoInvioDocumento")
                End If

            End If

            ' An attachment row is written only when requested; it links the header and file keys
            ' and reuses the document description.
            If InsertAllegato Then
                If InserisciRigaAllegato(DBdata, DBdataTran, testataOrd.Chiave, ChiaveFile, descrizioneDoc, "ORDINEVENDITA") <= 0 Then Throw New Exception("er_InserisciRigaAllegato")
            End If

            'se gestito multindirizzo inserisco gli indirizzi di destinazione merce delle righe
            If ControllaPresenzaIndirizzo(DBdata, DBdataTran, testataOrd.Chiave) Then
                'aggiorno gli indirizzi
                If Not ModificaIndirizziOrdineVendita(DBdata, DBdataTran, testataOrd.Chiave) Then Throw New Exception("er_ModificaIndirizziFatturaVendita_" & testataOrd.Chiave)
            Else
                'in caso di compagnia non multindirizzo dei documenti salvo il documento con gli inidirizzi del web
                If Not InserisciIndirizziOrdiniVendita(DBdata, DBdataTran, testataOrd.Chiave) Then Throw New Exception("er_InserisciIndirizzi_" & testataOrd.Chiave)
            End If

            Return ChiaveFile

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Sets or clears the STAMPATO flag of one order header in its own transaction, committing only
    ''' on success.
    ''' </summary>
    Public Function SettaFlagStampatoTestataOrdineVendita(ByVal ChiaveOrdine As Integer, ByVal NewStato As Boolean) As Boolean

        Dim DBdata As OdbcConnection = New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not SettaFlagStampatoTestataOrdineVendita(DBdata, DBdataTran, ChiaveOrdine, NewStato) Then Throw New Exception("er_SettaFlagStampatoTestataOrdineVendita")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function SettaFlagStampatoTestataOrdineVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal NewStato As Boolean) As Boolean
        Try
            Dim campiFiltro As StringCollection = New StringCollection
            campiFiltro.Add("CHIAVE=" & ChiaveOrdine)
            ' The flag is written as the text "true" or "false": Boolean.ToString gives "True" or
            ' "False", which is then lowercased. Exactly one updated header is expected.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ordven_head", NewStato.ToString.ToLower, "STAMPATO", campiFiltro) <> 1 Then Throw New Exception("er_SetFlag")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Own-transaction wrapper for the approval update, so the approval flag and the stock
    ''' recalculation commit or roll back together.
    ''' </summary>
    Public Function SettaFlagApprovaTestataOrdineVendita(ByVal ChiaveOrdine As Integer, ByVal Approvazione As Approvazione) As Boolean
        Dim Dbdata As OdbcConnection = New OdbcConnection
        Dim DbDataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DbDataTran = DBdata.BeginTransaction
            If Not SettaFlagApprovaTestataOrdineVendita(DBdata, DbDataTran, ChiaveOrdine, Approvazione) Then Throw New Exception("er_SettaFlagApprovaTestataOrdineVendita")
            DbDataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DbDataTran Is Nothing Then DbDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Dbdata.State <> ConnectionState.Closed Then Dbdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Stores the integer value of Approvazione in APPROVATO, recalculates stock commitments for
    ''' the product and warehouse of each of the order's rows, and then records the approval user
    ''' data, all on the caller's transaction.
    ''' </summary>
    Public Function SettaFlagApprovaTestataOrdineVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal Approvazione As Approvazione) As Boolean
		Try
			Dim FunzioniMagazzino as New FunzioniMagazzino(Login)
			Dim campiFiltro As StringCollection = New StringCollection
			campiFiltro.Add("CHIAVE=" & ChiaveOrdine)
			' Written before the recalculation so that later reads on the same transaction see the
			' new approval state.
			If Utility.SetFlag(DBdata, DBdataTran, "dt_ordven_head", CInt(Approvazione), "APPROVATO", campiFiltro) <> 1 Then Throw New Exception("er_SetFlag")

            ' A null or empty row list skips the loop. A product and warehouse pair that appears
            ' on several rows is recalculated once per row, and both codes are trimmed first.
            Dim ArrayRighe AS System.Collections.ArrayList = RecuperaRigheOrdineVendita(DBData, DBDataTran, ChiaveOrdine, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "1", "", "", "", 0, 0)
            If Not ArrayRighe Is Nothing AndAlso ArrayRighe.Count > 0 Then
                Dim Riga AS RigaOrdine
                For Each RigaDati As Object In ArrayRighe
                    Riga = CType(RigaDati, RigaOrdine)
                    If not FunzioniMagazzino.RicalcolaProgrGiacenze_ImpegniMaga_OrdVen(DBdata, DBdataTran, Trim(Riga.Prodotto), Trim(Riga.Magazzino)) Then Throw New Exception ( "er_RicalcolaProgrGiacenze_ImpegniMaga_OrdVen_Prod_"& Trim(Riga.Prodotto) &"_Maga_"& Trim(Riga.Magazzino) )
                Next
            End If
			' Runs after the stock loop; if it fails the method returns False, and the caller's
			' rollback undoes the flag and the recalculations.
			if Not ImpostaDatiUtenteApprovazione(DBdata, DBdataTran, ChiaveOrdine) Then Throw New Exception("er_ImpostaDatiUtenteApprovazione_" & ChiaveOrdine )
			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

#End Region

#Region "Funzioni Private"

    ''' <summary>
    ''' Builds an IndizzoOrdineVendita from the record at the enumerator's current position, so the
    ''' caller must already have moved onto a record with MoveNext. It reads three address groups,
    ''' each from the columns with the _INT, _CLIEFATT or _CLIESPED suffix.
    ''' </summary>
    Private Function RiempiStrutturaIndirizzoOrdineVendita(ByVal RigheDati As System.Collections.IEnumerator) As IndizzoOrdineVendita
        Try
            Dim IndirizziOrdine As IndizzoOrdineVendita = New IndizzoOrdineVendita()
            IndirizziOrdine.ChiaveOrdine = CInt(RigheDati.Current("CHIAVEORDINE"))
            IndirizziOrdine.NumeroOrdine = CStr(RigheDati.Current("NUMEROORDINE"))
            IndirizziOrdine.DataOrdine = CInt(RigheDati.Current("DATAORDINE"))
            IndirizziOrdine.CodIntestatario = CStr(RigheDati.Current("CODICEINTESTATARIO"))
            IndirizziOrdine.RagioneIntestatario = CStr(RigheDati.Current("RAGIONEINTESTATARIO"))
            IndirizziOrdine.KInd_Int = CInt(RigheDati.Current("KINDI_INT"))
            IndirizziOrdine.Desc_Int = CStr(RigheDati.Current("DESCRIZIONE_INT"))
            IndirizziOrdine.Indi_Int = CStr(RigheDati.Current("INDIRIZZO_INT"))
            IndirizziOrdine.Civ_Int = CStr(RigheDati.Current("CIVICO_INT"))
            IndirizziOrdine.Loc_Int = CStr(RigheDati.Current("LOCALITA_INT"))
            IndirizziOrdine.Prov_Int = CStr(RigheDati.Current("PROVINCIA_INT"))
            IndirizziOrdine.Cap_Int = CStr(RigheDati.Current("CAP_INT"))
            IndirizziOrdine.Naz_Int = CInt(RigheDati.Current("NAZIONE_INT"))
            IndirizziOrdine.KInd_Fatt = CInt(RigheDati.Current("KINDI_CLIEFATT"))
            IndirizziOrdine.Desc_Fatt = CStr(RigheDati.Current("DESCRIZIONE_CLIEFATT"))
            IndirizziOrdine.Indi_Fatt = CStr(RigheDati.Current("INDIRIZZO_CLIEFATT"))
            IndirizziOrdine.Civ_Fatt = CStr(RigheDati.Current("CIVICO_CLIEFATT"))
            IndirizziOrdine.Loc_Fatt = CStr(RigheDati.Current("LOCALITA_CLIEFATT"))
            IndirizziOrdine.Prov_Fatt = CStr(RigheDati.Current("PROVINCIA_CLIEFATT"))
            IndirizziOrdine.Cap_Fatt = CStr(RigheDati.Current("CAP_CLIEFATT"))
            IndirizziOrdine.Naz_Fatt = CInt(RigheDati.Current("NAZIONE_CLIEFATT"))
            IndirizziOrdine.KInd_Sped = CInt(RigheDati.Current("KINDI_CLIESPED"))
            IndirizziOrdine.Desc_Sped = CStr(RigheDati.Current("DESCRIZIONE_CLIESPED"))
            IndirizziOrdine.Indi_Sped = CStr(RigheDati.Current("INDIRIZZO_CLIESPED"))
            IndirizziOrdine.Civ_Sped = CStr(RigheDati.Current("CIVICO_CLIESPED"))
            IndirizziOrdine.Loc_Sped = CStr(RigheDati.Current("LOCALITA_CLIESPED"))
            IndirizziOrdine.Prov_Sped = CStr(RigheDati.Current("PROVINCIA_CLIESPED"))
            IndirizziOrdine.Cap_Sped = CStr(RigheDati.Current("CAP_CLIESPED"))
            IndirizziOrdine.Naz_Sped = CInt(RigheDati.Current("NAZIONE_CLIESPED"))
            Return IndirizziOrdine
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
