' Manages sales offers on the company database through ODBC: editing and deleting header notes,
' reordering offer rows, archiving the offer document, setting the printed flag and recomputing
' the outcome. Most operations come in pairs. The public overload that takes only keys opens a
' connection on Login.DBAziendaString, starts a transaction, calls the overload that takes a
' connection and transaction, and commits only if that call succeeds. Inner overloads catch their
' own errors, log them and return False or 0 instead of throwing. The outer layers therefore turn
' that return value into an exception, so the transaction is rolled back and the connection closed
' in Finally.
Imports TelnoVan.TelnoVan
Imports PWDataDictionary.dizionario
Imports System.Net.Mail
Imports System.Drawing.Text

Partial Public Class FunzioniOfferteVendita

#Region "Note Testata"
    ''' <summary>
    ''' Updates a header note's text and its position, offer flag, topic and due date inside the
    ''' caller's transaction, then optionally refreshes the offer header. The existing note is
    ''' loaded first for two reasons: a Chiave of 0 or less means the note does not exist and the
    ''' edit is aborted, and its CampiCodice supply the CHIAVEOFFERTA of the header to refresh.
    ''' </summary>
    Private Function ModificaNotaTestataOffertaVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveNota As Integer, Nota As String, Posizione As String, RiportaNotaSuOfferta As Boolean, ArgomentoNota As String, DataScadenza As Integer, IfAggiornaTestataOffertaVendita As Boolean)
        Try
            Dim oFunzioniCommenti As New FunzioniCommenti(Login)

            Dim vecchianota As FunzioniCommenti.Nota = RecuperaNotaTestataOffertaVendita(DBdata, DBdataTran, ChiaveNota, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If (vecchianota.Chiave <= 0) Then Throw New Exception("er_RecuperaNotaTestataOffertaVendita")

            Dim campoformat As New Collections.Specialized.StringCollection
            ' Single quotes are doubled so that text values stay valid SQL string literals when
            ' concatenated into the update.
            campoformat.Add("POSIZIONE='" & Replace(Posizione, "'", "''") & "'")
            ' The Boolean is stored as the lowercase text 'true' or 'false', not as a bit or
            ' number.
            campoformat.Add("OFFERTA='" & RiportaNotaSuOfferta.ToString.ToLower & "'")
            campoformat.Add("ARGOMENTONOTA='" & Replace(ArgomentoNota, "'", "''") & "'")
            ' DATASCADENZA is written unquoted, as a plain integer.
            campoformat.Add("DATASCADENZA=" & DataScadenza)
            'Aggiorno la nota testata
            If Not oFunzioniCommenti.ModificaCommento(DBdata, DBdataTran, "dt_offven_head_note", ChiaveNota, Nota, campoformat, False, True) Then Throw New Exception("er_ModificaCommento")
            ' The header refresh runs only when the caller asks for it. If it fails, an exception
            ' is raised, so the method returns False and the caller's transaction can be rolled
            ' back.
            If IfAggiornaTestataOffertaVendita Then If Not AggiornaTestataOffertaVendita(DBdata, DBdataTran, vecchianota.CampiCodice("CHIAVEOFFERTA")) Then Throw New Exception("er_AggiornaTestataOffertaVendita")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point for deleting a header note by key. It owns its own connection and
    ''' transaction, so the deletion and the optional header refresh are committed or rolled back
    ''' together.
    ''' </summary>
    Public Function EliminaNotaTestataOffertaVendita(ChiaveNota As Integer, IfAggiornaTestataOffertaVendita As Boolean) As Boolean
        Dim dbdata As New Odbc.OdbcConnection
        Dim dbdataTran As Odbc.OdbcTransaction = Nothing
        Try
            dbdata.ConnectionString = Login.DBAziendaString
            dbdata.Open()
            dbdataTran = dbdata.BeginTransaction

            ' A False result is turned into an exception so that the Catch block rolls back
            ' everything done inside the transaction.
            If Not EliminaNotaTestataOffertaVendita(dbdata, dbdataTran, ChiaveNota, IfAggiornaTestataOffertaVendita) Then Throw New Exception("er_EliminaNotaTestataOffertaVendita")

            dbdataTran.Commit()
            dbdata.Close()
            Return True
        Catch ex As Exception
            ' The transaction is Nothing if opening the connection or beginning the transaction
            ' failed, so there is nothing to roll back in that case.
            If Not dbdataTran Is Nothing Then dbdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If dbdata.State <> ConnectionState.Closed Then dbdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Resolves a note key into the full note within the caller's transaction, then hands it to the
    ''' overload that deletes by note object. Loading the note first both checks that it exists and
    ''' captures its CHIAVEOFFERTA before the row disappears.
    ''' </summary>
    Private Function EliminaNotaTestataOffertaVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveNota As Integer, IfAggiornaTestataOffertaVendita As Boolean)
        Try
            Dim oFunzioniCommenti As New FunzioniCommenti(Login)

            Dim vecchianota As FunzioniCommenti.Nota = RecuperaNotaTestataOffertaVendita(DBdata, DBdataTran, ChiaveNota, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If (vecchianota.Chiave <= 0) Then Throw New Exception("er_RecuperaNotaTestataOffertaVendita")

            ' Overload resolution picks the FunzioniCommenti.Nota version here, not this method
            ' again, because the third argument is a Nota.
            If Not EliminaNotaTestataOffertaVendita(DBdata, DBdataTran, vecchianota, IfAggiornaTestataOffertaVendita) Then Throw New Exception("er_EliminaNotaTestataOffertaVendita")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the note row by its CHIAVE, then optionally refreshes the header of the offer it
    ''' belonged to. The offer key comes from the note passed in, so the caller must load the note
    ''' before deleting it.
    ''' </summary>
    Private Function EliminaNotaTestataOffertaVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, NotaOrigine As FunzioniCommenti.Nota, IfAggiornaTestataOffertaVendita As Boolean)
        Try
            Dim oFunzioniCommenti As New FunzioniCommenti(Login)
            Dim campowhere As New Collections.Specialized.StringCollection
            ' The key is quoted here, unlike the numeric keys in the row-ordering filters.
            campowhere.Add("CHIAVE='" & NotaOrigine.Chiave & "'")
            If Not oFunzioniCommenti.EliminaCommento(DBdata, DBdataTran, "dt_offven_head_note", campowhere) Then Throw New Exception("er_eliminanota")
            If IfAggiornaTestataOffertaVendita Then If Not AggiornaTestataOffertaVendita(DBdata, DBdataTran, NotaOrigine.CampiCodice("CHIAVEOFFERTA")) Then Throw New Exception("er_AggiornaTestataOffertaVendita")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Operazioni Di Elaborazione"

    ''' <summary>
    ''' Moves an offer row one place up in its own transaction. It fails, and rolls back, when the
    ''' inner swap reports False.
    ''' </summary>
    Public Function OrdinaRigheSpostaInAlto(ChiaveRiga As Integer)
        Dim dbdata As New Odbc.OdbcConnection
        Dim dbdataTran As Odbc.OdbcTransaction = Nothing
        Try
            dbdata.ConnectionString = Login.DBAziendaString
            dbdata.Open()
            dbdataTran = dbdata.BeginTransaction
            Dim Result As Boolean = OrdinaRigheSpostaInAlto(dbdata, dbdataTran, ChiaveRiga)
            If Not Result Then Throw New Exception("er_OrdinaRigheSpostaInAlto")
            dbdataTran.Commit()
            dbdata.Close()
            Return Result
        Catch ex As Exception
            If Not dbdataTran Is Nothing Then dbdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If dbdata.State <> ConnectionState.Closed Then dbdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Swaps the ORDINAMENTO values of the given row and of the row just above it in the same
    ''' offer. Example: rows with ordering 10, 20 and 30 in one offer. Moving the 30 row finds the
    ''' 20 row; the moved row gets 20 and the other row gets 30.
    ''' </summary>
    Public Function OrdinaRigheSpostaInAlto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveRiga As Integer)
        Try

            Dim riga As FunzioniOfferteVendita.RigaOfferta = RecuperaRigaOffertaVendita(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If riga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOffertaVendita")
            ' The original ordering is kept here because the second update needs it after the
            ' first update has already changed this row.
            Dim ordinamento As Integer = riga.Ordinamento

            'Cerco l'ordinamento in alto di un punto
            Dim ordinamentoinalto As Integer = 0
            ' Sorting descending among rows with smaller ORDINAMENTO makes the first row the
            ' nearest one above. ExecuteScalar returns only the CHIAVE of that first row.
            Dim sQuery As String = "SELECT CHIAVE FROM dt_offven_rows WHERE CHIAVEOFFERTA=" & riga.ChiaveOfferta & " AND ORDINAMENTO<" & riga.Ordinamento & " ORDER BY ORDINAMENTO DESC "
            Dim cmd As New Odbc.OdbcCommand(sQuery, DBdata, DBdataTran)
            Dim rec = cmd.ExecuteScalar
            ' When no row lies above, the key stays 0. The Chiave check after the next lookup is
            ' then what stops the swap.
            If Not rec Is Nothing AndAlso rec IsNot DBNull.Value Then
                ordinamentoinalto = Integer.Parse(rec)
            End If
            ' Despite its name, ordinamentoinalto holds a row key, not an ordering value, and it
            ' is used as such here.
            Dim rigaiincima As FunzioniOfferteVendita.RigaOfferta = RecuperaRigaOffertaVendita(DBdata, DBdataTran, ordinamentoinalto, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If rigaiincima.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOffertaVendita")
            Dim ordinamento1Punto As Integer = rigaiincima.Ordinamento

            'Entrambi hanno ordinamento lo scambio dei due!
            Dim campowhere As New Collections.Specialized.StringCollection
            campowhere.Add("CHIAVE=" & riga.Chiave)
            ' Each update must affect exactly one row. Any other count aborts the method, and the
            ' caller's transaction then undoes a half-done swap.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_offven_rows", ordinamento1Punto, "ORDINAMENTO", campowhere) <> 1 Then Throw New Exception("er_OrdinaRigheSpostaInBasso")

            campowhere = New Collections.Specialized.StringCollection
            campowhere.Add("CHIAVE=" & rigaiincima.Chiave)
            ' The neighbour receives the moved row's old ordering, completing the exchange.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_offven_rows", ordinamento, "ORDINAMENTO", campowhere) <> 1 Then Throw New Exception("er_OrdinaRigheSpostaInBasso")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves an offer row one place down in its own transaction, with the same commit and rollback
    ''' handling as the upward move.
    ''' </summary>
    Public Function OrdinaRigheSpostaInBasso(ChiaveRiga As Integer)
        Dim dbdata As New Odbc.OdbcConnection
        Dim dbdataTran As Odbc.OdbcTransaction = Nothing
        Try
            dbdata.ConnectionString = Login.DBAziendaString
            dbdata.Open()
            dbdataTran = dbdata.BeginTransaction
            Dim Result As Boolean = OrdinaRigheSpostaInBasso(dbdata, dbdataTran, ChiaveRiga)
            If Not Result Then Throw New Exception("er_OrdinaRigheSpostaInBasso")
            dbdataTran.Commit()
            dbdata.Close()
            Return Result
        Catch ex As Exception
            If Not dbdataTran Is Nothing Then dbdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If dbdata.State <> ConnectionState.Closed Then dbdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Mirror of the upward move: swaps ORDINAMENTO with the nearest row that has a larger ordering
    ''' in the same offer. Example: with 10, 20 and 30, moving the 10 row down gives it 20 and gives
    ''' the former 20 row 10.
    ''' </summary>
    Public Function OrdinaRigheSpostaInBasso(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveRiga As Integer)
        Try
            Dim riga As FunzioniOfferteVendita.RigaOfferta = RecuperaRigaOffertaVendita(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If riga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOffertaVendita")
            Dim ordinamento As Integer = riga.Ordinamento

            'Cerco l'ordinamento in basso di un punto
            Dim ordinamentoinbasso As Integer = 0
            ' Ascending order with the greater-than filter makes the first returned row the
            ' immediate successor. If nothing is returned, the last row cannot move down, and the
            ' zero key leads to the Chiave check below.
            Dim sQuery As String = "SELECT CHIAVE FROM dt_offven_rows WHERE CHIAVEOFFERTA=" & riga.ChiaveOfferta & " AND ORDINAMENTO>" & riga.Ordinamento & " ORDER BY ORDINAMENTO"
            Dim cmd As New Odbc.OdbcCommand(sQuery, DBdata, DBdataTran)
            Dim rec = cmd.ExecuteScalar
            If Not rec Is Nothing AndAlso rec IsNot DBNull.Value Then
                ordinamentoinbasso = Integer.Parse(rec)
            End If
            ' ordinamentoinbasso holds the successor's CHIAVE, which is why it is passed as a row
            ' key.
            Dim rigaintasca As FunzioniOfferteVendita.RigaOfferta = RecuperaRigaOffertaVendita(DBdata, DBdataTran, ordinamentoinbasso, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If rigaintasca.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOffertaVendita")
            Dim ordinamento1Punto As Integer = rigaintasca.Ordinamento

            'Entrambi hanno ordinamento lo scambio dei due!
            Dim campowhere As New Collections.Specialized.StringCollection
            campowhere.Add("CHIAVE=" & riga.Chiave)
            ' Both SetFlag calls must touch exactly one row for the swap to count as done.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_offven_rows", ordinamento1Punto, "ORDINAMENTO", campowhere) <> 1 Then Throw New Exception("er_OrdinaRigheSpostaInBasso")

            campowhere = New Collections.Specialized.StringCollection
            campowhere.Add("CHIAVE=" & rigaintasca.Chiave)
            If Utility.SetFlag(DBdata, DBdataTran, "dt_offven_rows", ordinamento, "ORDINAMENTO", campowhere) <> 1 Then Throw New Exception("er_OrdinaRigheSpostaInBasso")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets an explicit ordering value on one row inside its own transaction and returns the inner
    ''' result.
    ''' </summary>
    Public Function OrdinaRighe_ModificaOrdinamento(ChiaveRiga As Integer, Ordinamento As Integer) As Boolean
        Dim dbdata As New Odbc.OdbcConnection
        Dim dbdataTran As Odbc.OdbcTransaction = Nothing
        Try
            dbdata.ConnectionString = Login.DBAziendaString
            dbdata.Open()
            dbdataTran = dbdata.BeginTransaction
            Dim Result As Boolean = OrdinaRighe_ModificaOrdinamento(dbdata, dbdataTran, ChiaveRiga, Ordinamento)
            dbdataTran.Commit()
            dbdata.Close()
            Return Result
        Catch ex As Exception
            If Not dbdataTran Is Nothing Then dbdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If dbdata.State <> ConnectionState.Closed Then dbdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes the given value straight into ORDINAMENTO for the row with this CHIAVE, without
    ''' checking whether another row of the same offer already uses that value.
    ''' </summary>
    Public Function OrdinaRighe_ModificaOrdinamento(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveRiga As Integer, Ordinamento As Integer) As Boolean
        Try
            Dim campowhere As New Collections.Specialized.StringCollection
            campowhere.Add("CHIAVE=" & ChiaveRiga)
            ' An update that does not affect exactly one row, such as an unknown key, makes the
            ' method log and return False.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_offven_rows", Ordinamento, "ORDINAMENTO", campowhere) <> 1 Then Throw New Exception("er_OrdinaRigheSpostaInBasso")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Archivia Doc Offerta Vendita"
    ''' <summary>
    ''' Archives the offer document across two databases: the company database and the archive
    ''' database (Login.DBArchivioString), each with its own transaction. It returns the new
    ''' document key, or 0 on any failure.
    ''' </summary>
    Public Function ArchiviaDocOffertaVendita(ChiaveOfferta As String, IndirizzoFileTemporaneo As String, InsInAreaTransitoInvioMail As Boolean, InsertAllegato As Boolean, OriginalUploadedFile As String) As Integer
        Dim dbdata As New Odbc.OdbcConnection
        Dim dbdataTran As Odbc.OdbcTransaction = Nothing
        Dim dbdata1 As New Odbc.OdbcConnection
        Dim dbdataTran1 As Odbc.OdbcTransaction = Nothing
        Try
            dbdata.ConnectionString = Login.DBAziendaString
            dbdata.Open()
            dbdataTran = dbdata.BeginTransaction

            ' The archive connection is needed because saving or deleting the stored file also
            ' writes to the archive database.
            dbdata1.ConnectionString = Login.DBArchivioString
            dbdata1.Open()
            dbdataTran1 = dbdata1.BeginTransaction

            Dim chiavedoc As Integer = ArchiviaDocOffertaVendita(dbdata, dbdataTran, dbdata1, dbdataTran1, ChiaveOfferta, IndirizzoFileTemporaneo, InsInAreaTransitoInvioMail, InsertAllegato, OriginalUploadedFile)
            If chiavedoc <= 0 Then Throw New Exception("er_ArchiviaDocOffertaVendita_" & ChiaveOfferta)

            dbdataTran.Commit()
            ' Clearing the first transaction after its commit keeps the Catch block from rolling
            ' back work already committed if the archive commit then fails.
            dbdataTran = Nothing
            dbdataTran1.Commit()
            dbdata.Close()
            dbdata1.Close()

            Return chiavedoc
        Catch ex As Exception
            ' Both transactions are rolled back when the inner call returns 0 or any step throws.
            ' A transaction that was never started is Nothing and is skipped.
            If Not dbdataTran Is Nothing Then dbdataTran.Rollback()
            If Not dbdataTran1 Is Nothing Then dbdataTran1.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            If dbdata.State <> ConnectionState.Closed Then dbdata.Close()
            If dbdata1.State <> ConnectionState.Closed Then dbdata1.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds and stores a new version of the offer document inside both callers' transactions. The
    ''' steps are: read the offer; handle the previously stored document; derive the version, file
    ''' name, extension, document number and description; resolve the document type from the sale
    ''' reason; save the file; set search filters; mark older versions obsolete; mark the offer
    ''' printed; place the document in the transit area or set its send state; and optionally record
    ''' an attachment row.
    ''' </summary>
    Public Function ArchiviaDocOffertaVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ChiaveOfferta As String, IndirizzoFileTemporaneo As String, InsInAreaTransitoInvioMail As Boolean, InsertAllegato As Boolean, OriginalUploadedFile As String) As Integer
        Try

            Dim oFunzioniDocumentale As New FunzioniDocumentale(Login)
            Dim oFunzioniInvioDocumenti As New FunzioniInvioDocumenti(Login)

            'Leggo l'offerta vendita
            Dim offerta As FunzioniOfferteVendita.TestataOffertaVendita = RecuperaTestataOffertaVendita(DBdata, DBdataTran, ChiaveOfferta)
            If offerta.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOffertaVendita")

            'Prelevo dalla procedura il documento attualmente contenuto nel file system, calcolando cosi anche il numero di versione associata al nuovo documento
            Dim docprec As FunzioniDocumentale.DocumentProperty = oFunzioniDocumentale.PrelevaDocumentoDaChiaveDoc(DBdata, DBdataTran, offerta.Chiave, "OFFERTAVENDITA")
            ' A Codice above 0 means the offer already has a stored document of type
            ' OFFERTAVENDITA.
            If docprec.Codice > 0 Then
                ' Version -1 marks a document still waiting to be printed. It is removed entirely,
                ' files included, so the new document replaces it instead of becoming a new
                ' version.
                If docprec.Versione = -1 Then
                    'Se il vecchio documento è ad aspettare ad essere stampato allora lo cancello interamente
                    If Not oFunzioniDocumentale.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, docprec) Then Throw New Exception("er_EliminaFile_" & docprec.Codice)
                Else
                    'Se il vecchio documento è già stato archiviato allora rendo solo obsolete le versioni presenti in area di invio e transito
                    If Not oFunzioniInvioDocumenti.EliminaListaDocumentiDaAreaDiInvioMail(DBdata, DBdataTran, docprec.Codice, False) Then Throw New Exception("er_EliminaListaDocumentiDaAreaDiInvioMail_" & docprec.Codice)
                    ' For an already archived document, the False argument is passed to both area
                    ' clean-ups, and the document itself stays in place.
                    If Not oFunzioniInvioDocumenti.EliminaListaDocumentiDaAreaDiTransito(DBdata, DBdataTran, docprec.Codice, False) Then Throw New Exception("er_EliminaListaDocumentiDaAreaDiTransito_" & docprec.Codice)
                End If
            End If
            ' Version numbering: no previous document gives 0; a pending one (-1) that was just
            ' deleted also gives 0; an archived version 2 gives 3.
            Dim versione As Integer = 0
            'Se il vecchio documento è archiviato (else maggiore di 1) allora allzo di un numero la versione del nuovo documento
            If docprec.Codice > 0 Then versione = docprec.Versione + 1
            'Calcolo il percorso che avrà il nuovo documento in procedura
            Dim nomefiletosave As String = ""
            Dim estensionefile As String = ""
            ' Example: offer 57, revision 2, version 3 gives the base name OFF_57_2_3. At version
            ' 0, no version suffix is added.
            nomefiletosave = "OFF_" & offerta.NumeroOfferta & "_" & offerta.RevisioneOfferta
            'Se non è la prima archiviazione allora aggiungo al nome del file la versione del documento
            If versione > 0 Then nomefiletosave = nomefiletosave & "_" & versione
            'Carico il documento in procedura e in area di invio mail (eliminando eventuali versioni precedenti non archiviate)
            If InsertAllegato AndAlso OriginalUploadedFile <> "" Then
                ' The extension is everything after the last dot of the uploaded name. For
                ' example, scan.final.docx gives docx. A name with no dot gives the whole name,
                ' because LastIndexOf returns -1.
                estensionefile = OriginalUploadedFile.Substring(OriginalUploadedFile.LastIndexOf(".") + 1, OriginalUploadedFile.Length - OriginalUploadedFile.LastIndexOf(".") - 1)
                nomefiletosave = nomefiletosave & "." & estensionefile
            Else
                estensionefile = "pdf"
                nomefiletosave = nomefiletosave & ".pdf"
            End If

            'Calcolo il numero documento
            Dim numerodoc As String = offerta.NumeroOfferta
            ' The revision is shown only when it is non-blank and parses to more than 0. For
            ' example, offer 57 with revision 0 stays 57, and with revision 2 becomes 57 / 2. A
            ' non-numeric revision makes Integer.Parse throw, and the method returns 0.
            If If(CStr(offerta.RevisioneOfferta), "").Trim <> "" AndAlso Integer.Parse(offerta.RevisioneOfferta) > 0 Then
                numerodoc = offerta.NumeroOfferta & " / " & offerta.RevisioneOfferta
            End If


            Dim descrizionedocumento As String = ""
            ' Any language other than IT gets the English label. In both branches, DataOfferta
            ' must be in yyyyMMdd form, or ParseExact throws, and it is shown as dd/MM/yyyy.
            If Login.Lingua.ToUpper = "IT" Then
                descrizionedocumento = descrizionedocumento & "Offerta Vendita " & numerodoc & " del " & Date.ParseExact(offerta.DataOfferta, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            Else
                descrizionedocumento = descrizionedocumento & "Sales offer " & numerodoc & " del " & Date.ParseExact(offerta.DataOfferta, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            End If

            'Recupero il tipo causale dalla tabella del dizionario dei documenti 
            Dim oFAnagrafiche As New FunzioniAnagrafiche(Login)
            ' An empty Codice means the offer's sale reason was not found, so archiving stops.
            Dim causaleordine As FunzioniAnagrafiche.CausaleVendita = oFAnagrafiche.RecuperaCausaleVendita(DBdata, DBdataTran, offerta.Causale)
            If causaleordine.Codice = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & offerta.Causale)

            ' The document type is looked up from the OFFVEN document dictionary using the sale
            ' reason's type and code. An empty result aborts the archive, since the file cannot be
            ' classified.
            Dim tipodoc As String = oFunzioniDocumentale.RecuperaTipoDoc_DaCausale(DBdata, DBdataTran, "OFFVEN", FunzioniAnagrafiche.TipoCausale.Vendita, causaleordine.TipoCausale, causaleordine.Codice)
            If tipodoc Is Nothing OrElse tipodoc = "" Then
                Throw New Exception("Er_RecuperaTipoDoc_DaCausale_OFFVEN_" & offerta.Causale)
            End If
            Dim sReferenceDocType As String = "OFFERTAVENDITA"
            ' The file name is passed through ValidateString with the NomeFile match type before
            ' saving. The offer key is used both as the owner and as the reference key of type
            ' OFFERTAVENDITA, which is how the lookup at the start finds this document next time.
            Dim chiavedoc As Integer = oFunzioniDocumentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Utility.ValidateString(nomefiletosave, TelnoVan.TelnoVan.MatchType.NomeFile), IndirizzoFileTemporaneo, offerta.Chiave, _
                                                                      descrizionedocumento, tipodoc, numerodoc, sReferenceDocType, offerta.Chiave, Login.Utente, versione, estensionefile, offerta.DataOfferta, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, offerta.IntestatarioOriginale, 0)
            ' From here on, chiavedoc identifies the new document for filters, obsolescence, area
            ' placement and the attachment row.
            If chiavedoc <= 0 Then Throw New Exception("er_SalvaFile")

            'Setto i filtri di ricerca del documento
            If Not oFunzioniDocumentale.SettaFiltriRicercaDocumento(DBdata, DBdataTran, chiavedoc, offerta.IntestatarioOriginale, "", 0, "", offerta.ClienteFatturazione, offerta.IntestatarioOriginale, "", "", "", "", offerta.Causale, "", "", 0, "", 0, Nothing) Then Throw New Exception("er_SettaFiltriRicercaDocumento")

            'Setto come obsolete le versioni precedenti (se ci sono)
            If versione > 0 Then If Not oFunzioniDocumentale.SettaObsoletoXNewVersione(DBdata, DBdataTran, "OFFERTAVENDITA", offerta.Chiave, chiavedoc) Then Throw New Exception("er_SettaObsoletoXNewVersione_" & chiavedoc)
            'Piccolo aggiornamento per indicare che è uscita dal Pending
            If versione > -1 Then If Not SettaFlagStampatoTestataOffertaVendita(DBdata, DBdataTran, ChiaveOfferta, True) Then Throw New Exception("er_SettaFlagStampatoTestataOffertaVendita")

            'Inserisco il documento nell'area di transito o nell'area di invio di posta (automaticamente si toglie dal Pending)
            If InsInAreaTransitoInvioMail Then
                ' When the caller asks for it, the document goes to the transit area, which, per
                ' the existing note, also takes it out of the pending state.
                If Not oFunzioniInvioDocumenti.InserisciInDocumentiInAreaDiTransito(DBdata, DBdataTran, chiavedoc) Then Throw New Exception("er_InserisciInDocumentiInAreaDiTransito")
            ElseIf versione > -1 Then
                ' Otherwise the send state is computed from the saved document and stored
                ' explicitly.
                Dim nStato As FunzioniDocumentale.StatoInvioDocumento = oFunzioniDocumentale.CalcolaStatoInvioDocumento(DBdata, DBdataTran, chiavedoc)
                If Not oFunzioniDocumentale.SettaStatoInvioDocumento(DBdata, DBdataTran, chiavedoc, nStato) Then Throw New Exception("er_SettaStatoInvioDocumento")
            End If

            'Inserisco il record nella emg_attachmens_rows
            If InsertAllegato Then If Not InserisciRigaAllegato(DBdata, DBdataTran, offerta.Chiave, chiavedoc, descrizionedocumento, "OFFERTAVENDITA") > 0 Then Throw New Exception("er_InserisciRigaAllegato")

            ' The caller treats any value of 0 or less as failure. The Catch block returns 0 so
            ' that both wrappers roll back.
            Return chiavedoc
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function
#End Region

