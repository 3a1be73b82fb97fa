' Reads order headers from dt_ordter_head, rewrites reference fields on dt_ordter_rows, counts
' rows in dt_ordter_tran and turns an order's rows into in-transit transport-document rows through
' FunzioniDDTTrasporto. Most operations come in pairs. One overload opens its own connection from
' Login.DBAziendaString, plus a transaction when it writes, then delegates to the overload that
' takes an open connection, and finally commits and closes. The connection-taking overloads let
' callers chain several steps inside one shared transaction. Every function catches its own
' errors, logs them through Utility.LogRecord and returns Nothing or False, so callers must check
' the result instead of expecting an exception.
Imports System.Data.Odbc

Partial Public Class FunzioniOrdiniContoLavoro

    ''' <summary>
    ''' Login must be assigned before Utility is built, because Utility is constructed from it;
    ''' every method then relies on both for the connection string, the user name and error logging.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Me.Login = LoginValue
        Me.Utility = New TelnoVan.TelnoVan(Me.Login)
    End Sub

#Region "SELECT"
    ''' <summary>
    ''' Opens its own connection, delegates to the overload below and closes it; Nothing means an
    ''' error occurred, while an empty list means no order matched.
    ''' </summary>
    Public Function RecuperaOrdiniNonFatturatiCompletamente(ByVal Fornitore As String, ByVal FiltroDataDA As String, ByVal FiltroDataA As String) As List(Of FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro)
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            Dim Result As List(Of FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro) = Me.RecuperaOrdiniNonFatturatiCompletamente(DBdata, Fornitore, FiltroDataDA, FiltroDataA)

            DBdata.Close()

            Return Result
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            ' Closes the connection on the error path; ConnectionState.Closed is 0, so any other
            ' state means the connection is still open.
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds the header query for one supplier, keeping only headers whose AVANZAMENTOFATTURAZIONE
    ''' is N or P, and narrows by order date only for the bounds Utility.IsDate accepts; each
    ''' returned row is mapped by RiempiStrutturaTestataOrdineContoLavoro.
    ''' </summary>
    Public Function RecuperaOrdiniNonFatturatiCompletamente(ByRef DBdata As OdbcConnection, ByVal Fornitore As String, ByVal FiltroDataDa As String, ByVal FiltroDataA As String) As List(Of FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro)
        Try
            Dim Result As New List(Of FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro)

            ' A bound that is not accepted as a date is dropped rather than rejected, e.g. an
            ' empty FiltroDataDa with a valid FiltroDataA gives only an upper limit.
            Dim UsaDataDa As Boolean = Me.Utility.IsDate(FiltroDataDa)
            Dim UsaDataA As Boolean = Me.Utility.IsDate(FiltroDataA)

            Dim SqlString As String = "SELECT * FROM dt_ordter_head WHERE CODICEFORNITORE=?"
            SqlString = SqlString & " AND (AVANZAMENTOFATTURAZIONE='N' OR AVANZAMENTOFATTURAZIONE='P')"
            If UsaDataDa Then SqlString = SqlString & " AND DATAORDINE >= ?"
            If UsaDataA Then SqlString = SqlString & " AND DATAORDINE <= ?"

            ' ODBC placeholders are positional and the names given to AddWithValue are ignored, so
            ' parameters must be added in the same order and under the same conditions as the ?
            ' markers appended above.
            Dim Adattatore As New Odbc.OdbcDataAdapter(SqlString, DBdata)
            ' Concatenating with "" turns a Nothing supplier into an empty string, so the
            ' parameter is never null.
            Adattatore.SelectCommand.Parameters.AddWithValue("CODICEFORNITORE", Fornitore & "")
            If UsaDataDa Then Adattatore.SelectCommand.Parameters.AddWithValue("DATAORDINEDA", FiltroDataDa)
            If UsaDataA Then Adattatore.SelectCommand.Parameters.AddWithValue("DATAORDINEA", FiltroDataA)
            Dim Dati As New DataTable
            Adattatore.Fill(Dati)
            For Each riga As DataRow In Dati.Rows
                Result.Add(RiempiStrutturaTestataOrdineContoLavoro(riga))
            Next

            Return Result
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same open, delegate and close pattern as above; the result is an untyped ArrayList of header
    ''' structures, or Nothing on failure.
    ''' </summary>
    Public Function RecuperaOrdiniNonFatturatiConAccontoInferioreAlTot(ByVal Fornitore As String) As ArrayList
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            Dim Result As ArrayList = Me.RecuperaOrdiniNonFatturatiConAccontoInferioreAlTot(DBdata, Fornitore)

            DBdata.Close()

            Return Result
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Keeps a supplier's headers with AVANZAMENTOFATTURAZIONE equal to N only, so unlike the
    ''' date-filtered query P is excluded, and with TOTALEACCONTO below TOTALEORDINE, compared in
    ''' SQL on the stored columns.
    ''' </summary>
    Public Function RecuperaOrdiniNonFatturatiConAccontoInferioreAlTot(ByRef DBdata As OdbcConnection, ByVal Fornitore As String) As ArrayList
        Try
            Dim Result As New ArrayList

            Dim SqlString As String = "SELECT * FROM dt_ordter_head WHERE CODICEFORNITORE=?"
            SqlString = SqlString & " AND AVANZAMENTOFATTURAZIONE='N'"
            SqlString = SqlString & " AND TOTALEACCONTO<TOTALEORDINE"

            Dim Adattatore As New Odbc.OdbcDataAdapter(SqlString, DBdata)
            Adattatore.SelectCommand.Parameters.AddWithValue("CODICEFORNITORE", Fornitore & "")
            Dim Dati As New DataTable
            Adattatore.Fill(Dati)
            For Each riga As DataRow In Dati.Rows
                Result.Add(RiempiStrutturaTestataOrdineContoLavoro(riga))
            Next

            Return Result
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "UPDATE"
    ''' <summary>
    ''' Runs the change inside its own transaction, so the row update and the header refresh done by
    ''' the inner overload commit or roll back together.
    ''' </summary>
    Public Function ModificaRiferimentiRigheOrdine(ByVal ChiaveOrdine As Integer, ByVal OldRiferimenti As String, ByVal OldDataRiferimenti As Integer, ByVal NewRiferimenti As String, ByVal NewDataRiferimenti As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction
        DBdataTran = Nothing
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            ' The inner overload reports failure by returning False rather than throwing, so it is
            ' turned into an exception here to reach the rollback.
            If Not Me.ModificaRiferimentiRigheOrdine(DBdata, DBdataTran, ChiaveOrdine, OldRiferimenti, OldDataRiferimenti, NewRiferimenti, NewDataRiferimenti) Then Throw New Exception("er_ModificaRiferimentiRigheOrdine")

            DBdataTran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing if opening the connection or BeginTransaction failed, in
            ' which case there is nothing to roll back.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()

            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Replaces RIFERIMENTI and DATARIFERIMENTI on the order's rows that still carry the old pair,
    ''' stamping user, program and current timestamp, then refreshes the order header; the caller
    ''' owns the transaction and must commit it.
    ''' </summary>
    Public Function ModificaRiferimentiRigheOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal OldRiferimenti As String, ByVal OldDataRiferimenti As Integer, ByVal NewRiferimenti As String, ByVal NewDataRiferimenti As Integer) As Boolean
        Try
            Dim SqlString As String = "UPDATE dt_ordter_rows"

            SqlString = SqlString & " SET PWDATA=CURRENT_TIMESTAMP,"
            SqlString = SqlString & " PWUTENTE=?,"
            SqlString = SqlString & " PWPROGRAMMA=?,"

            SqlString = SqlString & " RIFERIMENTI=?,"
            SqlString = SqlString & " DATARIFERIMENTI=?"

            SqlString = SqlString & " WHERE CHIAVEORDINE=?"

            ' Matching on the old values limits the change to rows with exactly that reference
            ' pair; e.g. old ("A", 20) changes rows holding ("A", 20) and leaves rows holding
            ' ("A", 21) untouched.
            SqlString = SqlString & " AND RIFERIMENTI=?"
            SqlString = SqlString & " AND DATARIFERIMENTI=?"

            Dim Comando As New Odbc.OdbcCommand(SqlString, DBdata, DBdataTran)
            ' Parameter order mirrors the placeholders: the SET values come first, then
            ' CHIAVEORDINE, then the old pair for the WHERE clause; swapping the pairs would write
            ' the old values back.
            Comando.Parameters.AddWithValue("PWUTENTE", Me.Login.Utente & "")
            Comando.Parameters.AddWithValue("PWPROGRAMMA", Me.Login.ApplicazioneDelTab & "")
            Comando.Parameters.AddWithValue("RIFERIMENTI", NewRiferimenti & "")
            Comando.Parameters.AddWithValue("DATARIFERIMENTI", NewDataRiferimenti)
            Comando.Parameters.AddWithValue("CHIAVEORDINE", ChiaveOrdine)
            Comando.Parameters.AddWithValue("OLDRIFERIMENTI", OldRiferimenti & "")
            Comando.Parameters.AddWithValue("OLDDATARIFERIMENTI", OldDataRiferimenti)
            Dim Result As Integer = Comando.ExecuteNonQuery

            ' ExecuteNonQuery returns the affected-row count, so an update matching zero rows is
            ' not treated as an error here and the header is still refreshed.
            If Result < 0 Then
                Throw New Exception("er_ModificaRigaOrdineVendita")
            Else
                ' A failed header refresh is raised with the order key appended, so the log
                ' identifies which order it was.
                If Not Me.AggiornaTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine, False, False, False) Then Throw New Exception("er_AggiornaTestataOrdineContoLavoro_" & ChiaveOrdine)

            End If

            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "DDTTrasporto"
    ''' <summary>
    ''' Uses two connections: DBdata carries the transaction for all writes, while DBdataRead is
    ''' opened separately without it and is passed on for the row deletions. Fornitore and both
    ''' warehouse codes are returned through ByRef.
    ''' </summary>
    Public Function GeneraDDTTrasportoDaOrdineContoLavoro(ByVal ChiaveOrdine As Integer, ByRef Fornitore As String, ByRef MagazzinoOrigine As String, ByRef MagazzinoDestinazione As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction
        Dim DBdataRead As New OdbcConnection
        DBdataTran = Nothing
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            DBdataRead.ConnectionString = Me.Login.DBAziendaString
            DBdataRead.Open()
            ' A False from the inner overload becomes an exception, so the transaction on DBdata
            ' is rolled back rather than committed.
            If Not Me.GeneraDDTTrasportoDaOrdineContoLavoro(DBdataRead, DBdata, DBdataTran, ChiaveOrdine, Fornitore, MagazzinoOrigine, MagazzinoDestinazione) Then Throw New Exception("er_GeneraDDTTrasportoDaOrdineContoLavoro")

            DBdataTran.Commit()

            DBdata.Close()
            DBdataRead.Close()

            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()

            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
            If DBdataRead.State <> 0 Then DBdataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the in-transit transport rows for one order. It first removes in-transit rows
    ''' already tied to the order, then reads the header and rows and resolves the destination and
    ''' source warehouses. Next it inserts one in-transit row per outstanding component or per
    ''' service or time row, copying row notes onto each. All writes go through DBdata and
    ''' DBdataTran, so the caller decides whether they commit.
    ''' </summary>
    Public Function GeneraDDTTrasportoDaOrdineContoLavoro(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByRef Fornitore As String, ByRef MagazzinoOrigine As String, ByRef MagazzinoDestinazione As String) As Boolean
        Dim GestioneCommesse As FunzioniCommessa
        Dim GestioneDDTTR As FunzioniDDTTrasporto
        Dim ListaRigheDaEliminare As ArrayList

        Try
            GestioneCommesse = New FunzioniCommessa(Me.Login)
            GestioneDDTTR = New FunzioniDDTTrasporto(Me.Login)
            ' Removing the order's existing in-transit rows first means a repeated call replaces
            ' them instead of adding a second set; a single failed deletion aborts the whole call.
            ListaRigheDaEliminare = GestioneDDTTR.RecuperaRigheDDTTrasportoInTransitoDaOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")
            For Each RigaDaEliminare As FunzioniDDTTrasporto.RigaDDTInTransito In ListaRigheDaEliminare
                If Not GestioneDDTTR.EliminaRigaDDTTrasportoInTransito(dbDataRead, DBdata, DBdataTran, RigaDaEliminare.Chiave) Then
                    Throw New Exception("er_EliminaRigaDDTTrasportoInTransito")
                End If
            Next


            Dim Ordine As TestataOrdineContoLavoro
            Dim ListaRigheOrdine As ArrayList
            Dim GestioneMagazzino As FunzioniMagazzino
            Dim GestioneProdotti As FunzioniProdotti

            'recupero l'ordine da cui proveniva il DDTT
            Ordine = Me.RecuperaTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine)
            ' A header key of zero or less is taken to mean the order was not found.
            If Ordine.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineContoLavoro")

            'recupero le sue righe
            ListaRigheOrdine = Me.RecuperaRigheOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine, True, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")

            'devo verificare che esista e  in caso crearlo 
            'il magazzino fornitore
            GestioneMagazzino = New FunzioniMagazzino(Me.Login)
            ' The supplier code is written to the ByRef output before any later step, so the
            ' caller receives it even when generation fails afterwards.
            Fornitore = Ordine.Fornitore
            ' The destination warehouse code comes from CreaNuovoMagazzinoEsterno for the order's
            ' supplier and must be non-blank; the concatenation with "" also catches a Nothing
            ' result.
            MagazzinoDestinazione = GestioneMagazzino.CreaNuovoMagazzinoEsterno(DBdata, DBdataTran, Ordine.Fornitore)
            If (MagazzinoDestinazione & "").Trim = "" Then Throw New Exception("er_MagazzinoDestinazione")

            'recupero il magazzino BASE
            If Me.Login.ParametriAziendali.Contains("MAGAZZINOPRINCIPALE") Then
                ' MagazzinoOrigine is the source only for service and time rows; component rows
                ' below use each component's own Magazzino instead.
                MagazzinoOrigine = Me.Login.ParametriAziendali("MAGAZZINOPRINCIPALE")
            Else
                Throw New Exception("er_ParametroAziendale_MAGAZZINOPRINCIPALE")
            End If
            '-------------------------------------------------------------------------------

            GestioneProdotti = New FunzioniProdotti(Me.Login)
            For Each RigaOrdine As RigaOrdineContoLavoro In ListaRigheOrdine
                ' Only DISTINTABASE, SERVIZIO and TEMPO rows produce transport rows; rows of any
                ' other type are skipped.
                If RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.DISTINTABASE Then
                    For Each RigaDistinta As DistintaRigaOrdineContoLavoro In RigaOrdine.DistinteRiga
                        Dim QtaDaTrasferire As Decimal
                        ' Sends only what is still outstanding: e.g. QuantitaNecessaria 10 and
                        ' QuantitaInviata 4 give 6. Equal quantities give 0 and an over-sent
                        ' component gives a negative value, and both are skipped.
                        QtaDaTrasferire = RigaDistinta.QuantitaNecessaria - RigaDistinta.QuantitaInviata

                        If QtaDaTrasferire > 0 Then
                            Dim KeysParameters As Dictionary(Of String, String)
                            Dim ProdottoIn As FunzioniProdotti.Prodotto
                            Dim Des As String
                            Dim ChiaveRigaDDTTR As Integer
                            Dim TipoNota As FunzioniCommenti.TipoNota
                            Dim DettaglioRigaCommessa As FunzioniCommessa.DettaglioRigaCommessa

                            ' The parameters are read again for every component sent, since this
                            ' call sits inside the loop.
                            KeysParameters = Me.Utility.GetParameters("GestioneDDTTrasporto", "", True)

                            ProdottoIn = GestioneProdotti.PrelevaProdotto(DBdata, DBdataTran, RigaDistinta.Prodotto, False, False)
                            Des = ProdottoIn.Descrizione
                            ' The short description replaces the full one only when it is
                            ' non-empty and USADESCRIZIONEBREVI is present and parses as True; a
                            ' value Boolean.Parse cannot read throws and aborts the whole
                            ' generation.
                            If ProdottoIn.DescrizioneBreve <> "" AndAlso KeysParameters.ContainsKey("USADESCRIZIONEBREVI") AndAlso Boolean.Parse(KeysParameters("USADESCRIZIONEBREVI")) Then Des = ProdottoIn.DescrizioneBreve

                            'riga ddt di trasporto
                            ChiaveRigaDDTTR = GestioneDDTTR.InserisciRigaDDTTrasportoInTransito(DBdata, DBdataTran, "FORNITORE", Ordine.Fornitore & "", RigaDistinta.Magazzino, MagazzinoDestinazione, RigaDistinta.Prodotto, RigaDistinta.UnitaMisura, QtaDaTrasferire, RigaDistinta.ChiaveOrdine, RigaDistinta.ChiaveRigaOrdine, RigaDistinta.Chiave, RigaOrdine.CodiceCommessa, "", "", False, RigaOrdine.TipoRiga, Des, False)
                            ' The new row links back to the order, order-row and component keys; a
                            ' returned key of zero or less signals that the insert failed.
                            If ChiaveRigaDDTTR <= 0 Then
                                Throw New Exception("er_InserisciRigaDDTTrasportoInTransito")
                            Else
                                For Each NotaRiga As FunzioniCommenti.Nota In RigaOrdine.ListaNote
                                    If NotaRiga.CampiCodice("TIPONOTA") <> "3" Then   'non aggancio al DDTT le note di tipo commessa
                                        TipoNota = FunzioniCommenti.TipoNota.Utente
                                        ' A non-numeric TIPONOTA makes Integer.Parse throw and
                                        ' aborts generation; a numeric value not listed below
                                        ' keeps the Utente default set just above.
                                        Select Case Integer.Parse(CStr(NotaRiga.CampiCodice("TIPONOTA")))
                                            Case FunzioniOrdiniContoLavoro.TipoNotaRigaOrdineContoLavoro.Utente
                                                TipoNota = FunzioniCommenti.TipoNota.Utente

                                            Case FunzioniOrdiniContoLavoro.TipoNotaRigaOrdineContoLavoro.RiportataDalProdotto
                                                TipoNota = FunzioniCommenti.TipoNota.RiportataDaProdotto

                                            Case FunzioniOrdiniContoLavoro.TipoNotaRigaOrdineContoLavoro.Automatica1
                                                TipoNota = FunzioniCommenti.TipoNota.AutoCommessa

                                            Case FunzioniOrdiniContoLavoro.TipoNotaRigaOrdineContoLavoro.Automatica2
                                                TipoNota = FunzioniCommenti.TipoNota.AutoRichieste

                                            Case FunzioniOrdiniContoLavoro.TipoNotaRigaOrdineContoLavoro.Automatica3
                                                TipoNota = FunzioniCommenti.TipoNota.AutoProdotto
                                        End Select

                                        ' Notes mapped to AutoCommessa are left out here because
                                        ' the commission note is added separately below from the
                                        ' commission detail row.
                                        If TipoNota <> FunzioniCommenti.TipoNota.AutoCommessa Then
                                            If Not GestioneDDTTR.InserisciNotaRigaInTransito(DBdata, DBdataTran, ChiaveRigaDDTTR, NotaRiga.Nota, TipoNota, True) Then Throw New Exception("er_InserisciNotaRigaInTransito")
                                        End If
                                    End If
                                Next

                                'note commessa
                                If RigaDistinta.ChiaveDettaglioRigaCommessa > 0 Then
                                    ' When the component is tied to a commission detail, that
                                    ' detail's CodiceCompleto is attached as an AutoCommessa note;
                                    ' a detail key of zero or less on the result aborts, with the
                                    ' requested key in the message.
                                    DettaglioRigaCommessa = GestioneCommesse.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, RigaDistinta.ChiaveDettaglioRigaCommessa)
                                    If DettaglioRigaCommessa.Chiave <= 0 Then Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & RigaDistinta.ChiaveDettaglioRigaCommessa)
                                    If Not GestioneDDTTR.InserisciNotaRigaInTransito(DBdata, DBdataTran, ChiaveRigaDDTTR, DettaglioRigaCommessa.CodiceCompleto, FunzioniCommenti.TipoNota.AutoCommessa, True) Then Throw New Exception("er_InserisciNotaRigaInTransito")
                                End If
                            End If
                        End If
                    Next
                ElseIf RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.SERVIZIO OrElse RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.TEMPO Then
                    Dim ChiaveRigaDDTTR As Integer

                    'riga ddt di trasporto
                    ChiaveRigaDDTTR = GestioneDDTTR.InserisciRigaDDTTrasportoInTransito(DBdata, DBdataTran, "FORNITORE", Ordine.Fornitore & "", MagazzinoOrigine, MagazzinoDestinazione, RigaOrdine.Prodotto, RigaOrdine.UnitaMisura, RigaOrdine.Quantita, RigaOrdine.ChiaveOrdine, RigaOrdine.Chiave, 0, RigaOrdine.CodiceCommessa, "", "", False, RigaOrdine.TipoRiga, RigaOrdine.DescProdotto, False)
                    If ChiaveRigaDDTTR <= 0 Then
                        Throw New Exception("er_InserisciRigaDDTTrasportoInTransito")
                    Else
                        ' Unlike the component branch, every note whose TIPONOTA is not 3 is
                        ' copied, including any that maps to AutoCommessa, and no
                        ' commission-detail note is added.
                        For Each NotaRiga As FunzioniCommenti.Nota In RigaOrdine.ListaNote
                            If NotaRiga.CampiCodice("TIPONOTA") <> "3" Then   'non aggancio al DDTT le note di tipo commessa
                                Dim TipoNota As FunzioniCommenti.TipoNota = FunzioniCommenti.TipoNota.Utente
                                Select Case Integer.Parse(CStr(NotaRiga.CampiCodice("TIPONOTA")))
                                    Case FunzioniOrdiniContoLavoro.TipoNotaRigaOrdineContoLavoro.Utente
                                        TipoNota = FunzioniCommenti.TipoNota.Utente

                                    Case FunzioniOrdiniContoLavoro.TipoNotaRigaOrdineContoLavoro.RiportataDalProdotto
                                        TipoNota = FunzioniCommenti.TipoNota.RiportataDaProdotto

                                    Case FunzioniOrdiniContoLavoro.TipoNotaRigaOrdineContoLavoro.Automatica1
                                        TipoNota = FunzioniCommenti.TipoNota.AutoCommessa

                                    Case FunzioniOrdiniContoLavoro.TipoNotaRigaOrdineContoLavoro.Automatica2
                                        TipoNota = FunzioniCommenti.TipoNota.AutoRichieste

                                    Case FunzioniOrdiniContoLavoro.TipoNotaRigaOrdineContoLavoro.Automatica3
                                        TipoNota = FunzioniCommenti.TipoNota.AutoProdotto
                                End Select
                                If Not GestioneDDTTR.InserisciNotaRigaInTransito(DBdata, DBdataTran, ChiaveRigaDDTTR, NotaRiga.Nota, TipoNota, True) Then Throw New Exception("er_InserisciNotaRigaInTransito")
                            End If
                        Next


                    End If


                End If
            Next

            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a short-lived connection and asks whether dt_ordter_tran holds any row at all; an
    ''' error is logged and reported as False, just like an empty table.
    ''' </summary>
    Public Function ControllaPresenzaRigheInTransito() As Boolean
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            Dim Result As Boolean = Me.ControllaPresenzaRigheInTransito(DBData)

            DBData.Close()

            Return Result
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function
    Public Function ControllaPresenzaRigheInTransito(ByRef DBConnLettura As OdbcConnection) As Boolean
        Try
            Dim SqlQuery As String = "SELECT COUNT(*) FROM dt_ordter_tran"
            Dim Command As New OdbcCommand(SqlQuery, DBConnLettura)

            Dim Tmp As Object = Command.ExecuteScalar

            ' ExecuteScalar yields Nothing when there is no result and DBNull for a null value,
            ' and both count as no rows; otherwise the count is read through CStr and
            ' Integer.Parse, and any positive count returns True.
            If Not Tmp Is Nothing AndAlso Not Tmp Is System.DBNull.Value Then
                If Integer.Parse(CStr(Tmp)) > 0 Then
                    Return True
                End If
            End If

            Return False
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same check as above, restricted to one product code, with its own connection opened and
    ''' closed here.
    ''' </summary>
    Public Function ControllaPresenzaRigheInTransitoProdotto(ByVal CodiceProdotto As String) As Boolean
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            Dim Result As Boolean = Me.ControllaPresenzaRigheInTransitoProdotto(DBData, CodiceProdotto)

            DBData.Close()

            Return Result
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Counts in-transit rows whose CODICEPRODOTTO equals the given code; a Nothing code is sent as
    ''' an empty string because of the concatenation.
    ''' </summary>
    Public Function ControllaPresenzaRigheInTransitoProdotto(ByRef DBConnLettura As OdbcConnection, ByVal CodiceProdotto As String) As Boolean
        Try
            Dim SqlQuery As String = "SELECT COUNT(*) FROM dt_ordter_tran WHERE CODICEPRODOTTO=?"
            Dim Command As New OdbcCommand(SqlQuery, DBConnLettura)
            Command.Parameters.AddWithValue("CODICEPRODOTTO", CodiceProdotto & "")

            Dim Tmp As Object = Command.ExecuteScalar

            If Not Tmp Is Nothing AndAlso Not Tmp Is System.DBNull.Value Then
                If Integer.Parse(CStr(Tmp)) > 0 Then
                    Return True
                End If
            End If

            Return False
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

#End Region
End Class
