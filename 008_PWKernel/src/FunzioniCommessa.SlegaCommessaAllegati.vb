' Manages the detail tree, warehouse assignments, order links and attachments of a commessa, all
' stored in a company database reached over ODBC. Most operations come as a pair: a public
' overload opens its own connection and transaction, and an overload taking a connection and
' transaction does the work. The work overloads log errors through Utility.LogRecord and return
' False, Nothing or an "er_..." string instead of throwing. The connection-owning overload turns
' that result into an exception, so one catch block both rolls back and logs. Callers that pass
' their own transaction must commit or roll back based on the returned value.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniCommessa

    ''' <summary>
    ''' Deletes every descendant of ChiavePadre in the commessa, depth first, and leaves ChiavePadre
    ''' itself in place. A failing child logs inside its own call and returns False. Each parent
    ''' level then throws and logs again, so one failure can produce several log entries before
    ''' False reaches the caller, whose transaction must then be rolled back.
    ''' </summary>
    Private Function EliminaAlberoDettagliFigli(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Commessa As String, ByVal ChiavePadre As Integer) As Boolean
        Try
            ' Matches rows with no DITTA as well as rows of the current company, and only rows
            ' whose STATO is null or empty.
            Dim sSQL As String = "SELECT * FROM dt_commes_detail WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            ' A Nothing commessa becomes an empty string, and the code is trimmed and passed
            ' through Utility.ValidateString before it is placed in the query text.
            sSQL = sSQL & " AND CODICECOMMESSA = '" & Utility.ValidateString(If(Commessa, "").Trim, MatchType.Equal) & "'"
            sSQL = sSQL & " AND CHIAVEPADRE = " & ChiavePadre
            Dim comando As New Odbc.OdbcCommand(sSQL, DBData, DBDataTran)
            Dim dtaDettaglioCommessa As New Odbc.OdbcDataAdapter(comando)
            Dim dttDettaglioCommessa As New DataTable
            ' The whole child set is read into memory before anything is deleted, so the deletes
            ' inside the loop cannot change the rows being walked.
            dtaDettaglioCommessa.Fill(dttDettaglioCommessa)

            ' Example: A has children B and C, and B has child D. A call on A reads B and C. The
            ' call on B reads D, the call on D finds nothing, then D and B are deleted, and after
            ' that C is deleted, while A stays.
            For Each rwwDettaglio In dttDettaglioCommessa.Rows
                If Not EliminaAlberoDettagliFigli(DBData, DBDataTran, Commessa, rwwDettaglio.Item("CHIAVE")) Then Throw New Exception("er_EliminaAlberoDettagliFigli_" & rwwDettaglio.Item("CHIAVE"))
                If Not EliminaDettaglioRigaCommessa(DBData, DBDataTran, rwwDettaglio.Item("CHIAVE"), False) Then Throw New Exception("er_EliminaDettaglioRigaCommessa_" & rwwDettaglio.Item("CHIAVE"))
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses two connections to the same company database: DBData carries the transaction for all
    ''' detail-row writes, and dbDataRead has no transaction and is passed to the warehouse movement
    ''' insertion. The transaction is committed only when the work overload returns True, and any
    ''' other result rolls back the detail rows and movements written through DBData.
    ''' </summary>
    Public Function RidistribuzioneCYVINOR(ByVal Commessa As String, ByVal Data As Integer, ByVal ElencoMovimenti As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim dbDataRead As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            dbDataRead.ConnectionString = Login.DBAziendaString
            dbDataRead.Open()
            If Not RidistribuzioneCYVINOR(dbDataRead, DBData, DBDataTran, Commessa, Data, ElencoMovimenti) Then
                Throw New Exception("er_RidistribuzioneCYVINOR")
            End If
            DBDataTran.Commit()
            DBData.Close()
            dbDataRead.Close()
            Return True
        Catch ex As Exception
            ' DBDataTran is still Nothing only when the failure happened before BeginTransaction,
            ' for example while opening the connection.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If dbDataRead.State <> ConnectionState.Closed Then dbDataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works in three steps: find a row key of the commessa, then find or create its top-level
    ''' detail with product ASSDAMAGA, then, for each movement key in the comma-separated list, add
    ''' a child detail under it plus a linked warehouse movement for the available quantity.
    ''' </summary>
    Public Function RidistribuzioneCYVINOR(ByRef dbDataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Commessa As String, ByVal Data As Integer, ByVal ElencoMovimenti As String) As Boolean
        Try

            Dim sSQL As String
            'controllo che contenga una riga asseganzione da magazzino
            sSQL = "SELECT CHIAVE FROM dt_commes_rows WHERE CODICECOMMESSA=?"
            Dim comando As New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            comando.Parameters.AddWithValue("@CODICECOMMESSA", If(Commessa, ""))
            ' ExecuteScalar gives the first column of the first row. Appending "" turns Nothing or
            ' DBNull into an empty string, so a commessa with no rows yields an empty chiaveRiga
            ' instead of an error.
            Dim chiaveRiga As String = comando.ExecuteScalar & ""

            sSQL = "SELECT CHIAVE FROM dt_commes_detail WHERE CODICEPRODOTTO='ASSDAMAGA' AND CHIAVEPADRE ='' AND CODICECOMMESSA=?"
            comando = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            comando.Parameters.AddWithValue("@CODICECOMMESSA", If(Commessa, ""))
            ' ChiavePadre is inferred as Object because it holds either the key read here or the
            ' integer key returned by InserisciDettaglioRigaCommessa.
            Dim ChiavePadre = comando.ExecuteScalar
            ' Nothing means no matching row and DBNull means a null key; in both cases a new
            ' top-level ASSDAMAGA detail with quantity 1 and no parent is created.
            If ChiavePadre Is Nothing OrElse ChiavePadre Is DBNull.Value Then
                ChiavePadre = InserisciDettaglioRigaCommessa(DBdata, DBdataTran, Commessa, chiaveRiga, "", "ASSDAMAGA", 1, False, False, "")
                If Not (ChiavePadre > 0) Then Throw New Exception("er_inserisciASSEGNAZIONE_DA_MAGAZZINO")
            End If
            Dim Magazzino As New FunzioniMagazzino(Login)
            Dim MovimentoDisponibile As New FunzioniMagazzino.MovimentoDisponibilePerPrelievo
            Dim MagazzinoDisponibile As New FunzioniMagazzino.MovimentoMagazzino
            Dim ChiaveFiglio As Integer = 0
            Dim ChiaveMov As Integer = 0

            ' Each piece of the split is converted implicitly to Integer. A Nothing list, or a
            ' piece that is not a number (such as the empty piece from "" or "5,"), raises an
            ' error that is caught below, and the method returns False. The ASSDAMAGA parent may
            ' already be written at that point.
            For Each movimento As Integer In ElencoMovimenti.Split(",")
                ' The Integer is read as a Boolean, so only nonzero keys are processed; "12,0,15"
                ' handles 12 and 15 and skips 0.
                If movimento Then

                    ' The same movement key is read twice: once for the product and quantity
                    ' available for withdrawal, and once for the original movement's unit, price
                    ' and key.
                    MovimentoDisponibile = Magazzino.RecuperaMovimentoDispoinibilePerPrelievo(DBdata, DBdataTran, movimento)
                    MagazzinoDisponibile = Magazzino.RecuperaMovimentoMagazzino(DBdata, DBdataTran, movimento)

                    ' The new child sits under the ASSDAMAGA parent and carries the product and
                    ' the available quantity of the movement.
                    ChiaveFiglio = InserisciDettaglioRigaCommessa(DBdata, DBdataTran, Commessa, chiaveRiga, ChiavePadre, MovimentoDisponibile.Prodotto, MovimentoDisponibile.QuantitaDisponibile, False, False, "")

                    If Not ChiaveFiglio > 0 Then Throw New Exception("er_inserisciNuovoFiglio")
                    ' The same available quantity is also written as the child's InCommessa
                    ' quantity.
                    If Not ModificaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, ChiaveFiglio, TipoQuantitaInCommessa.InCommessa, MovimentoDisponibile.QuantitaDisponibile) Then Throw New Exception("er_ModificaQuantitaDettaglioRigaCommessa")
                    ' Records the assignment as a warehouse movement with causal behaviour
                    ' AssegnaMagaCYVINOR. The movement is tied back to the commessa, to the new
                    ' child detail (passed twice) and to the key of the original movement.
                    ChiaveMov = Magazzino.InserisciMovimentoMagazzinoConComportamentoCausale(dbDataRead, DBdata, DBdataTran, "01", MovimentoDisponibile.Prodotto, FunzioniMagazzino.ComportamentoCausale.AssegnaMagaCYVINOR _
                                                                                             , MagazzinoDisponibile.UnitaMisura, MovimentoDisponibile.QuantitaDisponibile, MagazzinoDisponibile.Prezzo,
                                                                                             Data, "", "", 0, 0, "", 0, TelnoVan.TelnoVan.TipoDDT.Nessuno, 0, 0, "", 0, TelnoVan.TelnoVan.TipoOrdine.Nessuno, 0, 0, TelnoVan.TelnoVan.TipoFattura.Nessuna, "", 0,
                                                                                             Commessa, ChiaveFiglio, MagazzinoDisponibile.Chiave, "", 0, 0, 0, 0, "", "", "", ChiaveFiglio)

                    ' One failed movement stops the loop. When the connection-owning overload is
                    ' the caller, the rollback also undoes the movements already processed in
                    ' earlier passes.
                    If Not ChiaveMov > 0 Then Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale")


                End If

            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the status string from the work overload. Anything other than exactly
    ''' "ok_slegalegamecommessa" becomes the exception message, which is logged and rolled back, and
    ''' the caller then receives "er_slegalegamecommessa".
    ''' </summary>
    Public Function SlegaCommessa(ByVal ChiaveOrdine As Integer, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, Optional ByVal ChiaveRiga As Integer = 0)
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            Dim retval As String = SlegaCommessa(DBData, DBDataTran, ChiaveOrdine, TipoOrdine, ChiaveRiga)
            If retval <> "ok_slegalegamecommessa" Then Throw New Exception(retval)
            DBDataTran.Commit()
            DBData.Close()
            Return retval
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return "er_slegalegamecommessa"
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()

        End Try
    End Function

    ''' <summary>
    ''' Gathers the order rows to process, then, for each row tied to a commessa, finds the requests
    ''' linked to it and unlinks the commessa detail from each one.
    ''' </summary>
    Public Function SlegaCommessa(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, Optional ByVal ChiaveRiga As Integer = 0)
        Try
            Dim FunzioniOrdiniAcquisto As New FunzioniOrdiniAcquisto(Login)
            Dim FunzioniOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Login)
            Dim funzioniOrdiniProduzione As New FunzioniOrdiniProduzione(Login)
            Dim FunzioniRichiesta As New FunzioniRichieste(Login)

            Dim ArrayRigheOrdine As New ArrayList
            Dim ArrayRichieste As ArrayList = Nothing

            ' A non-positive order key is rejected even when a specific row key is given.
            If ChiaveOrdine <= 0 Then Throw New Exception("er_chiaveordine")

            ' With a row key, only purchase and subcontracting orders load anything. Any other
            ' order type leaves the list empty and is rejected by the count check further down.
            If ChiaveRiga > 0 Then
                Select Case TipoOrdine
                    Case TelnoVan.TelnoVan.TipoOrdine.Acquisti
                        ArrayRigheOrdine.Add(FunzioniOrdiniAcquisto.RecuperaRigaOrdineAcquisto(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Html))
                        If Not ArrayRigheOrdine.Count > 0 Then Throw New Exception("er_RecuperaRigheOrdineAcquisto_" & ChiaveOrdine & "_" & ChiaveRiga)
                    Case TelnoVan.TelnoVan.TipoOrdine.ContoLavoro
                        ArrayRigheOrdine.Add(FunzioniOrdiniContoLavoro.RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveRiga, False, False, FunzioniCommenti.ModalitaRestituzioneNota.Html))
                        If Not ArrayRigheOrdine.Count > 0 Then Throw New Exception("er_RecuperaRigaOrdineContoLavoro_" & ChiaveOrdine & "_" & ChiaveRiga)
                End Select
            Else
                Select Case TipoOrdine
                    Case TelnoVan.TelnoVan.TipoOrdine.Acquisti
                        Dim OrdineAcquisti = FunzioniOrdiniAcquisto.RecuperaRigheOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "")
                        ' The row loaders signal failure with Nothing. An empty list passes here
                        ' but is stopped by the common count check below.
                        If OrdineAcquisti Is Nothing Then Throw New Exception("er_RecuperaRigheOrdineAcquisto_" & ChiaveOrdine)
                        ArrayRigheOrdine.AddRange(OrdineAcquisti)
                    Case TelnoVan.TelnoVan.TipoOrdine.ContoLavoro
                        Dim OrdineCdl = FunzioniOrdiniContoLavoro.RecuperaRigheOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine, False, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "")
                        If OrdineCdl Is Nothing Then Throw New Exception("er_RecuperaRigheOrdineContoLavoro_" & ChiaveOrdine)
                        ArrayRigheOrdine.AddRange(OrdineCdl)
                    Case TelnoVan.TelnoVan.TipoOrdine.Produzione
                        ' For production orders the order key is passed to the row lookup, which
                        ' yields a single row for the whole order.
                        ArrayRigheOrdine.Add(funzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBdata, DBdataTran, ChiaveOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html))
                        If Not ArrayRigheOrdine.Count > 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione_" & ChiaveOrdine)
                End Select
            End If

            ' TipoOrdine is concatenated as its numeric value, so an empty production lookup for
            ' order 7 with no row key reads like "er_RecuperaRigheOrdine_<type number>_7_0".
            If Not ArrayRigheOrdine.Count > 0 Then Throw New Exception("er_RecuperaRigheOrdine_" & TipoOrdine & "_" & ChiaveOrdine & "_" & ChiaveRiga)

            For Each rwwRigaOrdine In ArrayRigheOrdine
                ' ArrayList items are Object, so CodiceCommessa and Chiave are resolved by late
                ' binding at run time. Rows with an empty commessa code are skipped.
                If rwwRigaOrdine.CodiceCommessa <> "" Then
                    Dim ChiaveRigaOrdine As Integer = rwwRigaOrdine.Chiave
                    ' For production orders the links are looked up with row key 0, that is by
                    ' order key and type alone.
                    If TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Produzione Then
                        ChiaveRigaOrdine = 0
                    End If
                    ArrayRichieste = FunzioniRichiesta.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, ChiaveRigaOrdine, ChiaveOrdine, TipoOrdine)
                    If ArrayRichieste Is Nothing Then Throw New Exception("er_RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine_" & TipoOrdine & "_" & ChiaveOrdine & "_" & rwwRigaOrdine.Chiave)

                    ' Richiesta is declared without an initializer inside the loop body, so VB
                    ' keeps its value from the previous pass. The request is reloaded only when
                    ' the linked request key changes, and consecutive links to the same request
                    ' reuse the one already loaded.
                    For Each RigaRIchiestaOrdineLegame As FunzioniRichieste.RichiestaRigaOrdineLegame In ArrayRichieste
                        Dim Richiesta As FunzioniRichieste.Richiesta
                        If Not Richiesta.Chiave = RigaRIchiestaOrdineLegame.ChiaveRichiesta Then
                            Richiesta = FunzioniRichiesta.RecuperaRichiesta(DBdata, DBdataTran, RigaRIchiestaOrdineLegame.ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                            ' A non-positive key on the loaded request means it was not found.
                            If Not Richiesta.Chiave > 0 Then Throw New Exception("er_RecuperaRichiesta_" & RigaRIchiestaOrdineLegame.ChiaveRichiesta)
                        End If

                        ' Unlinks the commessa detail referenced by the request from that request;
                        ' a False result aborts the whole operation.
                        If Not SlegaDettaglioDaRichiesta(DBdata, DBdataTran, Richiesta.ChiaveDettaglioRigaCommessa, RigaRIchiestaOrdineLegame.ChiaveRichiesta, False, "", False, TelnoVan.TelnoVan.BooleanFilter.Tutti, TelnoVan.TelnoVan.BooleanFilter.Tutti) Then
                            Throw New Exception("er_SlegaLegameCommessa_" & Richiesta.ChiaveDettaglioRigaCommessa)
                        End If

                    Next


                End If

            Next

            Return "ok_slegalegamecommessa"
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_slegalegamecommessa"
        End Try
    End Function

    ''' <summary>
    ''' Copies the current reader row into an AllegatoCommessa. Any error while reading or assigning
    ''' a column is logged, and the method returns Nothing instead of a partly filled object.
    ''' </summary>
    Private Function RiempiStrutturaAllegatoCommessa(ByRef DBRead As Odbc.OdbcDataReader) As AllegatoCommessa
        Try
            Dim retval As New AllegatoCommessa
            retval.Chiave = DBRead.Item("CHIAVE")
            retval.Commessa = DBRead.Item("COMMESSA")
            retval.CodiceDocumento = DBRead.Item("CODICEDOCUMENTO")
            retval.Descrizione = DBRead.Item("DESCRIZIONE")
            retval.TipoDocumento = DBRead.Item("TIPODOCUMENTO")
            Return retval
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection without a transaction only for the duration of the read.
    ''' </summary>
    Public Function RecuperaAllegato(ByVal Chiave As Integer) As AllegatoCommessa
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim retval = RecuperaAllegato(DBData, Nothing, Chiave)
            DBData.Close()
            Return retval
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaAllegato(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As AllegatoCommessa
        Try
            Return RecuperaAllegato(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty AllegatoCommessa when no row matches and Nothing on error, so callers can
    ''' tell "not found" apart from a failure. If several rows matched, the last one read would be
    ''' the one returned.
    ''' </summary>
    Public Function RecuperaAllegato(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As AllegatoCommessa
        Try
            Dim retval As New AllegatoCommessa
            Dim sSQL As String = "SELECT * FROM dt_commes_all WHERE CHIAVE=" & Chiave
            Dim comando As Odbc.OdbcCommand = Nothing
            ' When a transaction is pending on the connection, the command must be enlisted in it,
            ' so both shapes are built.
            If DBdataTran Is Nothing Then
                comando = New Odbc.OdbcCommand(sSQL, DBdata)
            Else
                comando = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            Dim DBRead As Odbc.OdbcDataReader = comando.ExecuteReader()
            While DBRead.Read()
                retval = RiempiStrutturaAllegatoCommessa(DBRead)
            End While
            DBRead.Close()
            Return retval
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection without a transaction only for the duration of the read.
    ''' </summary>
    Public Function RecuperaAllegati(ByVal CodiceCommessa As String, Optional ByVal TipoDocumento As String = Nothing, Optional ByVal TipoImmagine As String = Nothing) As ArrayList
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim retval = RecuperaAllegati(DBData, CodiceCommessa, TipoDocumento, TipoImmagine)
            DBData.Close()
            Return retval
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaAllegati(ByRef DBdata As Odbc.OdbcConnection, ByVal CodiceCommessa As String, Optional ByVal TipoDocumento As String = Nothing, Optional ByVal TipoImmagine As String = Nothing) As ArrayList
        Try
            Return RecuperaAllegati(DBdata, Nothing, CodiceCommessa, TipoDocumento, TipoImmagine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists the attachments of a commessa for the current company. TIPODOCUMENTO filters only when
    ''' it is non-empty, while TIPOIMMAGINE filters whenever it is not Nothing, so an empty
    ''' TipoImmagine selects rows with TIPOIMMAGINE = ''.
    ''' </summary>
    Public Function RecuperaAllegati(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceCommessa As String, Optional ByVal TipoDocumento As String = Nothing, Optional ByVal TipoImmagine As String = Nothing) As ArrayList
        Try
            Dim retval As New ArrayList
            Dim sSQL As String = "SELECT * FROM dt_commes_all WHERE DITTA=? AND COMMESSA=?"
            If If(TipoDocumento, "") <> "" Then sSQL = sSQL & " AND TIPODOCUMENTO=?"
            If TipoImmagine IsNot Nothing Then sSQL = sSQL & " AND TIPOIMMAGINE=?"
            Dim comando As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                comando = New Odbc.OdbcCommand(sSQL, DBdata)
            Else
                comando = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            ' ODBC parameters bind by position to the "?" marks, so the parameters are added in
            ' the same order and under the same conditions as the clauses above; the names are not
            ' used for binding.
            comando.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            comando.Parameters.AddWithValue("@COMMESSA", If(CodiceCommessa, ""))
            If If(TipoDocumento, "") <> "" Then comando.Parameters.AddWithValue("@TIPODOCUMENTO", TipoDocumento)
            If TipoImmagine IsNot Nothing Then comando.Parameters.AddWithValue("@TIPOIMMAGINE", TipoImmagine)
            Dim DBRead As Odbc.OdbcDataReader = comando.ExecuteReader()
            While DBRead.Read()
                ' A row that fails mapping adds Nothing to the list instead of stopping the read.
                retval.Add(RiempiStrutturaAllegatoCommessa(DBRead))
            End While
            DBRead.Close()
            Return retval
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes to two databases, company and archive, each under its own transaction. DataDocumento
    ''' arrives as text and is converted implicitly to the Integer the work overload expects, so
    ''' non-numeric text fails and returns False.
    ''' </summary>
    Public Function InserisciAllegato(ByVal ChiaveCommessa As String, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String,
                                      ByVal DataDocumento As String, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Dim DBArchivio As New Odbc.OdbcConnection
        Dim DBArchivioTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction
            Dim retval As Boolean = InserisciAllegato(DBdata, DBdataTran, DBArchivio, DBArchivioTran, ChiaveCommessa, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento, OriginalUploadedFile, FileTemporaneo)
            If Not retval Then Throw New Exception("er_InserisciAllegatoCommessa")
            DBdataTran.Commit()
            ' Each transaction is set to Nothing right after its commit, so the catch block rolls
            ' back only what is still pending. If the archive commit fails, the company commit
            ' already made stays in place.
            DBdataTran = Nothing
            DBArchivioTran.Commit()
            DBArchivioTran = Nothing
            DBdata.Close()
            DBArchivio.Close()
            Return retval
        Catch ex As Exception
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
    ''' Checks that the commessa header exists, computes the next attachment key, derives the file
    ''' name and extension, stores the file through FunzioniDocumentale, and then inserts the
    ''' attachment row that points to the stored document.
    ''' </summary>
    Public Function InserisciAllegato(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction,
                                      ByVal ChiaveCommessa As String, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Boolean

        Try

            ' An empty Codice in the returned header is read as "commessa not found".
            If RecuperaTestataCommessa(DBdata, DBdataTran, ChiaveCommessa, False).Codice = "" Then Throw New Exception("er_TestataCommessa")
            Dim ChiaveAllegato As Integer = 1
            Dim sSQL As String = "SELECT MAX(CHIAVE) FROM dt_commes_all"
            Dim comando As New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            ' On an empty table MAX returns DBNull, which becomes "" here, so ChiaveAllegato stays
            ' 1. With a current maximum of 41 the new key is 42.
            Dim maxChiave As String = comando.ExecuteScalar & ""
            If maxChiave.Trim <> "" Then ChiaveAllegato = Integer.Parse(maxChiave) + 1
            Dim Documentale As New FunzioniDocumentale(Login)
            Dim filepath As String = If(OriginalUploadedFile, "")
            ' The extension is taken from the last dot, dot included. For "C:\doc\offerta.pdf"
            ' this gives ".pdf", passed on as "pdf". A name with no dot gets an empty
            ' extension.
            Dim ext As String = If(filepath.LastIndexOf(".") > filepath.LastIndexOf("\"), filepath.Substring(filepath.LastIndexOf("."), filepath.Length - filepath.LastIndexOf(".")), "")
            ' Takes the text after the last backslash. With no backslash, LastIndexOf returns -1,
            ' so the whole path is used, and "offerta.pdf" stays "offerta.pdf".
            Dim OrigName As String = filepath.ToString.Substring(filepath.LastIndexOf("\") + 1)
            ' FileTemporaneo arrives encrypted and is decrypted into the temporary file name
            ' handed to SalvaFile.
            Dim FileName As String = Utility.DecryptData(FileTemporaneo)
            ' The default description is used only for the stored document. The attachment row
            ' further down receives DescrizioneAllegato exactly as passed.
            Dim DescrizioneDoc As String = "Allegato Pratica"
            If If(DescrizioneAllegato, "").Trim <> "" Then DescrizioneDoc = DescrizioneAllegato
            ' SalvaFile returns the stored document's reference, which becomes the link in the
            ' attachment row. The extension is passed without its dot.
            Dim retSalvaFile As Long = Documentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, OrigName, FileName, 0, DescrizioneDoc, If(TipoDocumento, ""), NumeroDocumento, "COMMESSA", ChiaveCommessa,
                                                             Login.Utente, 0, ext.Replace(".", ""), DataDocumento, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, "", 0)
            ' A zero reference is treated as a failed save.
            If retSalvaFile = 0 Then Throw New Exception("er_SalvaFile")
            If Not InserisciRigaAllegato(DBdata, DBdataTran, ChiaveAllegato, ChiaveCommessa, retSalvaFile, DescrizioneAllegato, TipoDocumento) Then Throw New Exception("er_inserisciallegato")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try


    End Function

End Class
