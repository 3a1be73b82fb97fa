' Reads, relinks and updates purchase order rows and heads in dt_ordacq_rows and dt_ordacq_head,
' and runs the pre-checks ("blocchi") that decide whether an order action may go ahead. Each
' update operation comes in a pair: a public overload opens its own connection from
' Login.DBAziendaString, begins a transaction and delegates to an overload taking connection and
' transaction, committing only when the inner call returns True. The inner overloads never throw;
' they log through Utility.LogRecord and report failure as False or Nothing, so the caller owns
' commit or rollback. The block checks fill a Hashtable keyed by TipoBloccoMov, and a later check
' runs only while the Riga and ErrDati entries are still empty.
Imports TelnoVan.TelnoVan
Imports System.Web
Partial Public Class FunzioniOrdiniAcquisto

#Region "Evasione programma"

    ''' <summary>
    ''' Loads every row of dt_ordacq_rows whose origin keys match both arguments and turns each
    ''' DataRow into the structure built by RiempiStrutturaRigaOrdineAcquisto. If no rows match, the
    ''' result is an empty ArrayList; Nothing is returned only when something failed, so callers
    ''' must tell these two apart.
    ''' </summary>
    Public Function RecuperaRigheOrdineAcquistoDaProgramma(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                                           ByVal ChiaveOrdPrgOri As Integer, ByVal ChiaveRigaPrgOri As Integer, Optional ByVal RecuperaNote As Boolean = False, _
                                                           Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As ArrayList
        Try
            Dim Righe As New ArrayList

            ' Both keys are Integers, so they are concatenated as numbers, e.g. ChiaveRigaPrgOri
            ' 12 and ChiaveOrdPrgOri 5 give "... WHERE CHIAVERIGAPRGORI=12 AND CHIAVEORDPRGORI=5".
            Dim SQLRighe As String = "SELECT * FROM dt_ordacq_rows WHERE CHIAVERIGAPRGORI=" & ChiaveRigaPrgOri & " AND CHIAVEORDPRGORI=" & ChiaveOrdPrgOri
            Dim cmd As System.Data.Odbc.OdbcCommand
            ' When the connection has a pending local transaction, ADO.NET refuses to execute a
            ' command that is not enlisted in it, so the command is bound to DBdataTran whenever
            ' one is passed.
            If Not DBdataTran Is Nothing Then
                cmd = New System.Data.Odbc.OdbcCommand(SQLRighe, DBdata, DBdataTran)
            Else
                cmd = New System.Data.Odbc.OdbcCommand(SQLRighe, DBdata)
            End If

            Dim da As New System.Data.Odbc.OdbcDataAdapter(cmd)
            Dim Rowsdt1 As New DataTable
            da.Fill(Rowsdt1)

            For Each RigaRow As Object In Rowsdt1.Rows
                Dim NoteRiga As ArrayList = Nothing
                ' Notes are fetched only on request, with one extra lookup per row; otherwise
                ' NoteRiga stays Nothing and is handed to the structure builder as such.
                If RecuperaNote Then
                    NoteRiga = RecuperaNoteRigaOrdine(DBdata, DBdataTran, RigaRow("CHIAVE"), ModalitaRecuperaNote)
                End If
                Righe.Add(RiempiStrutturaRigaOrdineAcquisto(RigaRow, NoteRiga))
            Next
            RecuperaRigheOrdineAcquistoDaProgramma = Righe
        Catch ex As Exception
            ' Any failure, including one inside a note lookup or the row builder, discards the
            ' partial list.
            Utility.LogRecord(ex, Me.Login.Utente)
            RecuperaRigheOrdineAcquistoDaProgramma = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the programme quantity refresh in its own transaction; only ChiaveRigaPrg is forwarded
    ''' to the inner overload.
    ''' </summary>
    Public Function AggiornaQuantitaProgrammaDaOrdine(ByVal ChiaveRiga As Integer, _
                                                      ByVal ChiaveRigaPrg As Integer) As Boolean
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' A False result is turned into an exception so that it reaches the same rollback path
            ' as a real error.
            If Not AggiornaQuantitaProgrammaDaOrdine(DBData, DBDataTran, ChiaveRigaPrg) Then
                Throw New Exception("Er_AggiornaQuantitaProgrammaDaOrdine")
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' DBDataTran is still Nothing when Open or BeginTransaction failed, so rollback is
            ' attempted only once a transaction exists.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            ' The connection is already Closed after a successful commit, so this only closes it
            ' when an exception left it open.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Refreshes the progress of the programme row by calling aggAvanzBolleRigaOrdAcq with the flag
    ''' set to True, inside the caller's transaction; a failure is logged with the row key and
    ''' returned as False, leaving commit or rollback to the caller.
    ''' </summary>
    Public Function AggiornaQuantitaProgrammaDaOrdine(ByRef DBdata As System.Data.Odbc.OdbcConnection, _
                                                      ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                                      ByVal ChiaveRigaPrg As Integer) As Boolean
        Try
            If Not aggAvanzBolleRigaOrdAcq(DBdata, DBdataTran, ChiaveRigaPrg, True) Then
                Throw New Exception("Er_aggAvanzBolleRigaOrdAcq_" & ChiaveRigaPrg)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same open, transact, delegate and commit pattern as the other wrappers, around the relinking
    ''' of one order row.
    ''' </summary>
    Public Function AggiornaRigaOrdineAcquistoChiaviProgramma(ByVal ChiaveRiga As Integer, _
                                                          ByVal ChiaveProgrammaAcquisti As Integer, _
                                                          ByVal ChiaveRigaProgrammaAcquisti As Integer) As Boolean
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            Dim result As Boolean = AggiornaRigaOrdineAcquistoChiaviProgramma(DBData, DBDataTran, ChiaveRiga, ChiaveProgrammaAcquisti, ChiaveRigaProgrammaAcquisti)
            If Not result Then
                Throw New Exception("Er_AggiornaRigaOrdineAcquistoChiaviProgramma")
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Points one order row at a programme and a programme row by writing CHIAVEORDPRGORI and
    ''' CHIAVERIGAPRGORI, the same columns RecuperaRigheOrdineAcquistoDaProgramma filters on.
    ''' Example: ChiaveRiga 40, programme 7, programme row 3 gives "UPDATE dt_ordacq_rows SET
    ''' CHIAVEORDPRGORI=7, CHIAVERIGAPRGORI=3 WHERE CHIAVE=40", after which that row is returned by
    ''' a lookup for the pair 7 and 3.
    ''' </summary>
    Public Function AggiornaRigaOrdineAcquistoChiaviProgramma(ByRef DBdata As System.Data.Odbc.OdbcConnection, _
                                                              ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                                              ByVal ChiaveRiga As Integer, _
                                                              ByVal ChiaveProgrammaAcquisti As Integer, _
                                                              ByVal ChiaveRigaProgrammaAcquisti As Integer) As Boolean
        Try
            Dim sql As String = "UPDATE dt_ordacq_rows SET"
            sql = sql & " CHIAVEORDPRGORI=" & ChiaveProgrammaAcquisti & ","
            sql = sql & " CHIAVERIGAPRGORI=" & ChiaveRigaProgrammaAcquisti
            sql = sql & " WHERE CHIAVE=" & ChiaveRiga

            Dim cmd As New System.Data.Odbc.OdbcCommand
            ' Unlike the preparation update, this method also works without a transaction, in
            ' which case the update stands as soon as it executes.
            If DBdataTran Is Nothing Then
                cmd = New System.Data.Odbc.OdbcCommand(sql, DBdata)
            Else
                cmd = New System.Data.Odbc.OdbcCommand(sql, DBdata, DBdataTran)
            End If

            Dim nRec As Integer = cmd.ExecuteNonQuery
            ' Exactly one row must change: 0 means the key does not exist, and any other count is
            ' also treated as failure, so the caller rolls back.
            If nRec <> 1 Then
                Throw New Exception()
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Preparazione"


    ''' <summary>
    ''' Marks an order as prepared inside its own transaction, using the same commit-on-True and
    ''' rollback-on-failure pattern.
    ''' </summary>
    Public Function ModificaPreparazioneOrdineAcquisto(ByVal ChiaveOrdine As Integer, ByVal Utente As String, ByVal Data As Integer) As Boolean
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not ModificaPreparazioneOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine, Utente, Data) Then
                Throw New Exception("er_ModificaPreparazioneOrdineAcquisto")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Stamps the order head as prepared: PWDATA takes the database's current timestamp, PWUTENTE
    ''' and PWPROGRAMMA come from the login, STAMPATO is reset to No, and the preparer and
    ''' preparation value are stored. The command is always built with DBdataTran, so this overload
    ''' is meant to run inside the caller's transaction.
    ''' </summary>
    Public Function ModificaPreparazioneOrdineAcquisto(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal Utente As String, ByVal Data As Integer) As Boolean
        Try
            Dim sql As String = "UPDATE dt_ordacq_head SET"
            sql = sql + " PWDATA=CURRENT_TIMESTAMP,"
            ' ODBC binds "?" placeholders by position, not by name, so the AddWithValue calls
            ' below must stay in the same order as these markers: PWUTENTE, PWPROGRAMMA, then
            ' PREPARATOUSER.
            sql = sql & " PWUTENTE=?,"
            sql = sql & " PWPROGRAMMA=?,"
            sql = sql & " STAMPATO=" & SiNoEnum.No & ","
            sql = sql & " PREPARATOUSER=?,"
            ' Data and ChiaveOrdine are written as numeric literals, while the text fields go
            ' through parameters.
            sql = sql & " PREPARATODATA=" & Data
            sql = sql & " WHERE CHIAVE=" & ChiaveOrdine

            Dim cmd As New System.Data.Odbc.OdbcCommand(sql, DBdata, DBdataTran)
            ' Concatenating with "" turns a Nothing string into an empty string, so no parameter
            ' ever receives Nothing.
            cmd.Parameters.AddWithValue("@PWUTENTE", Me.Login.Utente & "")
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", Me.Login.ApplicazioneDelTab & "")
            cmd.Parameters.AddWithValue("@PREPARATOUSER", Utente & "")
            Dim nRec As Integer = cmd.ExecuteNonQuery
            ' The update must touch exactly one head; the order key is appended to the message so
            ' the log shows which order failed.
            If nRec <> 1 Then
                Throw New Exception("er_ModificaPreparazioneOrdineAcquisto_" & ChiaveOrdine)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Controlli di Blocco"

    ''' <summary>
    ''' Runs the block checks on a connection of its own without a transaction. If opening the
    ''' connection fails, the returned Hashtable is empty and does not even contain the four
    ''' TipoBloccoMov keys.
    ''' </summary>
    Public Function ControllaBlocchi(ByVal Azione As String, ByVal Elemento As String, ByVal DataOrdine As Integer, ByVal Prodotto As String, ByVal ChiaveRiga As String, ByVal ListaChiaviRighe As String, ByVal ListaChiaviRigheOrdVen As String, ByVal ChiaveTestataOrdine As Integer, ByVal ReqTipoRiga As String) As Hashtable
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim ElBlocchi As Hashtable = New Hashtable
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            ' The transaction is always Nothing here, so every check reads outside any
            ' transaction.
            Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
            ElBlocchi = ControllaBlocchi(DBData, DBDataTran, Azione, Elemento, DataOrdine, Prodotto, ChiaveRiga, ListaChiaviRighe, ListaChiaviRigheOrdVen, ChiaveTestataOrdine, ReqTipoRiga)
            DBData.Close()
            ControllaBlocchi = ElBlocchi
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            ControllaBlocchi = ElBlocchi
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection but no transaction; it forwards Nothing as
    ''' the transaction.
    ''' </summary>
    Public Function ControllaBlocchi(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal Azione As String, ByVal Elemento As String, ByVal DataOrdine As Integer, ByVal Prodotto As String, ByVal ChiaveRiga As String, ByVal ListaChiaviRighe As String, ByVal ListaChiaviRigheOrdVen As String, ByVal ChiaveTestataOrdine As Integer, ByVal ReqTipoRiga As String) As Hashtable

        Dim ris As New Hashtable
        Try
            ris = ControllaBlocchi(DBData, Nothing, Azione, Elemento, DataOrdine, Prodotto, ChiaveRiga, ListaChiaviRighe, ListaChiaviRigheOrdVen, ChiaveTestataOrdine, ReqTipoRiga)
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return ris
        End Try

    End Function
    ''' <summary>
    ''' Azione chooses which checks run and in what order; each helper adds its messages to the
    ''' buckets in ElBlocchi. An Azione that matches no Case returns the four buckets empty, meaning
    ''' nothing blocks the action. Entries under Testata or Nessuno do not stop the sequence; only
    ''' Riga and ErrDati do.
    ''' </summary>
    Public Function ControllaBlocchi(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal Azione As String, ByVal Elemento As String, ByVal DataOrdine As Integer, ByVal Prodotto As String, ByVal ChiaveRiga As String, ByVal ListaChiaviRighe As String, ByVal ListaChiaviRigheOrdVen As String, ByVal ChiaveTestataOrdine As Integer, ByVal ReqTipoRiga As String) As Hashtable
        Dim TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo
        Dim ElBlocchi As Hashtable = New Hashtable
        Try
            Dim PWB As FunzioniPegasoWeb = New FunzioniPegasoWeb(Me.Login)

            'creo l'elenco degli errori/blocchi
            ElBlocchi.Add(TipoBloccoMov.Nessuno, New Hashtable)
            ' All four keys are created before any check because the gates below read
            ' ElBlocchi(...).Count late-bound, and a missing key would yield Nothing and throw.
            ElBlocchi.Add(TipoBloccoMov.Testata, New Hashtable)
            ElBlocchi.Add(TipoBloccoMov.Riga, New Hashtable)
            ElBlocchi.Add(TipoBloccoMov.ErrDati, New Hashtable)

            Select Case Azione

                ' New transit rows need only the element check at the transit position.
                Case "nuoverigheordineintransito"
                    ControllaBlocchi_Elemento(DBData, DBDataTran, ElBlocchi, FunzioniPegasoWeb.BloccoMov_Funzione.OrdAcq, FunzioniOrdiniAcquisto.PosizioneRiga.Transito, Elemento, 0, 0)

                Case "trasformarigheordineintransito"
                    ControllaBlocchi_Elemento(DBData, DBDataTran, ElBlocchi, FunzioniPegasoWeb.BloccoMov_Funzione.OrdAcq, FunzioniOrdiniAcquisto.PosizioneRiga.Transito, Elemento, 0, 0)

                    ' Product uniqueness and value checks run only when the element check raised
                    ' no Riga or ErrDati entries; each step is gated again on the result of the
                    ' previous one.
                    If ElBlocchi(TipoBloccoMov.Riga).Count = 0 AndAlso ElBlocchi(TipoBloccoMov.ErrDati).Count = 0 Then
                        'controllo sull'unicita del prodotto
                        ControllaBlocchi_ProdottoRigheOrdine(DBData, DBDataTran, ElBlocchi, FunzioniPegasoWeb.BloccoMov_Funzione.OrdAcq, FunzioniOrdiniAcquisto.PosizioneRiga.Transito, "", 0, ListaChiaviRighe, 0)
                        If ElBlocchi(TipoBloccoMov.Riga).Count = 0 AndAlso ElBlocchi(TipoBloccoMov.ErrDati).Count = 0 Then
                            ' For transformation the values are checked at the transit position
                            ' with the selected row keys (ListaChiaviRighe) in the
                            ' fourth-from-last argument, and there is no order head key.
                            ControllaBlocchi_Valori(DBData, DBDataTran, ElBlocchi, FunzioniOrdiniAcquisto.PosizioneRiga.Transito, Elemento, DataOrdine, 0, ListaChiaviRighe, 0, "")
                        End If
                    End If

                ' Adding transit rows to an existing order checks uniqueness at the transit
                ' position, but the values against the target head (Testata with
                ' ChiaveTestataOrdine), with the row keys passed in the last argument instead.
                Case "aggiungirigheintransitoaordine"
                    ControllaBlocchi_Elemento(DBData, DBDataTran, ElBlocchi, FunzioniPegasoWeb.BloccoMov_Funzione.OrdAcq, FunzioniOrdiniAcquisto.PosizioneRiga.Transito, Elemento, 0, 0)

                    If ElBlocchi(TipoBloccoMov.Riga).Count = 0 AndAlso ElBlocchi(TipoBloccoMov.ErrDati).Count = 0 Then
                        'controllo sull'unicita del prodotto
                        ControllaBlocchi_ProdottoRigheOrdine(DBData, DBDataTran, ElBlocchi, FunzioniPegasoWeb.BloccoMov_Funzione.OrdAcq, FunzioniOrdiniAcquisto.PosizioneRiga.Transito, "", 0, ListaChiaviRighe, 0)

                        If ElBlocchi(TipoBloccoMov.Riga).Count = 0 AndAlso ElBlocchi(TipoBloccoMov.ErrDati).Count = 0 Then
                            ControllaBlocchi_Valori(DBData, DBDataTran, ElBlocchi, FunzioniOrdiniAcquisto.PosizioneRiga.Testata, Elemento, DataOrdine, ChiaveTestataOrdine, "", 0, ListaChiaviRighe)
                        End If
                    End If

                Case "inseriscirigaordineintransito"
                    ' TipoRiga is set from the request string by implicit conversion; a
                    ' non-numeric value throws and ends up in the ErrDati fallback below. With no
                    ' value it keeps the enum default of zero, so the product check runs only if
                    ' that value is Prodotto.
                    If Not ReqTipoRiga Is Nothing AndAlso ReqTipoRiga.Trim <> "" Then
                        TipoRiga = ReqTipoRiga
                    End If

                    If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then ControllaBlocchi_ProdottoRigheOrdine(DBData, DBDataTran, ElBlocchi, FunzioniPegasoWeb.BloccoMov_Funzione.OrdAcq, FunzioniOrdiniAcquisto.PosizioneRiga.Transito, Prodotto, 0, "", 0)

                ' Inserting a row into an existing order first checks the order head identified by
                ' ChiaveTestataOrdine, then product uniqueness for the new product.
                Case "inseriscirigaordine"
                    ControllaBlocchi_Elemento(DBData, DBDataTran, ElBlocchi, FunzioniPegasoWeb.BloccoMov_Funzione.OrdAcq, FunzioniOrdiniAcquisto.PosizioneRiga.Testata, "", 0, ChiaveTestataOrdine)
                    If ElBlocchi(TipoBloccoMov.Riga).Count = 0 AndAlso ElBlocchi(TipoBloccoMov.ErrDati).Count = 0 Then
                        ' In Visual Basic, Nothing compares equal to "", so a missing ReqTipoRiga
                        ' also skips the assignment, just as in the transit case.
                        If ReqTipoRiga <> "" Then
                            TipoRiga = ReqTipoRiga
                        End If

                        If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then ControllaBlocchi_ProdottoRigheOrdine(DBData, DBDataTran, ElBlocchi, FunzioniPegasoWeb.BloccoMov_Funzione.OrdAcq, FunzioniOrdiniAcquisto.PosizioneRiga.Testata, Prodotto, 0, "", 0)
                    End If

                ' Copying checks the element at head level, then product uniqueness across all
                ' rows of ChiaveTestataOrdine (passed as the last argument), then the values of
                ' that head with SiNoEnum.No in the slot where other actions pass a key list.
                Case "copiaordine"
                    ControllaBlocchi_Elemento(DBData, DBDataTran, ElBlocchi, FunzioniPegasoWeb.BloccoMov_Funzione.OrdAcq, FunzioniOrdiniAcquisto.PosizioneRiga.Testata, Elemento, 0, 0)

                    If ElBlocchi(TipoBloccoMov.Riga).Count = 0 AndAlso ElBlocchi(TipoBloccoMov.ErrDati).Count = 0 Then
                        'controllo sull'unicita del prodotto
                        ControllaBlocchi_ProdottoRigheOrdine(DBData, DBDataTran, ElBlocchi, FunzioniPegasoWeb.BloccoMov_Funzione.OrdAcq, FunzioniOrdiniAcquisto.PosizioneRiga.Testata, "", 0, "", ChiaveTestataOrdine)
                        If ElBlocchi(TipoBloccoMov.Riga).Count = 0 AndAlso ElBlocchi(TipoBloccoMov.ErrDati).Count = 0 Then
                            ControllaBlocchi_Valori(DBData, DBDataTran, ElBlocchi, FunzioniOrdiniAcquisto.PosizioneRiga.Testata, Elemento, DataOrdine, ChiaveTestataOrdine, SiNoEnum.No, 0, "")
                        End If
                    End If

                Case "confermainordine"
                    ' ChiaveRiga is a String passed where other actions pass 0, so it is converted
                    ' implicitly; text that is not a number throws and produces the ErrDati
                    ' fallback.
                    ControllaBlocchi_Elemento(DBData, DBDataTran, ElBlocchi, FunzioniPegasoWeb.BloccoMov_Funzione.OrdAcq, FunzioniOrdiniAcquisto.PosizioneRiga.Testata, "", ChiaveRiga, 0)

                    If ElBlocchi(TipoBloccoMov.Riga).Count = 0 AndAlso ElBlocchi(TipoBloccoMov.ErrDati).Count = 0 Then
                        'controllo sull'unicita del prodotto
                        ControllaBlocchi_ProdottoRigheOrdine(DBData, DBDataTran, ElBlocchi, FunzioniPegasoWeb.BloccoMov_Funzione.OrdAcq, FunzioniOrdiniAcquisto.PosizioneRiga.Testata, "", ChiaveRiga, "", 0)
                    End If

                ' Creating a purchase order from a sale checks uniqueness with the sales-order
                ' class's own routine over the sales row keys in ListaChiaviRigheOrdVen, while
                ' still using the OrdAcq function code.
                Case "creaordineacquistodavendita"
                    Dim FunzioniOrdini As New FunzioniOrdiniVendita(Me.Login)

                    ControllaBlocchi_Elemento(DBData, DBDataTran, ElBlocchi, FunzioniPegasoWeb.BloccoMov_Funzione.OrdAcq, FunzioniOrdiniAcquisto.PosizioneRiga.Testata, Elemento, 0, 0)
                    If ElBlocchi(TipoBloccoMov.Riga).Count = 0 AndAlso ElBlocchi(TipoBloccoMov.ErrDati).Count = 0 Then
                        'controllo sull'unicita del prodotto
                        FunzioniOrdini.ControllaBlocchi_ProdottoRigheOrdine(DBData, DBDataTran, ElBlocchi, FunzioniPegasoWeb.BloccoMov_Funzione.OrdAcq, FunzioniOrdiniVendita.PosizioneRiga.Testata, "", 0, ListaChiaviRigheOrdVen, 0, "")
                    End If

            End Select

            Return ElBlocchi

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)

            ' On any exception the partial results are thrown away and replaced by a table holding
            ' only the ErrDati key, with a one-item ArrayList containing a ResultBlk whose
            ' Messaggi is "er_controllablocchi". Callers therefore see a blocking data error
            ' instead of a possibly incomplete set of checks.
            ElBlocchi = New Hashtable
            Dim Blocchi As New TelnoVan.TelnoVan.ResultBlk
            Blocchi.Messaggi = "er_controllablocchi"
            Dim ElMessaggi As ArrayList = New ArrayList
            ElMessaggi.Add(Blocchi)
            ElBlocchi.Add(TipoBloccoMov.ErrDati, ElMessaggi)

            Return ElBlocchi
        End Try

    End Function

    ''' <summary>
    ''' controlli preliminari ad un inserimento-modifica-delete di righe in un ordine
    ''' </summary>
    ''' <param name="Azione">tipo di modifica</param>
    ''' <param name="ChiaveTestataOrdine">ordine che sarà oggetto della modifica</param>
    Public Function ControllaBlocchiModificheRighe(ByVal Azione As String, ByVal ChiaveTestataOrdine As Integer, ByVal VaTotVA As Decimal) As Hashtable
        ' Opens a dedicated connection, runs the row-change checks with no transaction, and
        ' returns an empty Hashtable if anything fails before the inner call returns.
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim ElBlocchi As Hashtable = New Hashtable

        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
            ElBlocchi = ControllaBlocchiModificheRighe(DBData, DBDataTran, Azione, ChiaveTestataOrdine, VaTotVA)
            DBData.Close()
            ControllaBlocchiModificheRighe = ElBlocchi
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            ControllaBlocchiModificheRighe = ElBlocchi
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' For callers that already have an open connection and no transaction; any exception is logged
    ''' and the still-empty Hashtable is returned.
    ''' </summary>
    Public Function ControllaBlocchiModificheRighe(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal Azione As String, ByVal ChiaveTestataOrdine As Integer, ByVal VaTotVA As Decimal) As Hashtable
        Dim ris As New Hashtable
        Try
            ris = ControllaBlocchiModificheRighe(DBData, Nothing, Azione, ChiaveTestataOrdine, VaTotVA)
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return ris
        End Try
    End Function

#End Region

End Class
