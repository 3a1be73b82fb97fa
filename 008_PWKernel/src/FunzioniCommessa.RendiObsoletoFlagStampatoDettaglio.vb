' Maintains flags and derived values on job-order detail rows in dt_commes_detail and on their
' job-order header in dt_commes: usage checks, obsolete and deletion-needed flags, the printed
' flag with its upward propagation, the chain of product codes from a detail up to its job order,
' and the missing quantity. Public overloads without a transaction open their own connection on
' Login.DBAziendaString, start a transaction where they write, delegate to the overload that takes
' DBdata and DBdataTran, and then commit or roll back. The transactional overloads never commit or
' roll back themselves. They log through Utility.LogRecord and report failure by returning False,
' Errore, an empty string or -1, so the caller that owns the transaction decides what to undo.
' Flag updates aimed at one row by key require exactly one affected row.
Imports System.Collections.Specialized
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniCommessa

    ''' <summary>
    ''' Returns Successo as soon as any of the ten tracked quantities is nonzero, Fallimento when
    ''' all are zero, and Errore only if reading them throws. Negative quantities count as use too,
    ''' since the test is &lt;&gt; 0 rather than &gt; 0.
    ''' </summary>
    Public Function ControllaSeDettaglioUtilizzato(ByVal ObjDett As DettaglioRigaCommessa) As stResult

        Try

            'Controllo se è stato movimentato a magazzno
            If ObjDett.QuantitaInCommessa <> 0 Then Return stResult.Successo
            If ObjDett.QuantitaInOrdineAcquisto <> 0 Then Return stResult.Successo
            If ObjDett.QuantitaInOrdineAcquistoInTransito <> 0 Then Return stResult.Successo
            If ObjDett.QuantitaInOrdineContoLavoro <> 0 Then Return stResult.Successo
            If ObjDett.QuantitaInOrdineContoLavoroInTransito <> 0 Then Return stResult.Successo
            If ObjDett.QuantitaInAllestimento <> 0 Then Return stResult.Successo
            If ObjDett.QuantitaInLavorazione <> 0 Then Return stResult.Successo
            If ObjDett.QuantitaImpegnataPerContoLavoro <> 0 Then Return stResult.Successo
            If ObjDett.QuantitaImpegnataPerProduzione <> 0 Then Return stResult.Successo
            If ObjDett.QuantitaUtilizzata <> 0 Then Return stResult.Successo

            ' Reached only when every quantity is exactly zero, e.g. a detail with nothing
            ' ordered, reserved, in processing or consumed.
            Return stResult.Fallimento

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Errore

        End Try

    End Function

    ''' <summary>
    ''' Marks one detail row obsolete through Utility.SetFlag with the condition CHIAVE=&lt;key&gt;.
    ''' Any count other than one, including zero when the key does not exist, is logged and turned
    ''' into False without touching the caller's transaction, leaving any rollback to the owner of
    ''' DBdataTran.
    ''' </summary>
    Public Function RendiObsoletoDettaglioRigaCommessa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDettaglioRiga As Integer) As Boolean

        Dim numRecord As Integer

        Try

            ' Utility.SetFlag receives the WHERE part as a StringCollection of condition strings;
            ' here the key is written unquoted, while the deletion-flag methods below quote it.
            numRecord = Me.Utility.SetFlag(DBdata, DBdataTran, "dt_commes_detail", "true", "OBSOLETO", New StringCollection From {String.Concat("CHIAVE=", ChiaveDettaglioRiga)})
            If numRecord <> 1 Then Throw New Exception(String.Concat("er_RendiObsoletoDettaglioRigaCommessa_", ChiaveDettaglioRiga))

            'Restituisco il risultato
            Return True

        Catch ex As Exception
            'segnalo l'errore
            Me.Utility.LogRecord(ex, Me.Login.Utente)

            'si è verificato un errore
            Return False

        End Try

    End Function
    Public Function RendiObsoletoAlberoDettaglioRigaCommessa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ObjDett As DettaglioRigaCommessa) As Boolean

        Dim numRecord As Integer

        Try

            'rendo obsolete tutte le righe con lo stesso codice completo o in esso contenute
            numRecord = Me.ImpostaFlagConFiltro(DBdata, DBdataTran, "dt_commes_detail", "true", "OBSOLETO", "CODICECOMPLETO LIKE ?", String.Concat(ObjDett.CodiceCompleto, "%"))
            ' Marks the detail and its whole subtree obsolete in one UPDATE. The LIKE pattern is
            ' CodiceCompleto followed by %, so every row whose full code starts with it matches,
            ' e.g. "10-20" matches both "10-20" and "10-20-5". Unlike the single-row version, zero
            ' matched rows is accepted, and only a negative count is treated as an error.
            If numRecord < 0 Then Throw New Exception(String.Concat("er_RendiObsoletoAlberoDettaglioRigaCommessa_", ObjDett.Chiave))

            'Restituisco il risultato
            Return True

        Catch ex As Exception
            'segnalo l'errore
            Me.Utility.LogRecord(ex, Me.Login.Utente)

            'si è verificato un errore
            Return False

        End Try

    End Function
    ''' <summary>
    ''' Sets NECESSITAELIMINAZIONE on one detail and then raises COMPONENTIDAELIMINARE on the
    ''' job-order header that the detail belongs to, both inside the caller's transaction. If the
    ''' detail update does not hit exactly one row, the header is never touched and False is
    ''' returned.
    ''' </summary>
    Public Function SegnalaEliminazioneNecessaria(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDettaglioRiga As Integer) As Boolean

        Dim strSql As String
        Dim objOdbcCommand As OdbcCommand
        Dim numRecord As Integer

        Try

            numRecord = Me.Utility.SetFlag(DBdata, DBdataTran, "dt_commes_detail", "true", "NECESSITAELIMINAZIONE", New StringCollection From {String.Concat("CHIAVE='", ChiaveDettaglioRiga, "'")})
            If numRecord <> 1 Then Throw New Exception(String.Concat("er_SegnalaEliminazioneNecessaria_", ChiaveDettaglioRiga))

            'Cerco la commessa
            strSql = String.Concat("SELECT CODICECOMMESSA FROM dt_commes_detail WHERE CHIAVE=", ChiaveDettaglioRiga)
            objOdbcCommand = New OdbcCommand(strSql, DBdata, DBdataTran)
            Dim strCodiceCommessa As String
            ' Concatenating with "" turns a DBNull or Nothing scalar into an empty string, so a
            ' detail without a job-order code passes "" as the header filter value.
            strCodiceCommessa = objOdbcCommand.ExecuteScalar & ""

            ' The header is addressed by CODICE bound to the "?" marker; anything other than
            ' exactly one updated header row ends in False.
            numRecord = Me.ImpostaFlagConFiltro(DBdata, DBdataTran, "dt_commes", "true", "COMPONENTIDAELIMINARE", "CODICE=?", strCodiceCommessa)
            If numRecord <> 1 Then Throw New Exception(String.Concat("er_SegnalaEliminazioneNecessaria_Commessa_", strCodiceCommessa))

            Return True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False

        End Try

    End Function
    ''' <summary>
    ''' Reverses SegnalaEliminazioneNecessaria. It clears the detail's NECESSITAELIMINAZIONE, then
    ''' clears the header's COMPONENTIDAELIMINARE only if no other detail of the same job order
    ''' still has the flag set to 'true'. Because the detail's own flag is cleared first on the same
    ''' connection and transaction, the count no longer includes it. For example, with three flagged
    ''' details, clearing one leaves a count of 2 and the header flag stays; clearing the last gives
    ''' 0 and the header is reset.
    ''' </summary>
    Public Function CancellaEliminazioneNecessaria(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDettaglioRiga As Integer) As Boolean

        Dim strSql As String
        Dim objOdbcCommand As OdbcCommand
        Dim numRecord As Integer

        Try

            numRecord = Me.Utility.SetFlag(DBdata, DBdataTran, "dt_commes_detail", "false", "NECESSITAELIMINAZIONE", New StringCollection From {String.Concat("CHIAVE='", ChiaveDettaglioRiga, "'")})
            If numRecord <> 1 Then Throw New Exception(String.Concat("er_CancellaEliminazioneNecessaria_", ChiaveDettaglioRiga))

            'Cerco la commessa
            strSql = String.Concat("SELECT CODICECOMMESSA FROM dt_commes_detail WHERE CHIAVE=", ChiaveDettaglioRiga)
            objOdbcCommand = New OdbcCommand(strSql, DBdata, DBdataTran)
            Dim strCodiceCommessa As String
            strCodiceCommessa = objOdbcCommand.ExecuteScalar & ""

            'Cerco se ci sono altre righe con la stessa commessa che hanno necessità eliminazione
            strSql = "SELECT COUNT(*) FROM dt_commes_detail WHERE CODICECOMMESSA=? AND NECESSITAELIMINAZIONE='true'"
            objOdbcCommand = New OdbcCommand(strSql, DBdata, DBdataTran)
            ' ODBC binds parameters by position, so this single AddWithValue fills the one "?"
            ' whatever name it is given.
            objOdbcCommand.Parameters.AddWithValue("CODICECOMMESSA", strCodiceCommessa)
            If CInt(objOdbcCommand.ExecuteScalar) = 0 Then
                'Se non ce ne sono tolgo la bandiera
                numRecord = Me.ImpostaFlagConFiltro(DBdata, DBdataTran, "dt_commes", "false", "COMPONENTIDAELIMINARE", "CODICE=?", strCodiceCommessa)
                If numRecord <> 1 Then Throw New Exception(String.Concat("er_SegnalaEliminazioneNecessaria_Commessa_", strCodiceCommessa))
            End If

            Return True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Runs UPDATE &lt;Tabella&gt; SET &lt;Campo&gt;='&lt;Valore&gt;' WHERE &lt;Condizione&gt; on
    ''' the caller's connection and transaction and returns the affected row count. Tabella, Campo,
    ''' Valore and Condizione are placed directly in the SQL text, and Condizione is expected to
    ''' hold one "?" marker, which receives ValoreFiltro (Nothing becomes ""). There is no Try here,
    ''' so database errors propagate to the calling method's handler.
    ''' </summary>
    Private Function ImpostaFlagConFiltro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Tabella As String, ByVal Valore As String, ByVal Campo As String, ByVal Condizione As String, ByVal ValoreFiltro As String) As Integer

        Dim objOdbcCommand As New OdbcCommand(String.Concat("UPDATE ", Tabella, " SET ", Campo, "='", Valore, "' WHERE ", Condizione), DBdata, DBdataTran)
        objOdbcCommand.Parameters.AddWithValue("FILTRO", ValoreFiltro & "")
        Return objOdbcCommand.ExecuteNonQuery()

    End Function

    ''' <summary>
    ''' Standalone entry point that opens its own connection and transaction, builds the code chain
    ''' through the transactional overload, and commits. That overload catches its own errors and
    ''' blanks StringaCodici, so the Catch here only sees failures in opening, beginning or
    ''' committing, and it leaves StringaCodici as it was.
    ''' </summary>
    Public Sub EsplodiCodiceComponente(ByVal Chiave As String, ByRef StringaCodici As String)

        'Connessione al database dati
        Dim DBdata As New OdbcConnection()
        Dim tran As OdbcTransaction = Nothing

        Try

            'Procedo con l'apertura della connessione
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            'Apro la transazione che legherà tutte le operazioni di aggiornamento della commessa
            tran = DBdata.BeginTransaction

            EsplodiCodiceComponente(DBdata, tran, Chiave, StringaCodici)

            'Confermo le modifiche
            tran.Commit()

            'chiudo la connessione
            DBdata.Close()

        Catch ex As Exception

            'segnalo l'errore
            Me.Utility.LogRecord(ex, Me.Login.Utente)

            'Annullo le modifiche
            If tran IsNot Nothing Then tran.Rollback()

        Finally

            ' Closes the connection on every path where it is still open, including after a
            ' rollback.
            If DBdata.State = ConnectionState.Open Then DBdata.Close()

        End Try

    End Sub
    ''' <summary>
    ''' Runs the chain lookup on a connection that the caller has already opened; passing Nothing
    ''' makes the core overload build its command without a transaction.
    ''' </summary>
    Public Sub EsplodiCodiceComponente(ByRef DBdata As OdbcConnection, ByVal Chiave As String, ByRef StringaCodici As String)

        Try

            EsplodiCodiceComponente(DBdata, Nothing, Chiave, StringaCodici)

        Catch ex As Exception

            Me.Utility.LogRecord(ex, Me.Login.Utente)
            StringaCodici = ""

        End Try

    End Sub
    ''' <summary>
    ''' Builds the path from a detail up to its job order in StringaCodici by recursing on
    ''' CHIAVEPADRE. Each level prepends its CODICEPRODOTTO and a dash, and the topmost detail
    ''' (empty parent key) also prepends CODICECOMMESSA. Rows with STATO 'A' are treated as absent,
    ''' which ends the chain at that level without the job-order prefix.
    ''' </summary>
    Public Sub EsplodiCodiceComponente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As String, ByRef StringaCodici As String)

        Try

            Dim strSql As String
            strSql = "SELECT CODICEPRODOTTO,CHIAVEPADRE,CODICECOMMESSA FROM dt_commes_detail WHERE STATO <> 'A' AND CHIAVE = ?"
            Dim objOdbcCommand As OdbcCommand = Nothing
            ' Both wrapper overloads route here, and the command is bound to a transaction only
            ' when one was supplied.
            If DBdataTran Is Nothing Then
                objOdbcCommand = New OdbcCommand(strSql, DBdata)
            Else
                objOdbcCommand = New OdbcCommand(strSql, DBdata, DBdataTran)
            End If
            objOdbcCommand.Parameters.AddWithValue("CHIAVE", Chiave & "")

            Dim dtrLettore As OdbcDataReader
            dtrLettore = objOdbcCommand.ExecuteReader

            Dim arrCodici As New ArrayList, strCodicePadre As String = "", strChiavePadre As String = "", strCodiceCommessa As String = ""
            ' If several rows come back, the values of the last one read are kept; with no row,
            ' all three stay "" and nothing is prepended.
            While dtrLettore.Read
                strCodicePadre = dtrLettore("CODICEPRODOTTO") & ""
                strChiavePadre = dtrLettore("CHIAVEPADRE") & ""
                strCodiceCommessa = dtrLettore("CODICECOMMESSA") & ""
            End While
            dtrLettore.Close()

            If strCodicePadre <> "" Then

                ' Worked example with StringaCodici starting as "": detail 30 (product C, parent
                ' 20) gives "C-"; detail 20 (product B, parent 10) gives "B-C-"; detail 10
                ' (product A, no parent, job order J1) gives "A-B-C-" and then "J1-A-B-C-". The
                ' deepest call drops the trailing dash, giving "J1-A-B-C", and the shallower
                ' levels find no trailing dash and leave it unchanged.
                StringaCodici = strCodicePadre & "-" & StringaCodici
                If strChiavePadre <> "" Then
                    EsplodiCodiceComponente(DBdata, DBdataTran, strChiavePadre, StringaCodici)
                Else
                    StringaCodici = strCodiceCommessa & "-" & StringaCodici
                End If

            End If

            'Tolgo l'ultimo segno "-"
            If StringaCodici.EndsWith("-") Then StringaCodici = StringaCodici.Substring(0, StringaCodici.Length - 1)

        Catch ex As Exception

            Me.Utility.LogRecord(ex, Me.Login.Utente)
            ' StringaCodici is passed ByRef down the recursion, so blanking it at any depth also
            ' blanks the result seen by every shallower level.
            StringaCodici = ""

        End Try

    End Sub

    ''' <summary>
    ''' Standalone wrapper that opens its own connection and transaction. This way the detail's
    ''' STAMPATO flag and every FIGLISTAMPATI flag propagated from it are committed together, or all
    ''' rolled back when the core overload returns False or anything throws.
    ''' </summary>
    Public Function SettaFlagStampatoDettaglioRigaCommessa(ByVal Chiave As Integer, ByVal Stampato As Boolean) As Boolean

        'Connessione al database dati
        Dim DBdata As New OdbcConnection()
        Dim tran As OdbcTransaction = Nothing

        Try

            'Procedo con l'apertura della connessione
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            'Apro la transazione che legherà tutte le operazioni di aggiornamento della commessa
            tran = DBdata.BeginTransaction

            ' The core overload reports failure by returning False rather than throwing, so that
            ' result is turned into an exception here to reach the rollback.
            If Not Me.SettaFlagStampatoDettaglioRigaCommessa(DBdata, tran, Chiave, Stampato) Then Throw New Exception(String.Concat("er_SettaFlagStampatoDettaglioRigaCommessa_", Chiave))

            'Confermo le modifiche
            tran.Commit()

            'chiudo la connessione
            DBdata.Close()

            'confermo il risultato
            Return True

        Catch ex As Exception

            'segnalo l'errore
            Me.Utility.LogRecord(ex, Me.Login.Utente)

            'Annullo le modifiche
            If tran IsNot Nothing Then tran.Rollback()

            Return False

        Finally

            If DBdata.State = ConnectionState.Open Then DBdata.Close()

        End Try

    End Function
    ''' <summary>
    ''' Writes STAMPATO on one detail and then keeps its parent's printed-children flag in step.
    ''' Printing (True) sets the parent's flag only when every entry in the detail list fetched for
    ''' the same commessa, row and parent key is printed. Unprinting (False) clears the parent's
    ''' flag without any check. The parent is the job-order row for a top-level detail (empty
    ''' ChiavePadre) or the parent detail otherwise, whose update climbs further through
    ''' SettaFlagFigliStampatiDettaglioRigaCommessa.
    ''' </summary>
    Public Function SettaFlagStampatoDettaglioRigaCommessa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Stampato As Boolean) As Boolean

        Try

            Dim objCommessaDettaglio As DettaglioRigaCommessa = Me.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, Chiave)
            ' A detail that cannot be loaded comes back with Chiave <= 0 and aborts before
            ' anything is written.
            If objCommessaDettaglio.Chiave <= 0 Then Throw New Exception(String.Concat("er_RecuperaDettaglioRigaCommessa_", Chiave))

            'Setto il flag sulla riga
            Dim strWh As New StringCollection
            strWh.Add(String.Concat("CHIAVE=", Chiave))
            ' Boolean.ToString gives "True" or "False", which is lowercased to "true" or "false"
            ' as the text stored in the flag column.
            If Me.Utility.SetFlag(DBdata, DBdataTran, "dt_commes_detail", Stampato.ToString.ToLower, "STAMPATO", strWh) <> 1 Then Throw New Exception(String.Concat("er_SettaFlagStampatoDettaglioRigaCommessa_", Chiave))

            'Ora verifico se tutti i figli sono stamati
            If Stampato Then
                If (objCommessaDettaglio.ChiavePadre & "").Trim = "" Then
                    Dim tuttiStampati As Boolean = True
                    ' The sibling list is read through the same connection and transaction passed
                    ' in, so it can reflect the STAMPATO value just written above.
                    Dim arrDett As ArrayList = Me.RecuperaDettagliRigaCommessa(DBdata, DBdataTran, objCommessaDettaglio.CodiceCommessa, objCommessaDettaglio.ChiaveRigaCommessa, "", False)
                    For Each objDett As DettaglioRigaCommessa In arrDett
                        If objDett.Stampato = False Then
                            tuttiStampati = False
                            Exit For
                        End If
                    Next
                    ' An empty list also leaves tuttiStampati True, so the flag is then set.
                    If tuttiStampati Then
                        If Not Me.SettaFlagFigliStampatiRigaCommessa(DBdata, DBdataTran, objCommessaDettaglio.ChiaveRigaCommessa, Stampato) Then Throw New Exception(String.Concat("er_SettaFlagFigliStampatiRigaCommessa_", objCommessaDettaglio.ChiaveRigaCommessa))
                    End If
                Else
                    Dim tuttiStampati As Boolean = True
                    ' For a child detail the list is filtered by its own ChiavePadre, so only
                    ' siblings under the same parent decide.
                    Dim arrDett As ArrayList = Me.RecuperaDettagliRigaCommessa(DBdata, DBdataTran, objCommessaDettaglio.CodiceCommessa, objCommessaDettaglio.ChiaveRigaCommessa, objCommessaDettaglio.ChiavePadre, False)
                    For Each objDett As DettaglioRigaCommessa In arrDett
                        If objDett.Stampato = False Then
                            tuttiStampati = False
                            Exit For
                        End If
                    Next
                    If tuttiStampati Then
                        ' ChiavePadre is converted to Integer here; a non-numeric value throws,
                        ' and the method returns False.
                        If Not Me.SettaFlagFigliStampatiDettaglioRigaCommessa(DBdata, DBdataTran, CType(objCommessaDettaglio.ChiavePadre, Integer), Stampato) Then Throw New Exception(String.Concat("er_SettaFlagFigliStampatiDettaglioRigaCommessa_", objCommessaDettaglio.ChiavePadre))
                    End If
                End If
            Else
                If (objCommessaDettaglio.ChiavePadre & "").Trim = "" Then
                    If Not Me.SettaFlagFigliStampatiRigaCommessa(DBdata, DBdataTran, objCommessaDettaglio.ChiaveRigaCommessa, Stampato) Then Throw New Exception(String.Concat("er_SettaFlagFigliStampatiRigaCommessa_", objCommessaDettaglio.ChiaveRigaCommessa))
                Else
                    If Not Me.SettaFlagFigliStampatiDettaglioRigaCommessa(DBdata, DBdataTran, CType(objCommessaDettaglio.ChiavePadre, Integer), Stampato) Then Throw New Exception(String.Concat("er_SettaFlagFigliStampatiDettaglioRigaCommessa_", objCommessaDettaglio.ChiavePadre))
                End If
            End If

            'confermo il risultato
            Return True

        Catch ex As Exception

            'segnalo l'errore
            Me.Utility.LogRecord(ex, Me.Login.Utente)

            Return False

        End Try

    End Function
    ''' <summary>
    ''' Same pattern one level up. It writes FIGLISTAMPATI on the given detail, then checks the
    ''' STAMPATO flags of that detail's siblings (same commessa, row and parent key) to decide
    ''' whether to set its own parent's FIGLISTAMPATI, recursing until a top-level detail hands over
    ''' to SettaFlagFigliStampatiRigaCommessa. With False the clearing runs straight up the chain
    ''' without checks; e.g. unprinting a grandchild clears FIGLISTAMPATI on its parent, its
    ''' grandparent and then the job-order row.
    ''' </summary>
    Private Function SettaFlagFigliStampatiDettaglioRigaCommessa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Stampato As Boolean) As Boolean

        Try

            Dim objCommessaDettaglio As DettaglioRigaCommessa = Me.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, Chiave)
            ' Unlike the public overload, the error text here carries no key.
            If objCommessaDettaglio.Chiave <= 0 Then Throw New Exception(String.Concat("er_RecuperaDettaglioRigaCommessa"))

            'Setto il flag sulla riga
            Dim strWh As New StringCollection
            strWh.Add(String.Concat("CHIAVE=", Chiave))
            If Me.Utility.SetFlag(DBdata, DBdataTran, "dt_commes_detail", Stampato.ToString.ToLower, "FIGLISTAMPATI", strWh) <> 1 Then Throw New Exception(String.Concat("er_SettaFlagFigliStampatiDettaglioRigaCommessa_", Chiave))

            'Ora verifico se tutti i figli sono stamati
            If Stampato Then
                If (objCommessaDettaglio.ChiavePadre & "").Trim = "" Then
                    Dim tuttiStampati As Boolean = True
                    Dim arrDett As ArrayList = Me.RecuperaDettagliRigaCommessa(DBdata, DBdataTran, objCommessaDettaglio.CodiceCommessa, objCommessaDettaglio.ChiaveRigaCommessa, "", False)
                    For Each objDett As DettaglioRigaCommessa In arrDett
                        If objDett.Stampato = False Then
                            tuttiStampati = False
                            Exit For
                        End If
                    Next
                    If tuttiStampati Then
                        If Not Me.SettaFlagFigliStampatiRigaCommessa(DBdata, DBdataTran, objCommessaDettaglio.ChiaveRigaCommessa, Stampato) Then Throw New Exception(String.Concat("er_SettaFlagFigliStampatiRigaCommessa_", objCommessaDettaglio.ChiaveRigaCommessa))
                    End If
                Else
                    Dim tuttiStampati As Boolean = True
                    Dim arrDett As ArrayList = Me.RecuperaDettagliRigaCommessa(DBdata, DBdataTran, objCommessaDettaglio.CodiceCommessa, objCommessaDettaglio.ChiaveRigaCommessa, objCommessaDettaglio.ChiavePadre, False)
                    For Each objDett As DettaglioRigaCommessa In arrDett
                        If objDett.Stampato = False Then
                            tuttiStampati = False
                            Exit For
                        End If
                    Next
                    If tuttiStampati Then
                        If Not Me.SettaFlagFigliStampatiDettaglioRigaCommessa(DBdata, DBdataTran, CType(objCommessaDettaglio.ChiavePadre, Integer), Stampato) Then Throw New Exception(String.Concat("er_SettaFlagFigliStampatiDettaglioRigaCommessa_", objCommessaDettaglio.ChiavePadre))
                    End If
                End If
            Else
                If (objCommessaDettaglio.ChiavePadre & "").Trim = "" Then
                    If Not Me.SettaFlagFigliStampatiRigaCommessa(DBdata, DBdataTran, objCommessaDettaglio.ChiaveRigaCommessa, Stampato) Then Throw New Exception(String.Concat("er_SettaFlagFigliStampatiRigaCommessa_", objCommessaDettaglio.ChiaveRigaCommessa))
                Else
                    If Not Me.SettaFlagFigliStampatiDettaglioRigaCommessa(DBdata, DBdataTran, CType(objCommessaDettaglio.ChiavePadre, Integer), Stampato) Then Throw New Exception(String.Concat("er_SettaFlagFigliStampatiDettaglioRigaCommessa_", objCommessaDettaglio.ChiavePadre))
                End If
            End If

            'confermo il risultato
            Return True

        Catch ex As Exception

            'segnalo l'errore
            Me.Utility.LogRecord(ex, Me.Login.Utente)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Standalone entry that opens a connection without a transaction and always includes reserved
    ''' quantities. A result of -1 from the inner overloads follows their logged errors; here it is
    ''' raised again with the key, logged, and returned as -1.
    ''' </summary>
    Public Function CalcolaQtaMancanteSuDettaglioRigaCommessa(ByVal ChiaveDettaglio As Integer) As Decimal

        Dim DBdata As New OdbcConnection()

        Try

            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            Dim toReturn As Decimal
            toReturn = Me.CalcolaQtaMancanteSuDettaglioRigaCommessa(DBdata, Nothing, ChiaveDettaglio, True)
            If toReturn = -1 Then Throw New Exception(String.Concat("er_CalcolaQtaMancanteSuDettaglioRigaCommessa_", ChiaveDettaglio))

            DBdata.Close()

            Return toReturn

        Catch ex As Exception

            'segnalo l'errore
            Me.Utility.LogRecord(ex, Me.Login.Utente)

            Return -1

        Finally
            ' Closes on any state other than Closed, e.g. when an error occurred after Open.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function
    ''' <summary>
    ''' Forwards to the transactional overload with no transaction, passing IncludiPrenotata through
    ''' (default True).
    ''' </summary>
    Public Function CalcolaQtaMancanteSuDettaglioRigaCommessa(ByRef DBData As OdbcConnection, ByVal ChiaveDettaglio As Integer, Optional ByVal IncludiPrenotata As Boolean = True) As Decimal

        Try

            Return Me.CalcolaQtaMancanteSuDettaglioRigaCommessa(DBData, Nothing, ChiaveDettaglio, IncludiPrenotata)

        Catch ex As Exception

            'segnalo l'errore
            Me.Utility.LogRecord(ex, Me.Login.Utente)

            Return -1

        End Try

    End Function
    ''' <summary>
    ''' Loads the detail by key within the caller's transaction and hands it to the object overload;
    ''' a detail that cannot be loaded (Chiave &lt;= 0) yields -1 after logging.
    ''' </summary>
    Public Function CalcolaQtaMancanteSuDettaglioRigaCommessa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveDettaglio As Integer, Optional ByVal IncludiPrenotata As Boolean = True) As Decimal

        Try

            Dim objDett As DettaglioRigaCommessa = Me.RecuperaDettaglioRigaCommessa(DBData, DBDataTran, ChiaveDettaglio)
            If objDett.Chiave <= 0 Then Throw New Exception(String.Concat("er_RecuperaDettaglioRigaCommessa_", ChiaveDettaglio))

            Return Me.CalcolaQtaMancanteSuDettaglioRigaCommessa(objDett, IncludiPrenotata)

        Catch ex As Exception

            'segnalo l'errore
            Me.Utility.LogRecord(ex, Me.Login.Utente)

            Return -1

        End Try

    End Function
    ''' <summary>
    ''' Example with COMMESSE_CYVINOR off and Stazione False: Quantita 100 − InCommessa 30 −
    ''' QtaEreditata 10 − QtaEreditataAcq 5 − InAllestimento 15 = 40. With QtaPrenotata 8 and
    ''' QtaPrenotataEreditata 2, the result is 30. The result is negative when more is covered than
    ''' required.
    ''' </summary>
    Public Function CalcolaQtaMancanteSuDettaglioRigaCommessa(ByVal ObjDett As DettaglioRigaCommessa, Optional ByVal IncludiPrenotata As Boolean = True) As Decimal

        Try

            Dim QtaImpegnataPerProduzione As Decimal = 0
            ' When the company parameter COMMESSE_CYVINOR is present, non-blank and parses as
            ' True, quantities already on purchase and subcontract orders (including those in
            ' transit) and in processing also count as covering the need. For example, 5 + 0 + 3 +
            ' 0 + 2 means 10 more is subtracted. Otherwise the term stays 0. A value that
            ' Boolean.Parse rejects throws, and the method returns -1.
            If Login.ParametriAziendali.ContainsKey("COMMESSE_CYVINOR") AndAlso (Login.ParametriAziendali.Item("COMMESSE_CYVINOR") & "").Trim <> "" AndAlso Boolean.Parse((Login.ParametriAziendali("COMMESSE_CYVINOR") & "").Trim()) Then QtaImpegnataPerProduzione = +ObjDett.QuantitaInOrdineAcquisto + ObjDett.QuantitaInOrdineAcquistoInTransito + ObjDett.QuantitaInOrdineContoLavoro + ObjDett.QuantitaInOrdineContoLavoroInTransito + ObjDett.QuantitaInLavorazione

            Dim QtaMancante As Decimal = 0
            ' For a station detail only job-order and used quantities count: Quantita 100,
            ' InCommessa 30 and Utilizzata 20 leave 50, while the parameter term, inherited
            ' quantities and QuantitaInAllestimento are ignored.
            If ObjDett.Stazione Then
                QtaMancante = ObjDett.Quantita - ObjDett.QuantitaInCommessa - ObjDett.QuantitaUtilizzata
            Else
                'Per quanto riguarda prenotata devo solo impegnare prenotata, senza sottrarre la prenotata e 
                'prenotata ereditata perchè ciano già sottratte nella formula
                QtaMancante = ObjDett.Quantita - ObjDett.QuantitaInCommessa - CDbl(QtaImpegnataPerProduzione) - ObjDett.QtaEreditata - ObjDett.QtaEreditataAcq - ObjDett.QuantitaInAllestimento
            End If
            ' Reservations are subtracted in both branches when requested. Continuing the station
            ' example, QtaPrenotata 8 and QtaPrenotataEreditata 2 bring 50 down to 40. Callers
            ' passing False get the shortfall before reservations.
            If IncludiPrenotata Then QtaMancante = QtaMancante - ObjDett.QtaPrenotata - ObjDett.QtaPrenotataEreditata

            Return QtaMancante

        Catch ex As Exception

            'segnalo l'errore
            Me.Utility.LogRecord(ex, Me.Login.Utente)

            Return -1

        End Try

    End Function

End Class