#Region "Aggiorna Flag Stampato Testata Offerta Vendita"
    ''' <summary>
    ''' Sets or clears the printed flag of one offer header in its own transaction.
    ''' </summary>
    Public Function SettaFlagStampatoTestataOffertaVendita(ChiaveOfferta As Integer, NewStato As Boolean) As Boolean
        Dim dbdata As New Odbc.OdbcConnection
        Dim dbdataTran As Odbc.OdbcTransaction = Nothing
        Try
            dbdata.ConnectionString = Login.DBAziendaString
            dbdata.Open()
            dbdataTran = dbdata.BeginTransaction
            If Not SettaFlagStampatoTestataOffertaVendita(dbdata, dbdataTran, ChiaveOfferta, NewStato) Then Throw New Exception("er_SettaFlagStampatoTestataOffertaVendita")
            dbdataTran.Commit()
            dbdata.Close()
            Return True
        Catch ex As Exception
            If Not dbdataTran Is Nothing Then dbdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If dbdata.State <> ConnectionState.Closed Then dbdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' STAMPATO is written as the lowercase text 'true' or 'false' on the header row with this
    ''' CHIAVE. Anything other than exactly one updated row counts as failure.
    ''' </summary>
    Public Function SettaFlagStampatoTestataOffertaVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveOfferta As Integer, NewStato As Boolean) As Boolean
        Try
            Dim campowhere As New Collections.Specialized.StringCollection
            campowhere.Add("CHIAVE=" & ChiaveOfferta)
            'Setto il flag
            If Utility.SetFlag(DBdata, DBdataTran, "dt_offven_head", NewStato.ToString.ToLower, "STAMPATO", campowhere) <> 1 Then Throw New Exception("er_SetFlag")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Aggiorna Esito Offerta Vendita"
    ''' <summary>
    ''' Recomputes an offer's outcome in its own transaction, rolling back if the update fails.
    ''' </summary>
    Public Function AggiornaEsitoOffertaVendita(ChiaveOfferta As Integer) As Boolean
        Dim dbdata As New Odbc.OdbcConnection
        Dim dbdataTran As Odbc.OdbcTransaction = Nothing
        Try
            dbdata.ConnectionString = Login.DBAziendaString
            dbdata.Open()
            dbdataTran = dbdata.BeginTransaction
            If Not AggiornaEsitoOffertaVendita(dbdata, dbdataTran, ChiaveOfferta) Then Throw New Exception("er_AggiornaEsitoOffertaVendita")
            dbdataTran.Commit()
            dbdata.Close()
            Return True
        Catch ex As Exception
            If Not dbdataTran Is Nothing Then dbdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If dbdata.State <> ConnectionState.Closed Then dbdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Derives the outcome from whether any sales-order row points to this offer, then stores it
    ''' with today's date as a yyyyMMdd integer.
    ''' </summary>
    Public Function AggiornaEsitoOffertaVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveOfferta As Integer) As Boolean
        Try
            ' Order rows are counted through their CHIAVEOFFERTA column, so one or more linked
            ' rows is enough to change the outcome.
            Dim sSQL As String = "SELECT COUNT(*) FROM dt_ordven_rows WHERE CHIAVEOFFERTA=" & ChiaveOfferta
            Dim oCommand As New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            Dim EsitoOfferta As FunzioniOfferteVendita.EsitoOffertaVendita = FunzioniOfferteVendita.EsitoOffertaVendita.InAttesa
            ' Example: three linked order rows give CreatoOrdine. No linked rows give InAttesa,
            ' which overwrites any outcome stored before.
            Dim nRigheOrdini As Integer = oCommand.ExecuteScalar
            If nRigheOrdini > 0 Then EsitoOfferta = FunzioniOfferteVendita.EsitoOffertaVendita.CreatoOrdine
            ' The date passed is the current server date, so recomputing also moves the outcome
            ' date forward even when the outcome itself does not change.
            If Not SettaEsitoOffertaVendita(DBdata, DBdataTran, ChiaveOfferta, EsitoOfferta, Integer.Parse(Date.Now.ToString("yyyyMMdd"))) Then Throw New Exception("er_SettaEsitoOffertaVendita_" & ChiaveOfferta)
            'Cerco se ci sono righe collegate all'ordine

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

End Class
