' Maintains product attachments and notes for the current company (Login.Azienda), working against
' an ODBC company database and a separate document-archive database. Editing an attachment updates
' its an_prod_all row, its language descriptions and its archived document, and can trigger a
' realignment. Realignment deletes every attachment of each other product that shares the source
' product's part codes, then rebuilds them as copies of the source's attachments through
' FunzioniDocumentale. The sheet-image lookup returns the default image of a preferred type and
' falls back to the other active image types. Overloads without a connection argument open and
' close their own connection, and the writing ones also begin, commit or roll back their own
' transactions; overloads that take a transaction leave commit and rollback to the caller, and
' each public method logs failures through Utility.LogRecord and returns False, 0 or Nothing.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.IO
Imports Siberix.ReportWriter

Partial Public Class FunzioniProdotti

    ''' <summary>
    ''' Applies the edits to one product attachment inside the caller's transactions. Chiave is the
    ''' an_prod_all key as text, and a value CInt cannot convert ends in the catch with False.
    ''' DESCRIZIONE is always written, but the default, web-visibility and publication fields are
    ''' written only when they differ from the stored attachment. If any step fails, the earlier
    ''' updates stay pending in the caller's transaction, and the caller has to roll them back.
    ''' </summary>
    Public Function ModificaAllegato(ByRef DBdata As OdbcConnection, _
                                     ByRef DBdataTran As OdbcTransaction, _
                                     ByRef DBArchivio As OdbcConnection, _
                                     ByRef DBArchivioTran As OdbcTransaction, _
                                     ByVal Chiave As String, _
                                     ByVal Descrizione As String, _
                                     ByVal MultiLingua As Boolean, _
                                     ByVal ArrayDescrizioniInLingua As ArrayList, _
                                     ByVal Predefinito As Boolean, _
                                     ByVal VisualizzaSulWeb As Boolean, _
                                     ByVal CriterioPubblicazione As String, _
                                     ByVal RiallineaProdDaGriglia As Boolean, _
                                     ByVal ChiaveDocumento As Integer, _
                                     ByVal Tipo As String, _
                                     ByVal Numero As String, _
                                     ByVal Data As Integer) As Boolean

        Try

            'Recupero dati dell'allegato
            Dim ChiaveAllegato As Integer = CInt(Chiave)
            ' RecuperaAllegato reads the stored row, and a result whose key is 0 or less is
            ' treated as not found.
            Dim Allegato As AllegatoProdotto = RecuperaAllegato(ChiaveAllegato)
            If Not Allegato.Chiave > 0 Then Throw New Exception("er_RecuperaAllegato")

            'Aggiorno gli attributi dell'allegato modificabili da articolo
            Dim wc As New Specialized.StringCollection
            wc.Add("DITTA='" & Login.Azienda & "'")
            wc.Add("CHIAVE=" & ChiaveAllegato)
            ' Any SetFlag result other than 1 aborts the edit before the other fields are touched.
            If Utility.SetFlag(DBdata, DBdataTran, "an_prod_all", Descrizione, "DESCRIZIONE", wc) <> 1 Then Throw New Exception("er_ModificaAllegato")

            'Salvo descrizione in lingua
            If MultiLingua Then
                Dim Lingue As New FunzioniLingue(Login)
                ' Language descriptions are only touched when MultiLingua is set, and
                ' ArrayDescrizioniInLingua goes to FunzioniLingue as given.
                If Not Lingue.ModificaValore(DBdata, DBdataTran, "an_prod_all_desc", ArrayDescrizioniInLingua, True) Then Throw New Exception("er_ModificaValore")
            End If

            'Imposto Predefinito dell'allegato e dell'altra immagine predefinita
            If Allegato.Predefinito <> Predefinito Then

                Dim wcp As New Specialized.StringCollection
                wcp.Add("DITTA='" & Login.Azienda & "'")
                wcp.Add("CHIAVE='" & ChiaveAllegato & "'")

                ' Flags are stored as lower-case text, so True is written as "true", which is the
                ' form the default-image lookup below matches.
                If Utility.SetFlag(DBdata, DBdataTran, "an_prod_all", Predefinito.ToString.ToLower, "PREDEFINITO", wcp) <> 1 Then Throw New Exception("er_ImpostaImmaginePredefinita")

                ' Making this attachment the default clears PREDEFINITO on the other rows that
                ' have the same product, document type and image type. Example: attachments 7 and
                ' 9 of one product share the image type, and 7 is the default. Setting 9 to
                ' default writes true on 9 and false on 7, so the edit leaves one default in the
                ' group.
                If Predefinito Then
                    Dim wcpo As New Specialized.StringCollection
                    wcpo.Add("DITTA='" & Login.Azienda & "'")
                    wcpo.Add("CHIAVE<>'" & ChiaveAllegato & "'")
                    wcpo.Add("CODICEPRODOTTO='" & Allegato.CodiceProdotto & "'")
                    wcpo.Add("TIPODOCUMENTO='" & Allegato.TipoDocumento & "'")
                    wcpo.Add("TIPOIMMAGINE='" & Allegato.TipoImmagine & "'")
                    ' The result is ignored, so a group with no other attachment, where zero rows
                    ' change, does not fail the edit.
                    Utility.SetFlag(DBdata, DBdataTran, "an_prod_all", "false", "PREDEFINITO", wcpo)
                End If

            End If

            'Imposto VisualizzaSulWeb dell'allegato
            If Allegato.VisualizzaSulWeb <> VisualizzaSulWeb Then

                Dim wcp As New Specialized.StringCollection
                wcp.Add("DITTA='" & Login.Azienda & "'")
                wcp.Add("CHIAVE='" & ChiaveAllegato & "'")

                If Utility.SetFlag(DBdata, DBdataTran, "an_prod_all", VisualizzaSulWeb.ToString.ToLower, "VISUALIZZAWEB", wcp) <> 1 Then Throw New Exception("er_ImpostaVisualizzaWeb")

            End If

            'Imposto CriterioPubblicazione dell'allegato
            If Allegato.CriterioPubblicazione <> CriterioPubblicazione Then

                Dim wcp As New Specialized.StringCollection
                wcp.Add("DITTA='" & Login.Azienda & "'")
                wcp.Add("CHIAVE='" & ChiaveAllegato & "'")

                If Utility.SetFlag(DBdata, DBdataTran, "an_prod_all", CriterioPubblicazione, "CRITERIOPUBBLICAZIONE", wcp) <> 1 Then Throw New Exception("er_ImpostaVisualizzaWeb")

            End If

            'Eseguo il riallineamento degli allegati del prodotto e delle varianti agli allegati del prototipo da griglia
            If RiallineaProdDaGriglia Then
                ' Realignment runs in the same transactions, so the deletions and copies on other
                ' products commit or roll back together with this edit.
                If Not RiallineaAllegatiProdDaGriglia(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Allegato.CodiceProdotto, MultiLingua) Then Throw New Exception("er_RiallineaAllegatiProdDaGriglia")
            End If

            'Aggiornamento documento in archivio documentale
            Dim DM As New FunzioniDocumentale(Login)
            ' This runs after the realignment, so any archive copies made above took the source
            ' document's properties as they were before this update.
            If Not DM.ModificaAttributiFile(DBdata, DBdataTran, Allegato.CodiceDocumento, Tipo, Numero, Data, Descrizione, "", 0) Then Throw New Exception("er_ModificaAttributiFile_" & ChiaveDocumento)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Restituisce il codice del documento immagine collegato in scheda
    ''' </summary>
    Public Function RecuperaCodiceDocumentoImmaginePerScheda(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String, ByVal TipoImmagineDefault As String) As Integer
        Try
            ' Delegates with no transaction, so the lookups run directly on the connection.
            Return RecuperaCodiceDocumentoImmaginePerScheda(DBdata, Nothing, CodiceProdotto, TipoImmagineDefault)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Returns the document code of the default image to show on the product sheet, or 0 when
    ''' nothing is found or a query fails. Example: the default type FRONT has no default image and
    ''' the active types are FRONT, BACK and SIDE. BACK's default image is returned if it exists,
    ''' then SIDE's, and otherwise 0.
    ''' </summary>
    Public Function RecuperaCodiceDocumentoImmaginePerScheda(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal TipoImmagineDefault As String) As Integer
        Try

            ' This stays 0 when TipoImmagineDefault is empty, which sends control straight to the
            ' fallback search over every active type.
            Dim CodiceDocumento As Integer = 0

            'Se il tipo immagine default non è vuoto, cerco l'immagine collegata
            If TipoImmagineDefault <> "" Then CodiceDocumento = RecuperaCodiceDocumentoImmaginePerScheda_CodiceDocumento(DBdata, DBDataTran, CodiceProdotto, TipoImmagineDefault)

            'Se non ho ancora ricavato il codice documento dell'immagine
            If CodiceDocumento = 0 Then

                'In questo caso cerco, tra i tipiimmagine attivi, il primo tipo immagine di cui è presente
                'l'immagine collegata al prodotto

                'Recupero elenco tipiimmagine attivi diversi dal tipoimmagine default
                Dim ActiveImageTypesList As New ArrayList

                ' Active types are those with an empty STATO, and the query has no ORDER BY, so
                ' the fallback order is whatever order the database returns.
                Dim sql As String = "SELECT CODICE FROM an_tipiimg WHERE DITTA='" & Login.Azienda & "' AND STATO=''"
                Dim CMD As OdbcCommand = Nothing
                ' The command is enlisted in the caller's transaction when one is given, because
                ' ADO.NET refuses to run a command on a connection that has a pending transaction
                ' unless the command carries it.
                If DBDataTran Is Nothing Then
                    CMD = New OdbcCommand(sql, DBdata)
                Else
                    CMD = New OdbcCommand(sql, DBdata, DBDataTran)
                End If
                Dim DRT As OdbcDataReader = CMD.ExecuteReader
                Do While DRT.Read

                    ' Skips the default type, which was already tried, and any blank code.
                    ' Appending "" turns a DBNull CODICE into an empty string, so it is filtered
                    ' out as well.
                    If DRT("CODICE") & "" <> TipoImmagineDefault AndAlso DRT("CODICE") & "" <> "" Then ActiveImageTypesList.Add(DRT("CODICE") & "")

                Loop
                ' The reader is closed before the per-type queries run on the same connection.
                DRT.Close()

                'Verifico la presenza di eventuali immagini collegate in scheda come predefinite
                'cercando nell'ordine indicato dall'elenco ottenuto al passo precedente
                For Each ImageType As String In ActiveImageTypesList

                    CodiceDocumento = RecuperaCodiceDocumentoImmaginePerScheda_CodiceDocumento(DBdata, DBDataTran, CodiceProdotto, ImageType)

                    ' The loop stops at the first type that has a default image, so the later
                    ' types are never queried.
                    If CodiceDocumento <> 0 Then Exit For

                Next

            End If


            Return CodiceDocumento

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Returns the document code of the attachment flagged as the default image of one type for one
    ''' product, or 0. Errors are rethrown so that the public caller logs them and returns 0.
    ''' </summary>
    Private Function RecuperaCodiceDocumentoImmaginePerScheda_CodiceDocumento(ByRef DBdata As OdbcConnection, ByVal DBDataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal TipoImmagine As String) As Integer
        Try

            Dim CodiceDocumento As Integer = 0

            ' ODBC binds ? placeholders by position, so the parameters must be added in the order
            ' DITTA, TIPOIMMAGINE, CODICEPRODOTTO, and their names play no part in the matching.
            Dim sql As String = "SELECT CODICEDOCUMENTO FROM an_prod_all WHERE DITTA=? AND TIPODOCUMENTO='IMMAGINE' AND TIPOIMMAGINE=? AND PREDEFINITO='true' AND CODICEPRODOTTO=?"

            Dim CMD As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                CMD = New OdbcCommand(sql, DBdata)
            Else
                CMD = New OdbcCommand(sql, DBdata, DBDataTran)
            End If
            ' A Nothing argument is bound as an empty string, so each placeholder always receives
            ' a value.
            CMD.Parameters.AddWithValue("@Ditta", If(Login.Azienda, ""))
            CMD.Parameters.AddWithValue("@TipoImmagine", If(TipoImmagine, ""))
            CMD.Parameters.AddWithValue("@CodiceProdotto", If(CodiceProdotto, ""))

            ' ExecuteScalar returns Nothing when no row matches and DBNull when the column is
            ' null, and both cases leave the result at 0. If several rows match, only the first
            ' row the driver returns is used.
            Dim Result As Object = CMD.ExecuteScalar
            If Result IsNot DBNull.Value AndAlso Result IsNot Nothing Then CodiceDocumento = Integer.Parse(Result)

            Return CodiceDocumento

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point. It opens the company and archive connections, gives each its own
    ''' transaction, and commits both only when the realignment returns True.
    ''' </summary>
    Public Function RiallineaAllegatiProdDaGriglia(ByVal CodiceProdotto As String, ByVal MultiLingua As Boolean) As Boolean
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New System.Data.Odbc.OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            If Not RiallineaAllegatiProdDaGriglia(DBdata, DBdataTran, DBArchivio, DBArchivioTran, CodiceProdotto, MultiLingua) Then Throw New Exception("er_RiallineaAllegatiProdDaGriglia")

            DBdataTran.Commit()
            ' Clearing DBdataTran after its commit keeps the catch block from calling Rollback on
            ' a committed transaction if the archive commit throws.
            DBdataTran = Nothing
            DBArchivioTran.Commit()
            DBdata.Close()
            DBArchivio.Close()

            Return True

        Catch ex As Exception
            ' Each transaction is rolled back only while it is still set, and the Finally block
            ' then closes whichever connection is still open.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function
    ''' <summary>
    ''' Realigns only products that have a grid code. The product is loaded inside the caller's
    ''' transaction, and a loaded code that differs from CodiceProdotto means it was not found. A
    ''' blank or Nothing CodiceGriglia returns True with no changes.
    ''' </summary>
    Public Function RiallineaAllegatiProdDaGriglia(ByRef DBdata As OdbcConnection, _
                                                   ByRef DBdataTran As OdbcTransaction, _
                                                   ByRef DBArchivio As OdbcConnection, _
                                                   ByRef DBArchivioTran As OdbcTransaction, _
                                                   ByVal CodiceProdotto As String, _
                                                   ByVal MultiLingua As Boolean) As Boolean
        Try

            Dim Prodotto As Prodotto = PrelevaProdotto(DBdata, DBdataTran, CodiceProdotto, False, False)
            If Prodotto.Codice <> CodiceProdotto Then Throw New Exception("er_PrelevaProdotto")

            If If(Prodotto.CodiceGriglia, "").Trim <> "" Then

                ' The target list holds the products that match both part codes of this product,
                ' and any entry carrying the source product's own code is skipped by the next
                ' overload.
                Dim ListaProdottiDaGriglia As ArrayList = RecuperaListaProdottiDaCodiceParte(DBdata, DBdataTran, Prodotto.CodiceParte1, Prodotto.CodiceParte2)
                If Not RiallineaAllegatiProdDaGriglia(DBdata, DBdataTran, DBArchivio, DBArchivioTran, CodiceProdotto, MultiLingua, ListaProdottiDaGriglia) Then Throw New Exception("er_RiallineaAllegatiProdDaGriglia")

            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Makes every other product in ListaProdottiDaGriglia carry copies of the source product's
    ''' attachments. Each target's attachments are all deleted first. Then each source file is
    ''' copied, saved as a new archive document and linked through a new an_prod_all row. Everything
    ''' runs in the caller's transactions, and the first failure logs and returns False, leaving the
    ''' deletions and copies already made for the caller's rollback.
    ''' </summary>
    Public Function RiallineaAllegatiProdDaGriglia(ByRef DBdata As OdbcConnection, _
                                                   ByRef DBdataTran As OdbcTransaction, _
                                                   ByRef DBArchivio As OdbcConnection, _
                                                   ByRef DBArchivioTran As OdbcTransaction, _
                                                   ByVal CodiceProdotto As String, _
                                                   ByVal MultiLingua As Boolean, _
                                                   ByVal ListaProdottiDaGriglia As ArrayList) As Boolean
        Try

            Dim Documentale As New FunzioniDocumentale(Login)
            Dim Lingue As New FunzioniLingue(Login)

            'Recupero l'elenco degli allegati del prodotto
            Dim ListaAllegatiProdotto As ArrayList = RecuperaAllegati(DBdata, DBdataTran, CodiceProdotto, Nothing, Nothing)

            For Each ProdottoDaGriglia As Prodotto In ListaProdottiDaGriglia

                'Recupero dal nuovo prodotto da griglia impostato l'elenco delle immagini
                'e documenti associati
                If ProdottoDaGriglia.Codice <> CodiceProdotto Then

                    Dim ListaAllegatiProdottoDaGriglia As ArrayList = RecuperaAllegati(DBdata, DBdataTran, ProdottoDaGriglia.Codice, Nothing, Nothing)

                    'Cancello completamente tutti gli allegati della variante
                    For Each AllegatoProdottoDaGriglia As AllegatoProdotto In ListaAllegatiProdottoDaGriglia

                        ' Any attachment that cannot be deleted stops the whole realignment.
                        ' Because the deletions share the caller's transactions, a later failure
                        ' can still undo them.
                        If Not EliminaAllegato(DBdata, DBdataTran, DBArchivio, DBArchivioTran, AllegatoProdottoDaGriglia.Chiave, MultiLingua, False) Then Throw New Exception("er_EliminaAllegatoFiglio")

                    Next

                    'Per ogni allegato del prodotto, lo copio nella variante
                    Dim AllegatoProdottoOrdine As Integer = 0
                    For Each AllegatoProdotto As AllegatoProdotto In ListaAllegatiProdotto

                        'Recupero delle proprietà del documento 
                        'Il nome del file, la descrizione, il campo data
                        'devono rimanere uguali se già impostati
                        Dim DP As FunzioniDocumentale.DocumentProperty = Documentale.ProprietaDocumento(DBdata, DBdataTran, AllegatoProdotto.CodiceDocumento)
                        ' A property record whose code differs from the requested document means
                        ' the document was not found.
                        If DP.Codice <> AllegatoProdotto.CodiceDocumento Then Throw New Exception("er_ProprietaDocumento")
                        Dim PercorsoReale As String = DP.File
                        ' Relative paths are resolved against Login.RootPath: a stored IMG\a.jpg
                        ' becomes RootPath\IMG\a.jpg. Absolute paths are used as stored.
                        If DP.TipoPercorso = FunzioniDocumentale.TipoPercorso.Relativo Then PercorsoReale = Login.RootPath & "\" & DP.File

                        'Ricavo la chiave autoinit del prossimo allegato in archivio documentale (ovviamente non affidabile
                        '                                                                         nel caso di chiamata asincrona)
                        '-------------------------------------------------
                        Dim AutoInitFD As Integer = 1
                        ' MAX(CHIAVE) spans the whole an_prod_all table with no DITTA filter. A
                        ' maximum of 41 gives 42, while an empty table returns NULL, which becomes
                        ' "" and keeps the initial value 1.
                        Dim sql As String = "SELECT MAX(CHIAVE) FROM an_prod_all"
                        Dim CMD As New OdbcCommand(sql, DBdata, DBdataTran)
                        Dim NextAutoinit As String = CMD.ExecuteScalar & ""
                        If NextAutoinit <> "" Then AutoInitFD = Integer.Parse(NextAutoinit) + 1
                        'Creo il file temporaneo copiando quello originale
                        '-------------------------------------------------
                        Dim PercorsoReale_DocTemp As String = Utility.CreatePath(TypePath.Generic, "GENERIC", "", "", 0, "") & "Allegato_" & AutoInitFD & ".tmp"
                        ' File.Copy without the overwrite flag throws if the temporary file
                        ' already exists, and that ends the realignment with False.
                        File.Copy(PercorsoReale, PercorsoReale_DocTemp)

                        'Costruisco l'id documento del nuovo allegato prodotto
                        '------------------------------------------------
                        Dim Id_Doc As String = Utility.CreatePath(TypePath.Database, AllegatoProdotto.TipoDocumento, "", "", 0, "") & "Allegato_" & AutoInitFD & "." & DP.Mime.ToString

                        'Salvo il file in archivio documentale
                        '----------------------------------------------------
                        Dim CodDoc As Integer = Documentale.SalvaFile(DBdata, _
                                                                      DBdataTran, _
                                                                      DBArchivio, _
                                                                      DBArchivioTran, _
                                                                      Id_Doc, _
                                                                      PercorsoReale_DocTemp, _
                                                                      0, _
                                                                      DP.Descrizione, _
                                                                      DP.TipoDocumento, _
                                                                      DP.Numero, _
                                                                      DP.TipoRiferimento, _
                                                                      DP.Riferimento, _
                                                                      DP.UtenteProprietario, _
                                                                      DP.Versione, _
                                                                      DP.Mime, _
                                                                      DP.Data, _
                                                                      DP.TipoPercorso, _
                                                                      DP.Comunicazione, _
                                                                      DP.EleIntestatario, _
                                                                      0)
                        ' The new document takes the source document's properties, and only its ID
                        ' and file come from this loop. A code of 0 or less aborts the
                        ' realignment.
                        If Not CodDoc > 0 Then Throw New Exception("er_SalvaFile")

                        Dim ListaAllegatiProdottoDesLingua As New ArrayList
                        ' When MultiLingua is set, the source attachment's language descriptions
                        ' are read using its CHIAVE as text. Otherwise an empty list is passed to
                        ' the insert.
                        If MultiLingua Then ListaAllegatiProdottoDesLingua = Lingue.RecuperaListaLingue(DBdata, DBdataTran, "an_prod_all_desc", CStr(AllegatoProdotto.Chiave), True)

                        'Inserisco gli allegati della variante
                        Dim Chiave As Integer = InserisciRigaAllegato(DBdata, _
                                                                      DBdataTran, _
                                                                      ProdottoDaGriglia.Codice, _
                                                                      CodDoc, _
                                                                      AllegatoProdotto.Descrizione, _
                                                                      CStr(AllegatoProdotto.Predefinito), _
                                                                      AllegatoProdotto.TipoDocumento, _
                                                                      AllegatoProdotto.TipoImmagine, _
                                                                      AllegatoProdotto.CriterioPubblicazione, _
                                                                      AllegatoProdotto.VisualizzaSulWeb, _
                                                                      MultiLingua, _
                                                                      ListaAllegatiProdottoDesLingua)

                        ' The new row links the target product to the new document code and copies
                        ' the source row's description, default flag, types, publication criterion
                        ' and web visibility. A key of 0 or less aborts the realignment.
                        If Not Chiave > 0 Then Throw New Exception("er_InserisciRigaAllegato")

                        AllegatoProdottoOrdine += 1

                    Next

                End If

            Next

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own company connection without a transaction, closes it in every case, and returns
    ''' Nothing on any failure.
    ''' </summary>
    Public Function RecuperaNote(ByVal CodiceProdotto As String, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox) As ArrayList
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Note As ArrayList = RecuperaNote(DBdata, Nothing, CodiceProdotto, ModalitaRestituzione)
            DBdata.Close()
            Return Note
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection without a transaction and does not close it.
    ''' </summary>
    Public Function RecuperaNote(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox) As ArrayList
        Try
            Return RecuperaNote(DBdata, Nothing, CodiceProdotto, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaNote(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox) As ArrayList
        Try
            Dim Note As New FunzioniCommenti(Login)
            Dim wc As New Specialized.StringCollection
            ' The product code passes through Utility.ValidateString in exact-match mode before it
            ' is embedded in the filter, and Nothing becomes an empty string.
            wc.Add("CODICEPRODOTTO='" & Utility.ValidateString(If(CodiceProdotto, ""), MatchType.StringaEsatta) & "'")

            ' This column list is the same as the one in RecuperaNota, so both methods return
            ' notes with the same fields.
            Dim Colonne As New Specialized.StringCollection
            Colonne.Add("LINGUA")
            Colonne.Add("CODICECOMMENTO")
            Colonne.Add("TIPIDOCUMENTO")
            Colonne.Add("VISUALIZZAWEB")
            Colonne.Add("TIPONOTA")
            Colonne.Add("ARGOMENTONOTA")
            Colonne.Add("DATACREAZIONE")
            Colonne.Add("UTENTECREAZIONE")
            Colonne.Add("DATASCADENZA")

            ' Notes are read from an_prod_note, filtered only by product code, in the return mode
            ' the caller asked for.
            Return Note.PrelevaNote(DBdata, _
                                    DBdataTran, _
                                    "an_prod_note", _
                                    ModalitaRestituzione, _
                                    wc, _
                                    Colonne, _
                                    True, _
                                    "", _
                                    "")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaNota(ByVal ChiaveNota As Integer, ByVal MultiLingua As Boolean) As ArrayList
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' Runs the lookup without a transaction on the connection opened here, which the
            ' Finally block closes even when the lookup throws.
            Dim Nota As ArrayList = RecuperaNota(DBdata, Nothing, ChiaveNota, MultiLingua)
            DBdata.Close()
            Return Nota
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaNota(ByRef DBdata As OdbcConnection, ByVal ChiaveNota As Integer, ByVal MultiLingua As Boolean) As ArrayList
        Try
            Return RecuperaNota(DBdata, Nothing, ChiaveNota, MultiLingua)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaNota(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal MultiLingua As Boolean) As ArrayList
        Try
            Dim Note As New FunzioniCommenti(Login)
            Dim wc As New Specialized.StringCollection
            'Devo prima recuperare il commento tradotto, poi la chiave del commento corrente
            If MultiLingua Then
                ' With MultiLingua the filter matches every row whose CODICECOMMENTO equals
                ' ChiaveNota, so a ChiaveNota of 15 returns all rows linked to comment 15. Without
                ' it, only the row whose own CHIAVE is 15 is returned.
                wc.Add("CODICECOMMENTO=" & ChiaveNota)
            Else
                wc.Add("CHIAVE=" & ChiaveNota)
            End If

            Dim Colonne As New Specialized.StringCollection
            Colonne.Add("LINGUA")
            Colonne.Add("CODICECOMMENTO")
            Colonne.Add("TIPIDOCUMENTO")
            Colonne.Add("VISUALIZZAWEB")
            Colonne.Add("TIPONOTA")
            Colonne.Add("ARGOMENTONOTA")
            Colonne.Add("DATACREAZIONE")
            Colonne.Add("UTENTECREAZIONE")
            Colonne.Add("DATASCADENZA")

            ' The return mode is fixed to TextBox here, while RecuperaNote lets the caller choose
            ' it.
            Return Note.PrelevaNote(DBdata, _
                                    DBdataTran, _
                                    "an_prod_note", _
                                    FunzioniCommenti.ModalitaRestituzioneNota.TextBox, _
                                    wc, _
                                    Colonne, _
                                    True, _
                                    "", _
                                    "")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone insert. It opens a connection and transaction, runs the transactional overload,
    ''' and commits only when that returns True; any failure rolls back and returns False.
    ''' </summary>
    Public Function InserisciNota(ByVal CodiceProdotto As String, ByVal Nota As String, ByVal TipiDocSuCuiRiportare As String, ByVal VisualizzaSulWeb As Boolean, ByVal TipoNota As TipoNotaProdotto, ByVal ArgomentoNota As String, ByVal MultiLingua As Boolean, ByVal DataScadenza As Integer, ByVal NoteInLingua As ArrayList) As Boolean
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not InserisciNota(DBdata, DBdataTran, CodiceProdotto, Nota, TipiDocSuCuiRiportare, VisualizzaSulWeb, TipoNota, ArgomentoNota, MultiLingua, DataScadenza, NoteInLingua) _
            Then Throw New Exception("er_InserisciNota")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

End Class
