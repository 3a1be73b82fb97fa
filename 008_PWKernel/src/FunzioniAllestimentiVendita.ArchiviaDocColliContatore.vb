' Manages sales preparations stored in the header table dt_allven_head and the PDF archived for
' each one. It can archive a new document version, set single header fields (shipping type,
' printed flag, picking progress), rewrite the parcel and weight totals, and add a loose parcel.
' Counter setting and counter unlocking are handed to FunzioniPegasoWeb, and copying is done by
' the connection-taking CopiaAllestimento overload. Most operations come in pairs: an overload
' without connection arguments opens its own connection from Login.DBAziendaString, starts a
' transaction, calls the overload that takes a connection and transaction, then commits or rolls
' back and closes the connection in Finally. The connection-taking overloads shown never commit or
' roll back themselves, so a caller can chain several of them in one transaction. Failures are
' logged through Utility.LogRecord and reported as False, 0 or -1 rather than thrown.
Partial Public Class FunzioniAllestimentiVendita

    ''' <summary>
    ''' Archives a PDF for one sales preparation as a new document version and returns the new file
    ''' key, or 0 on any failure. It works on two connections at once, company data and archive, and
    ''' never rolls either back. When 0 comes back, steps already run on those transactions
    ''' (deletions, the saved file, flags) are still pending, and the caller must roll them back.
    ''' </summary>
    Public Function ArchiviaDocAllestimentoVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByVal ChiaveAllestimento As String, ByVal IndirizzoFileTemporaneo As String, ByVal InsInAreaTransitoInvioMail As Boolean, ByVal OriginalUploadedFile As String) As Integer
        Try
            Dim Documento As New FunzioniDocumentale(Login)
            Dim DocInvio As New FunzioniInvioDocumenti(Login)

            'Recupera dati della testata
            Dim TestataAllestimentoVendita As TestataAllestimentoVendita = RecuperaTestataAllestimentoVendita(DBdata, DBdataTran, CInt(ChiaveAllestimento))
            ' A header key of zero or less means no header was found. A non-numeric
            ' ChiaveAllestimento makes CInt throw before this point and ends in the same Catch,
            ' returning 0.
            If TestataAllestimentoVendita.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataAllestimentoVendita_" & ChiaveAllestimento)
            End If

            'Prende l'allestimento vendita che ha lo stesso numero di quello che voglio archiviare...
            Dim PropDoc As FunzioniDocumentale.DocumentProperty = Documento.PrelevaDocumentoDaChiaveDoc(DBdata, DBdataTran, TestataAllestimentoVendita.Chiave, "ALLESTIMENTOVENDITA")
            ' A positive Codice means a document is already archived for this header under the
            ' ALLESTIMENTOVENDITA tag. If that document has Versione -1, its file is deleted
            ' outright through EliminaFile on both connections. Otherwise the file is kept and
            ' only taken out of the mail-send and transit areas, because the new version will
            ' supersede it.
            If PropDoc.Codice > 0 Then
                'Se ho trovato un file, elimino l'ultima versione e tutte le precedenti...
                If PropDoc.Versione = -1 Then
                    'Elimina l'ultima versione
                    If Not Documento.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, PropDoc) Then Throw New Exception("er_EliminaFile_" & PropDoc.Codice)
                Else
                    'Eliminarlo da tutte le aree 'pre elaborazione': Invio Mail e Transito...
                    'Devo cancellarlo solo da 'Pre elaborazione'. Il file verrà cancellato con la funzione EliminaFile quando sarà stata allegata una nuova versione...
                    If Not DocInvio.EliminaListaDocumentiDaAreaDiInvioMail(DBdata, DBdataTran, PropDoc.Codice, False) Then
                        ' Reached only for an existing document with a real version. Failing to
                        ' clear it from the mail-send area aborts archiving before anything new is
                        ' saved.
                        Throw New Exception("er_EliminaListaDocumentiDaAreaDiInvioMail_" & PropDoc.Codice)
                    End If

                    If Not DocInvio.EliminaListaDocumentiDaAreaDiTransito(DBdata, DBdataTran, PropDoc.Codice, False) Then
                        Throw New Exception("er_EliminaListaDocumentiDaAreaDiTransito_" & PropDoc.Codice)
                    End If
                End If
            End If

            'Versione del documento...
            Dim Versione As Integer = 0
            If PropDoc.Codice > 0 Then
                ' The next version is one above the found one. Example: an existing Versione 2
                ' gives 3. An existing Versione -1, deleted above, gives 0, so the replacement is
                ' saved as a first version with no name suffix and no older version is marked
                ' obsolete. With no existing document, Versione stays 0.
                Versione = PropDoc.Versione + 1
            End If

            'Crea il nome del file...
            Dim NomeFile As String = ""
            Dim Estensione As String = ""

            ' The name is ALL_ plus the preparation number, with _version added only from version
            ' 1 on. For example, number 123 at version 3 gives ALL_123_3.pdf, and at version 0
            ' gives ALL_123.pdf. The extension is also kept apart because SalvaFile takes it as
            ' its own argument.
            NomeFile = "ALL_" & TestataAllestimentoVendita.NumeroAllestimento
            If Versione > 0 Then
                NomeFile = NomeFile & "_" & Versione
            End If
            Estensione = "pdf"
            NomeFile = NomeFile & ".pdf"

            'Crea descrizione documento...
            Dim Descrizione As String = ""
            ' Italian text is used when the login language is Nothing, blank, or equal to IT
            ' ignoring case. OrElse stops at the first true test, so a Nothing language is never
            ' dereferenced. DataAllestimento must be an eight-digit year-month-day string and is
            ' rewritten as day/month/year; any other shape makes ParseExact throw and the whole
            ' method return 0.
            If (Login.Lingua Is Nothing OrElse Login.Lingua.ToUpper = "IT") OrElse Login.Lingua.Trim = "" Then
                Descrizione &= "Allestimento Vendita " & TestataAllestimentoVendita.NumeroAllestimento & " del " & Date.ParseExact(TestataAllestimentoVendita.DataAllestimento, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            Else
                Descrizione &= "Sales Preparation " & TestataAllestimentoVendita.NumeroAllestimento & " date " & Date.ParseExact(TestataAllestimentoVendita.DataAllestimento, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            End If

            'Recupera il tipo documentale collegato alla causale
            Dim causaleVendita As FunzioniAnagrafiche.CausaleVendita = (New FunzioniAnagrafiche(Login)).RecuperaCausaleVendita(DBdata, DBdataTran, TestataAllestimentoVendita.Causale)
            ' An empty Codice means the sale reason on the header could not be loaded, and the
            ' document type below cannot be resolved without it.
            If causaleVendita.Codice = "" Then
                Throw New Exception("er_RecuperaCausaleVendita_" & TestataAllestimentoVendita.Causale)
            End If
            ' The document type is looked up from the ALLVEN class together with the sale reason's
            ' type and code. A Nothing or empty result aborts before any file is saved.
            Dim TipoDoc As String = Documento.RecuperaTipoDoc_DaCausale(DBdata, DBdataTran, "ALLVEN", FunzioniAnagrafiche.TipoCausale.Vendita, causaleVendita.TipoCausale, causaleVendita.Codice)
            If TipoDoc Is Nothing OrElse TipoDoc = "" Then
                Throw New Exception("Er_RecuperaTipoDoc_DaCausale_ALLVEN_" & TestataAllestimentoVendita.Causale)
            End If

            'Salva il file...
            Dim Tab As String = "ALLESTIMENTOVENDITA"
            ' Saves the temporary file into the archive on both connections. The name is first
            ' passed through Utility.ValidateString in filename mode. The header key is used both
            ' as the document key and as the record key under the ALLESTIMENTOVENDITA tag, which
            ' is how PrelevaDocumentoDaChiaveDoc finds this document next time. A result of zero
            ' or less is failure.
            Dim File As Integer = Documento.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Utility.ValidateString(NomeFile, TelnoVan.TelnoVan.MatchType.Filename), IndirizzoFileTemporaneo, TestataAllestimentoVendita.Chiave, Descrizione, TipoDoc, TestataAllestimentoVendita.NumeroAllestimento, Tab, TestataAllestimentoVendita.Chiave, Login.Utente, Versione, Estensione, TestataAllestimentoVendita.DataAllestimento, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, TestataAllestimentoVendita.Intestatario, 0)
            If File <= 0 Then
                Throw New Exception("er_SalvaFile")
            End If

            'Setta valori per i filtri...
            If Not Documento.SettaFiltriRicercaDocumento(DBdata, DBdataTran, File, TestataAllestimentoVendita.Intestatario, "", 0, "", TestataAllestimentoVendita.ClienteFatturazione, TestataAllestimentoVendita.Intestatario, "", "", "", "", TestataAllestimentoVendita.Causale, "", "", 0, "", 0, Nothing) Then
                ' Reached when setting the search filters fails. The filters are filled from the
                ' header's holder, billing customer and sale reason; every other slot is passed
                ' empty, zero or Nothing.
                Throw New Exception("er_SettaFiltriRicercaDocumento")
            End If

            'Se ho aggiunto una nuova versione, setta la versione vecchia come obsoleta...
            If Versione > 0 Then
                ' Only a version above 0 has an older version to retire. The call uses the same
                ' table tag and header key given to SalvaFile, plus the new file key.
                If Not Documento.SettaObsoletoXNewVersione(DBdata, DBdataTran, Tab, TestataAllestimentoVendita.Chiave, File) Then
                    Throw New Exception("er_SettaObsoletoXNewVersione_" & File)
                End If
            End If

            'Setta lo Stato Invio del documento...
            If Versione > -1 Then
                'Setta stampato testata allestimetno vendita...
                If Not SettaFlagStampatoTestataAllestimentoVendita(DBdata, DBdataTran, ChiaveAllestimento, True) Then
                    ' A failed printed-flag update aborts archiving. The string key is converted
                    ' implicitly to the Integer the overload expects; a non-numeric key has
                    ' already failed at CInt above.
                    Throw New Exception("er_SettaFlagStampatoTestataAllestimentoVendita_" & ChiaveAllestimento)
                End If
            End If


            'Archivia il documento direttamente in area di transito...
            If InsInAreaTransitoInvioMail Then
                ' With the flag set, the new file goes straight into the transit area and no send
                ' state is computed here. Otherwise the send state is computed from the saved file
                ' and stored on it.
                If Not DocInvio.InserisciInDocumentiInAreaDiTransito(DBdata, DBdataTran, File) Then
                    Throw New Exception("er_InserisciInDocumentiInAreaDiTransito")
                End If
            Else
                'Controllo se devo archiviare il documento direttamente in area di invio mail...
                'ATTENZIONE: bisogna inserirlo nella fase di 'ANTEPRIMA'
                If Versione > -1 Then
                    ' The send state is derived from the saved file, so this step must come after
                    ' SalvaFile, whose key it needs.
                    Dim StatoInvioDoc As FunzioniDocumentale.StatoInvioDocumento = Documento.CalcolaStatoInvioDocumento(DBdata, DBdataTran, File)
                    If Not Documento.SettaStatoInvioDocumento(DBdata, DBdataTran, File, StatoInvioDoc) Then
                        Throw New Exception("er_SettaStatoInvioDocumento")
                    End If
                End If
            End If

            '-------------------
            'Ritorna KFile creato
            ArchiviaDocAllestimentoVendita = File
        Catch ex As Exception
            ' Every failure ends here, whether a thrown error code or an exception from a called
            ' method. It is logged with the current user and reported as 0, which callers tell
            ' apart from a valid positive file key.
            Utility.LogRecord(ex, Login.Utente)
            ArchiviaDocAllestimentoVendita = 0
        End Try
    End Function

    ''' <summary>
    ''' Setta il Tipo Spedizione nella testata dell'allestimento vendita
    ''' </summary>
    ''' <param name="KAllestimento"></param>
    ''' <param name="CodTipoSped"></param>
    ''' <returns></returns>
    Public Function SettaTipoSped(ByVal KAllestimento As Integer, ByVal CodTipoSped As String) As Boolean 'TIPOSPED
        ' The connection is created outside Try so that Finally can always inspect and close it,
        ' even when Open fails.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            ' The inner overload's False is turned into an exception so that a single Catch
            ' handles rollback and logging.
            If Not SettaTipoSped(DBData, DBDataTran, KAllestimento, CodTipoSped) Then
                Throw New Exception("er_SettaTipoSped")
            End If

            DBDataTran.Commit()
            DBData.Close()

            SettaTipoSped = True
        Catch ex As Exception
            ' DBDataTran is still Nothing when Open or BeginTransaction failed, so a rollback is
            ' attempted only on a transaction that was actually started.
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            SettaTipoSped = False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs inside the caller's transaction and does not commit. Utility.SetFlag writes CodTipoSped
    ''' into the TIPOSPED column of the header row matched by the extra where clause.
    ''' </summary>
    Public Function SettaTipoSped(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KAllestimento As Integer, ByVal CodTipoSped As String) As Boolean 'TIPOSPED
        Try
            'Setta il campo
            Dim StrwhereExtra As New Collections.Specialized.StringCollection
            StrwhereExtra.Add("CHIAVE=" & KAllestimento)
            ' Any count other than 1 is failure: 0 when no header has that key, more than 1 if the
            ' key matched several rows.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_allven_head", CodTipoSped, "TIPOSPED", StrwhereExtra) <> 1 Then
                Throw New Exception("er_SetFlag")
            End If

            SettaTipoSped = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            SettaTipoSped = False
        End Try
    End Function

    ''' <summary>
    ''' Setta il flag stampato nella testata dell'allestimento vendita
    ''' </summary>
    ''' <param name="ChiaveAllestimento"></param>
    ''' <param name="NewStato"></param>
    ''' <returns></returns>
    Public Function SettaFlagStampatoTestataAllestimentoVendita(ByVal ChiaveAllestimento As Integer, ByVal NewStato As Boolean) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            ' Same per-call transaction as SettaTipoSped: the flag is committed only if the inner
            ' update changed exactly one header row.
            If Not SettaFlagStampatoTestataAllestimentoVendita(DBData, DBDataTran, ChiaveAllestimento, NewStato) Then
                Throw New Exception("er_SettaFlagStampatoTestataAllestimentoVendita")
            End If

            DBDataTran.Commit()
            DBData.Close()

            SettaFlagStampatoTestataAllestimentoVendita = True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            SettaFlagStampatoTestataAllestimentoVendita = False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function SettaFlagStampatoTestataAllestimentoVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveAllestimento As Integer, ByVal NewStato As Boolean) As Boolean
        Try
            'Setta il campo
            Dim StrwhereExtra As New Collections.Specialized.StringCollection
            StrwhereExtra.Add("CHIAVE=" & ChiaveAllestimento)
            ' NewStato is written as the lowercase text true or false, not as a number. The same
            ' one-row rule applies as for TIPOSPED.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_allven_head", NewStato.ToString.ToLower, "STAMPATO", StrwhereExtra) <> 1 Then
                Throw New Exception("er_SetFlag")
            End If

            SettaFlagStampatoTestataAllestimentoVendita = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            SettaFlagStampatoTestataAllestimentoVendita = False
        End Try
    End Function

    ''' <summary>
    ''' Uses Return instead of assigning to the function name, but follows the same open, begin,
    ''' delegate, commit or roll back pattern as the other wrappers.
    ''' </summary>
    Public Function SettaAvanzamentoPrelievoAllestimentoVendita(ByVal ChiaveAllVen As Integer, ByVal AvanzPrelievo As FunzioniMagazzino.AvanzPrelievo) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not SettaAvanzamentoPrelievoAllestimentoVendita(DBData, DBDataTran, ChiaveAllVen, AvanzPrelievo) Then
                Throw New Exception("er_SettaAvanzamentoPrelievoAllestimentoVendita_" & ChiaveAllVen)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)

            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function SettaAvanzamentoPrelievoAllestimentoVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveAllVen As Integer, ByVal AvanzPrelievo As FunzioniMagazzino.AvanzPrelievo) As Boolean
        Try
            'Setto il campo
            Dim StrWhereExtra As New Collections.Specialized.StringCollection
            StrWhereExtra.Add("CHIAVE=" & ChiaveAllVen)
            ' The progress value is converted to an integer before being written to AVANZPRELIEVO.
            ' True is returned only when exactly one header row was updated; any other count is
            ' raised and turned into False by the Catch.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_allven_head", Integer.Parse(AvanzPrelievo), "AVANZPRELIEVO", StrWhereExtra) = 1 Then
                Return True
            Else
                Throw New Exception("er_SettaAvanzamentoPrelievoAllestimentoVendita_" & ChiaveAllVen)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function

    Public Function ModificaPesiColliAllestimentoVendita(ByVal ChiaveAllestimento As Integer, ByVal TotaleColli As Integer, ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal, ByVal Pallet As Integer, ByVal PesoPallet As Decimal) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            ' The totals are committed only when the inner UPDATE touched exactly one header, so a
            ' wrong key leaves nothing written.
            If Not ModificaPesiColliAllestimentoVendita(DBData, DBDataTran, ChiaveAllestimento, TotaleColli, PesoNetto, PesoLordo, Pallet, PesoPallet) Then
                Throw New Exception("er_ModificaPesiColliAllestimentoVendita")
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)

            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function ModificaPesiColliAllestimentoVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveAllestimento As Integer, ByVal TotaleColli As Integer, ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal, ByVal Pallet As Integer, ByVal PesoPallet As Decimal) As Boolean
        Try
            'Setto il campo
            Dim Scrittura As String
            ' Rewrites the parcel, pallet and weight totals of one header in a single statement.
            ' The same statement stamps PWDATA with the database's CURRENT_TIMESTAMP and records
            ' the login's user and program.
            Scrittura = "UPDATE dt_allven_head "
            Scrittura &= " SET PWDATA=CURRENT_TIMESTAMP,"
            ' The two ? placeholders are positional under ODBC. The parameters added below must
            ' keep the order user then program, whatever names they are given.
            Scrittura &= " PWUTENTE=?,"
            Scrittura &= " PWPROGRAMMA=?,"
            Scrittura &= " COLLI=" & TotaleColli & ","
            Scrittura &= " PALLET=" & Pallet & ","
            ' Decimals are rounded to six places and any comma is turned into a dot, so the
            ' literal stays valid SQL under a culture that writes a decimal comma. For example,
            ' 12.3456789 is rounded to 12.345679, may print as 12,345679, and is written as
            ' 12.345679.
            Scrittura &= " PESOPALLET=" & Math.Round(PesoPallet, 6).ToString.Replace(",", ".") & ","
            Scrittura &= " PESONETTO=" & Math.Round(PesoNetto, 6).ToString.Replace(",", ".") & ","
            Scrittura &= " PESOLORDO=" & Math.Round(PesoLordo, 6).ToString.Replace(",", ".")
            Scrittura &= " WHERE CHIAVE=" & ChiaveAllestimento

            Dim DbCmd As New Odbc.OdbcCommand(Scrittura, DBdata, DBdataTran)
            ' Appending an empty string turns a Nothing user or program into an empty text value,
            ' so the parameter always carries a string.
            DbCmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DbCmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Exactly one row must change. A key with no header fails here, and the caller's
            ' transaction is left for the caller to settle.
            If DbCmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaPesiColliAllestimentoVendita_" & ChiaveAllestimento)
            End If

            'Ritorna valore
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Metodo pubblico per l'aggiornamento di VettoreCalcolato nel documento
    ''' </summary>
    ''' <param name="KAll"></param>
    ''' <param name="VettoreCalcolato"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AggiornaCalcoloVettore(ByVal KAll As Integer, ByVal VettoreCalcolato As TelnoVan.TelnoVan.VettoreCalcolato) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            'Apre il DB
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            'Imposta il vettore calcolato per il documento
            If Not AggiornaCalcoloVettore(DBData, DBDataTran, KAll, VettoreCalcolato) Then
                ' Reached when the inner update fails. The message carries both the key and the
                ' VettoreCalcolato value, concatenated as text.
                Throw New Exception("er_AggiornaCalcoloVettore_" & KAll & "_" & VettoreCalcolato)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Here the error is logged before the rollback, while some other wrappers roll back
            ' first; either way the method returns False with nothing committed.
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If

            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Aggiornamento di VettoreCalcolato nella testata del documento
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="KAll"></param>
    ''' <param name="VettoreCalcolato"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AggiornaCalcoloVettore(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal KAll As Integer, ByVal VettoreCalcolato As TelnoVan.TelnoVan.VettoreCalcolato) As Boolean
        Try
            'Setta il calcolo per il documento
            Dim Scrittura As String
            Scrittura = "UPDATE dt_allven_head "
            Scrittura &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Scrittura &= " PWUTENTE=?,"
            Scrittura &= " PWPROGRAMMA=?,"
            ' Only whether VettoreCalcolato is nonzero is stored. Every nonzero value becomes the
            ' integer form of True through Utility.Convert_BooleanToInt, so distinct nonzero
            ' values cannot be told apart once saved.
            Scrittura &= " VETTCALC=" & Utility.Convert_BooleanToInt(VettoreCalcolato <> 0)
            Scrittura &= " WHERE CHIAVE=" & KAll

            Dim DbCmd As New Odbc.OdbcCommand(Scrittura, DBData, DBDataTran)
            DbCmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DbCmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            If DbCmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_AggiornaCalcoloVettore_" & KAll)
            End If

            'Ritorna valore
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function AggiungiCollo(ByVal KAll As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            'Apre il DB
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            'Aggiunge un collo al documento
            If Not AggiungiCollo(DBData, DBDataTran, KAll) Then
                ' Raised when the inner increment did not touch exactly one header. The
                ' transaction is then rolled back, so no parcel is added.
                Throw New Exception("er_AggiungiCollo_" & KAll & "_" & KAll)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If

            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Aggiunge un collo sfuso nella testata del documento
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="KAll"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AggiungiCollo(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal KAll As Integer) As Boolean
        Try
            'Incrementa i colli sfusi del documento
            Dim Scrittura As String
            Scrittura = "UPDATE dt_allven_head "
            Scrittura &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Scrittura &= " PWUTENTE=?,"
            Scrittura &= " PWPROGRAMMA=?,"
            ' The counter is incremented by the database inside the UPDATE itself, so the method
            ' never reads the current value and needs no separate query.
            Scrittura &= " COLLISFUSI= (COLLISFUSI + 1)"
            Scrittura &= " WHERE CHIAVE=" & KAll

            Dim DbCmd As New Odbc.OdbcCommand(Scrittura, DBData, DBDataTran)
            DbCmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DbCmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Fails unless exactly one header row matched KAll. The audit columns and the counter
            ' change together in the same statement.
            If DbCmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_AggiornaCalcoloVettore_" & KAll)
            End If

            'Ritorna valore
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Setta/Aggiorna la tabella login_dt_alllven_num
    ''' </summary>
    ''' <param name="NumeroAllestimentoVendita"></param>
    ''' <param name="AnnoContatore"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SettaContatoreNumeroAllestimentoVendita(ByVal NumeroAllestimentoVendita As String, ByVal AnnoContatore As Integer, ByVal listConfNumDoc As ArrayList) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            'Apre il DB
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            'Setta il contatore del numero allestimento
            If Not SettaContatoreNumeroAllestimentoVendita(DBData, DBDataTran, NumeroAllestimentoVendita, AnnoContatore, listConfNumDoc) Then
                ' Raised when the inner counter update fails, so the wrapper rolls back instead of
                ' committing.
                Throw New Exception("er_SettaContatoreNumeroAllestimentoVendita")
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If

            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Setta/Aggiorna la tabella login_dt_alllven_num
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="NumeroAllestimentoVendita"></param>
    ''' <param name="AnnoContatore"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SettaContatoreNumeroAllestimentoVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal NumeroAllestimentoVendita As String, ByVal AnnoContatore As Integer, ByVal listConfNumDoc As ArrayList) As Boolean
        Try
            ' All counter handling is delegated to FunzioniPegasoWeb.SettaContatoreNumeroDoc,
            ' built from the same Login. The number, year and numbering configuration list are
            ' passed through unchanged. This class adds only the logging and the conversion of a
            ' failure into False.
            Dim PWPegSicurezza As New FunzioniPegasoWeb(Login)

            'Setta il contatore del numero doc.
            If Not PWPegSicurezza.SettaContatoreNumeroDoc(DBdata, DBdataTran, NumeroAllestimentoVendita, AnnoContatore, listConfNumDoc) Then
                Throw New Exception("er_SettaContatoreNumeroDoc")
            End If

            'Ok
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sblocca il Contatore che é stato utilizzato nella sessione specificata
    ''' </summary>
    ''' <param name="SbloccaInteroLogin">Se True effettua lo sblocco della numerazione di tutte le sessioni relative al login per lo specifico programma singolo (Es. PBOrdineVELite o PWOrdineVEClassic)
    '''                                 Se False effettua lo sblocco della numerazione solo per la sessione specifica</param>
    ''' <param name="SessionID">è il SessionID relativo alla sessione associata al login corrente. Se vuoto viene passata la costante "SessionID"</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SbloccaContatore(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        ' When SessionID is omitted, the literal text SessionID is passed down, not an empty
        ' string.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            'Apre il DB
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            'Eseguo lo sblocco della numerazione...
            If Not SbloccaContatore(DBData, DBDataTran, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SbloccaContatore")
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)

            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Sblocca il Contatore che é stato utilizzato nella sessione specificata
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="SbloccaInteroLogin">Se True effettua lo sblocco della numerazione di tutte le sessioni relative al login per lo specifico programma singolo (Es. PBOrdineVELite o PWOrdineVEClassic)
    '''                                 Se False effettua lo sblocco della numerazione solo per la sessione specifica</param>
    ''' <param name="SessionID">è il SessionID relativo alla sessione associata al login corrente. Se vuoto viene passata la costante "SessionID"</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SbloccaContatore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            ' Unlocking is delegated to FunzioniPegasoWeb.SbloccaContatore with an empty final
            ' argument. SbloccaInteroLogin and SessionID are passed through unchanged.
            Dim Pegaso As New FunzioniPegasoWeb(Login)

            'Eseguo lo sblocco della numerazione...
            If Not Pegaso.SbloccaContatore(DBdata, DBdataTran, SbloccaInteroLogin, SessionID, "") Then
                Throw New Exception("er_SbloccaContatore")
            End If

            'Ok
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copia Allestimento, Testata, Righi e Riferimenti.
    ''' La copia sarà nello stesso Anno, Sessione di borsellino e programma del documento originale.
    ''' 
    ''' Note: i campi per cui la procedura salva un valore diverso rispetto all'originale sono:
    '''         Pwdata,
    '''         Pwdataultimaoperazione,
    '''         Pwoperazione,
    '''         Pwprogramma,
    '''         Pwtermid,
    '''         Pwutente,
    '''         Collisfusi,
    '''         Pallet,
    '''         Totalecolli,
    '''         Pesonetto,
    '''         Pesolordo,
    '''         Pesopallet,
    '''         Volumeeffettivo,
    '''         Palletteorici,
    '''         Pwnumerodoc,
    '''         Anno,
    '''         Bloccomov,
    '''         Pwdatadoc,
    '''         Annodoc
    ''' </summary>
    ''' <param name="KAllestimentoOri"></param>
    ''' <returns>Ritorna il nuovo KAllestimento</returns>
    ''' <remarks></remarks>
    Public Function CopiaAllestimento(ByVal NumeroAllestimento As String, ByVal KAllestimentoOri As Integer, ByVal Intestatario As String, ByVal Valuta As String, ByVal IndirizzoAlternativo As String, ByVal CausaleVendita As String, ByVal ModalitaPagamento As String, ByVal Magazzino As String, ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal DataConsegna As Integer, ByVal Vettore As String, ByVal TipoSped As String, ByVal ScontoPagamento As Decimal, ByVal DataOraSpedizione As Date,
                               ByVal DettagliRitiro As String, ByVal AspettoBeni1 As String, ByVal AspettoBeni2 As String, ByVal ColliSfusi As Decimal, ByVal Pallet As Decimal, ByVal TotaleColli As Decimal, ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal, ByVal PesoPallet As Decimal, ByVal VolumeEffettivo As Decimal, ByVal PalletTeorici As Integer, ByVal CalcolaDefaultBlocchi As Boolean, ByVal BlkDDTInFat As TelnoVan.TelnoVan.TipoBloccoMov) As Integer
        ' Runs the connection-taking CopiaAllestimento in one transaction of its own, so whatever
        ' the copy writes is committed together or rolled back together.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            'Apre il DB
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            'Esegue la copia del documento
            Dim RetKey As Integer = CopiaAllestimento(DBData, DBDataTran, NumeroAllestimento, KAllestimentoOri, Intestatario, Valuta, IndirizzoAlternativo, CausaleVendita, ModalitaPagamento, Magazzino, ModalitaConsegna, ModalitaSpedizione, DataConsegna, Vettore, TipoSped, ScontoPagamento, DataOraSpedizione, DettagliRitiro, AspettoBeni1, AspettoBeni2, ColliSfusi, Pallet, TotaleColli, PesoNetto, PesoLordo, PesoPallet, VolumeEffettivo, PalletTeorici, CalcolaDefaultBlocchi, BlkDDTInFat)
            ' A new key of zero or less is failure. The wrapper then rolls back and returns -1,
            ' whereas ArchiviaDocAllestimentoVendita signals failure with 0.
            If RetKey <= 0 Then
                Throw New Exception("er_CopiaAllestimento")
            End If

            DBDataTran.Commit()
            DBData.Close()

            'Ritorna il KAllestimento creato
            Return RetKey
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If

            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

End Class
