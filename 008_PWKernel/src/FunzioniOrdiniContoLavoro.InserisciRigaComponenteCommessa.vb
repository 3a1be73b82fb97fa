' Inserts a line into an order identified by ChiaveOrdine, and can also add or update a component
' row in dt_commes_detail for a commessa, create a linked request, write a pair of automatic notes
' and insert a distinta for the new line. The public overloads form a chain. The self-contained
' overload opens its own connections and a transaction, then commits or rolls back. The
' connection-taking overloads load the order header and hand it, with every line value, to an
' overload that accepts the loaded header. Every overload logs failures and returns -1 instead of
' throwing. The overloads that take a caller's transaction never roll it back, so the caller must
' do so on -1.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniContoLavoro

#Region "Funzioni Ordini Conto Lavoro"

    ''' <summary>
    ''' Does the commessa work around a line insert, all on the caller's DBdata/DBdataTran. The
    ''' order of steps is fixed: the component is found or created first, then the line is inserted,
    ''' then the request, link and notes that need both keys, and finally the distinta. A failure at
    ''' any step throws inside the Try and the method returns -1, leaving earlier writes to the
    ''' caller's rollback.
    ''' </summary>
    Public Function InserisciRigaOrdineContoLavoroEdEventualeInsComponenteInCommessa(ByRef DBdataRead As OdbcConnection, ByRef DBdata As OdbcConnection,
            ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal MagazzinoImpegnoForzato As String, ByVal DataConsegnaRichiesta As Integer,
            ByVal DataConsegnaConfermata As Integer, ByVal Prodotto As String, ByVal UnitaMisura As String,
            ByVal Quantita As Decimal, ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal,
            ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal,
            ByVal Sconto9 As Decimal, ByVal ConfermaPrz As StatoConfermaPrezzo, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer,
            ByVal CodiceCommessa As String, ByVal CreaComponenteInCommessa As Boolean, ByVal VoceDiCosto As String, ByVal ChiaveStazione As Integer,
            ByVal Nota As String, ByVal TipoNota As TipoNotaRigaOrdineContoLavoro, ByVal RiportaNotaSuOrdine As Boolean, ByVal AggiornaTestataOrdine As Boolean,
            ByVal AggiungiComponenteInCommessa As Boolean, ByVal InserisciDistintaRigaOrdineCL As Boolean, ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean,
            ByVal InserisciNoteAutomatiche As Boolean, ByVal InserisciNoteAutomaticheProdotto As Boolean,
            ByVal FaseLavorazione As String, ByRef DescProdotto As String, ByVal TipoRiga As TipoRigaCicloAttivo,
            ByVal Magazzino As String, ByVal ChiaveOrdineProgrammaOri As Integer, ByVal ChiaveRigaProgrammaOri As Integer,
            ByVal CodiceIVA As String, ByVal CentroDiCosto As String) As Integer
        Try
            ' The header is loaded once and reused. Its Fornitore selects the supply data, and its
            ' TipoOrdine decides the distinta step at the end.
            Dim StOrdine As TestataOrdineContoLavoro = RecuperaTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine)
            If StOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineContoLavoro")


            Dim fRE As New FunzioniCommessa(Login)
            Dim fProdotto As New FunzioniProdotti(Login)

            Dim ChiaveComponente As Integer = 0
            If AggiungiComponenteInCommessa AndAlso (CodiceCommessa Is Nothing OrElse CodiceCommessa.Trim = "") = False AndAlso CreaComponenteInCommessa Then
                ' The SQL is built piece by piece. The ODBC placeholders are positional, so the
                ' parameters added below must follow the same conditional order as the text:
                ' commessa, then parent only when ChiaveStazione > 0, then product.
                Dim strSQL As String = "SELECT CHIAVE FROM dt_commes_detail WHERE CODICECOMMESSA=?"
                If ChiaveStazione > 0 Then
                    strSQL &= " AND CHIAVEPADRE=?"
                End If
                strSQL &= " AND CODICEPRODOTTO=?"
                Dim cmd As New OdbcCommand(strSQL, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@CODICECOMMESSA", CodiceCommessa & "")
                If ChiaveStazione > 0 Then
                    ' The station key is sent as its string form, for example 42 becomes "42".
                    cmd.Parameters.AddWithValue("@CHIAVEPADRE", ChiaveStazione & "")
                End If
                cmd.Parameters.AddWithValue("@CODICEPRODOTTO", Prodotto & "")
                ' ExecuteScalar returns the first column of the first matching row. If several
                ' detail rows share commessa, parent and product, only one of them is updated.
                Dim oggi As Object = cmd.ExecuteScalar()
                If Not oggi Is Nothing AndAlso Not oggi Is DBNull.Value Then
                    ChiaveComponente = Integer.Parse(oggi)
                End If
                If ChiaveComponente > 0 Then
                    Dim StComponente As FunzioniCommessa.DettaglioRigaCommessa = fRE.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, ChiaveComponente)
                    If StComponente.Chiave <= 0 Then Throw New Exception("er_RecuperaDettaglioRigaCommessa")
                    ' An existing component is not duplicated; its quantity grows instead. For
                    ' example, a stored 10 plus an ordered 5 is saved as 15, and its Recupero
                    ' value is kept unchanged.
                    If fRE.ModificaDettaglioRigaCommessa(DBdata, DBdataTran, ChiaveComponente, Prodotto, StComponente.Quantita + Quantita, StComponente.Recupero) = False Then Throw New Exception("er_ModificaDettaglioRigaCommessa")
                Else
                    ' The first row returned by RecuperaRigheCommessa supplies the header key. If
                    ' that call returns no rows, the (0) index throws and the method returns -1.
                    Dim ChiaveTestataCommessa As Integer = fRE.RecuperaRigheCommessa(DBdata, DBdataTran, CodiceCommessa, False)(0).Chiave
                    If ChiaveStazione > 0 Then
                        ' With a station, the new component is inserted under ChiaveStazione as
                        ' its parent, and the SwLavoro flag is always False.
                        ChiaveComponente = fRE.InserisciDettaglioRigaCommessa(DBdata, DBdataTran, CodiceCommessa, ChiaveTestataCommessa, ChiaveStazione, Prodotto, Quantita, False, False, "")
                    Else
                        Dim SwLavoro As Boolean = False
                        Dim SwCyvinor As Boolean = False
                        ' SwLavoro is set for products whose code starts with "LP" only when
                        ' COMMESSE_CYVINOR is present, non-blank and True.
                        ' Boolean.Parse accepts only True or False, so any other text throws and
                        ' the whole insert returns -1.
                        If Login.ParametriAziendali.ContainsKey("COMMESSE_CYVINOR") AndAlso (Login.ParametriAziendali("COMMESSE_CYVINOR") & "").Trim <> "" Then
                            SwCyvinor = Boolean.Parse((Login.ParametriAziendali("COMMESSE_CYVINOR") & "").Trim)
                            If SwCyvinor AndAlso Prodotto.StartsWith("LP") Then SwLavoro = True
                        End If
                        ' Without a station, the parent argument is "" and SwLavoro comes from the
                        ' parameter check above.
                        ChiaveComponente = fRE.InserisciDettaglioRigaCommessa(DBdata, DBdataTran, CodiceCommessa, ChiaveTestataCommessa, "", Prodotto, Quantita, SwLavoro, False, "")
                    End If
                    If ChiaveComponente <= 0 Then Throw New Exception("er_InserisciDettaglioRigaCommessa")
                End If
            End If

            'recupero linea di produzione
            Dim LineaProd As String = ""
            ' A production line is only looked up for ProduzioneEsterna lines. It comes from the
            ' product's external-production supply record for the order's supplier. A blank or
            ' missing value leaves LineaProd as "". This read uses DBdataRead, not the transaction
            ' connection.
            If TipoRiga = TipoRigaCicloAttivo.ProduzioneEsterna Then
                Dim Believe As FunzioniProdotti.ApprovigionamentoProdotto = fProdotto.RecuperaApprovigionamentoProdotto(DBdataRead, Prodotto, FunzioniProdotti.TipologiaApprovigionamentoProdotto.ProduzioneEsterna, StOrdine.Fornitore)
                If (Believe.LineaProduzione Is Nothing OrElse Believe.LineaProduzione.Trim = "") = False Then
                    LineaProd = Believe.LineaProduzione.Trim
                End If
            End If

            ' The delegated insert receives today's date as yyyyMMdd text, for example 20240131.
            ' It also receives zero production order and phase keys and True for
            ' CalcolaAutoImballo. It receives False for the distinta flag because the distinta is
            ' handled at the end of this method. It receives False for the production commitment
            ' and phase-note flags. InserisciNoteAutomatiche is not passed on; it is consumed by
            ' the note branches below.
            Dim ChiaveRiga As Integer = InserisciRigaOrdineContoLavoro(DBdataRead, DBdata, DBdataTran, StOrdine, MagazzinoImpegnoForzato, DataConsegnaRichiesta, DataConsegnaConfermata,
                                               DateTime.Now.ToString("yyyyMMdd"), Prodotto, UnitaMisura, Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9,
                                               ConfermaPrz, Riferimenti, DataRiferimenti, CodiceCommessa, CreaComponenteInCommessa, VoceDiCosto, LineaProd, 0, 0, Nota, TipoNota,
                                               RiportaNotaSuOrdine, AggiornaTestataOrdine, False, AbilitaInsAutoNoteDettagliProdotto, InserisciNoteAutomaticheProdotto,
                                               False, False, FaseLavorazione, DescProdotto, TipoRiga, Magazzino, ChiaveOrdineProgrammaOri, ChiaveRigaProgrammaOri, CodiceIVA,
                                               CentroDiCosto, True)
            If ChiaveRiga <= 0 Then Throw New Exception("er_InserisciRigaOrdineContoLavoro")

            ' This branch runs when the component block ran, so ChiaveComponente is a positive key
            ' from the lookup, update or insert above. The request is created only after the line
            ' exists because the link needs ChiaveRiga.
            If AggiungiComponenteInCommessa AndAlso (CodiceCommessa Is Nothing OrElse CodiceCommessa.Trim = "") = False AndAlso CreaComponenteInCommessa Then
                Dim fRic As New FunzioniRichieste(Login)
                Dim ChiaveRichiesta As Integer = fRic.InserisciRichiestaDaCommessa(DBdata, DBdataTran, Prodotto, UnitaMisura, Quantita,
                    ChiaveComponente, CodiceCommessa, "Creata Aut. Da Ordine Conto Lavoro")
                If ChiaveRichiesta <= 0 Then Throw New Exception("er_InserisciRichiesta")

                ' The link ties the request to this order and line for the ordered quantity and
                ' requested delivery date. The document-type arguments are set to Nessuno and
                ' their keys to 0.
                If fRic.InserisciRichiesteRigheOrdiniLegami(DBdata, DBdataTran, ChiaveRichiesta, ChiaveOrdine, TipoOrdine.OrdineAcquisto, ChiaveRiga, Quantita,
                    "", DataConsegnaRichiesta, 0, TipoDDT.Nessuno, 0, 0, TipoFattura.Nessuno, 0) = False Then Throw New Exception("er_InserisciRichiesteRigheOrdiniLegami")
                ' The component is read back to get CodiceCompleto, which both automatic notes
                ' quote.
                Dim StOrd As FunzioniCommessa.DettaglioRigaCommessa = fRE.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, ChiaveComponente)
                If StOrd.Chiave <= 0 Then Throw New Exception("er_RecuperaDettaglioRigaCommessa")
                Dim Note As String = StOrd.CodiceCompleto
                If InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRiga, ChiaveOrdine, Note, TipoNotaRigaOrdineContoLavoro.Automatica1, False, False) = False Then Throw New Exception("er_InserisciNotaRigaOrdine")

                ' Quantita is concatenated with the current culture's formatting. The date uses
                ' dd/MM/yyyy. The result reads like "Richiesta di 5 pezzi fatta da <user> il
                ' 31/01/2024 per il componente <code>".
                Note = "Richiesta di " & Quantita & " pezzi fatta da " & Login.DescrizioneUtente & " il " & DateTime.Now.ToString("dd/MM/yyyy") & " per il componente " &
                  StOrd.CodiceCompleto
                If InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRiga, ChiaveOrdine, Note, TipoNotaRigaOrdineContoLavoro.Automatica2, False, False) = False Then Throw New Exception("er_InserisciNotaRigaOrdine")
            ElseIf CodiceCommessa <> "" AndAlso InserisciNoteAutomatiche Then
                If ChiaveStazione > 0 Then
                    Dim StOrd As FunzioniCommessa.DettaglioRigaCommessa = fRE.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, ChiaveStazione)
                    Dim Note As String = StOrd.CodiceCompleto
                    If InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRiga, ChiaveOrdine, Note, TipoNotaRigaOrdineContoLavoro.Automatica1, False, False) = False Then Throw New Exception("er_InserisciNotaRigaOrdine")

                    Note = "Prenotazione  fatta da " & Login.DescrizioneUtente & " il " & DateTime.Now.ToString("dd/MM/yyyy") & " per la stazione " &
                      StOrd.CodiceCompleto
                    If InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRiga, ChiaveOrdine, Note, TipoNotaRigaOrdineContoLavoro.Automatica2, False, False) = False Then Throw New Exception("er_InserisciNotaRigaOrdine")
                Else
                    ' With no station, the first note is the raw commessa code and the second
                    ' names the commessa.
                    Dim Note As String = CodiceCommessa
                    If InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRiga, ChiaveOrdine, Note, TipoNotaRigaOrdineContoLavoro.Automatica1, False, False) = False Then Throw New Exception("er_InserisciNotaRigaOrdine")

                    Note = "Prenotazione  fatta da " & Login.DescrizioneUtente & " il " & DateTime.Now.ToString("dd/MM/yyyy") & " per la commessa " & CodiceCommessa
                    If InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRiga, ChiaveOrdine, Note, TipoNotaRigaOrdineContoLavoro.Automatica2, False, False) = False Then Throw New Exception("er_InserisciNotaRigaOrdine")
                End If
            ElseIf CodiceCommessa & "" = "" AndAlso InserisciNoteAutomatiche Then
                Dim Note As String = "MAGAZZINO"
                If InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRiga, ChiaveOrdine, Note, TipoNotaRigaOrdineContoLavoro.Automatica1, False, False) = False Then Throw New Exception("er_InserisciNotaRigaOrdine")

                Note = "Ordine per il MAGAZZINO da " & Login.DescrizioneUtente & " il " & DateTime.Now.ToString("dd/MM/yyyy")
                If InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRiga, ChiaveOrdine, Note, TipoNotaRigaOrdineContoLavoro.Automatica2, False, False) = False Then Throw New Exception("er_InserisciNotaRigaOrdine")
            End If

            ' Manutenzione orders never get a distinta. Components are committed for processing
            ' only when the order type is Lavorazione. This step runs last so that it sees the
            ' final line key.
            If InserisciDistintaRigaOrdineCL AndAlso StOrdine.TipoOrdine <> TipoOrdineContoLavoroAAA.Manutenzione Then
                Dim ImpegnaLavorazioni As Boolean = False
                If StOrdine.TipoOrdine = TipoOrdineContoLavoroAAA.Lavorazione Then ImpegnaLavorazioni = True
                If InserisciDistintaRigaOrdineContoLavoro(DBdataRead, DBdata, DBdataTran, ChiaveOrdine, ChiaveRiga,
                                                          Prodotto, UnitaMisura, Quantita, CodiceCommessa, MagazzinoImpegnoForzato, "", DataConsegnaRichiesta, ImpegnaLavorazioni) = False Then Throw New Exception("er_InserisciDistintaRigaOrdineContoLavoro")
            End If

            Return ChiaveRiga
        Catch ex As Exception
            ' The exception is logged and swallowed. DBdataTran is left open and uncommitted, so
            ' the caller decides whether to roll back.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Self-contained overload: it owns both connections and the transaction, and it is the only
    ''' overload here that commits or rolls back.
    ''' </summary>
    Public Function InserisciRigaOrdineContoLavoro(ByVal ChiaveOrdine As Integer, ByVal MagazzinoImpegnoForzato As String, ByVal DataConsegnaRichiesta As Integer,
                                               ByVal DataConsegnaConfermata As Integer, ByVal Prodotto As String, ByVal UnitaMisura As String,
                                               ByVal Quantita As Decimal, ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal,
                                               ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal,
                                               ByVal Sconto9 As Decimal, ByVal ConfermaPrz As StatoConfermaPrezzo, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer,
                                               ByVal CodiceCommessa As String, ByVal CreaComponenteInCommessa As Boolean, ByVal VoceDiCosto As String, ByVal LineaProduzione As String,
                                               ByVal ChiaveOrdineProduzione As Integer, ByVal ChiaveFaseProduzione As Integer, ByVal Nota As String, ByVal TipoNota As TipoNotaRigaOrdineContoLavoro,
                                               ByVal RiportaNotaSuOrdine As Boolean, ByVal AggiornaTestataOrdine As Boolean, ByVal InserisciDistintaRigaOrdineCL As Boolean,
                                               ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean, ByVal InserisciNoteAutomaticheProdotto As Boolean,
                                               ByVal GeneraImpegniXProduz As Boolean, ByVal InserisciNoteAutomaticheFasiLavorazione As Boolean,
                                               ByVal FaseLavorazione As String, ByRef DescProdotto As String, ByVal TipoRiga As TipoRigaCicloAttivo,
                                               ByVal Magazzino As String, ByVal ChiaveOrdineProgrammaOri As Integer, ByVal ChiaveRigaProgrammaOri As Integer,
                                               ByVal CodiceIVA As String, ByVal CentroDiCosto As String, ByVal CalcolaAutoImballo As Boolean) As Integer

        ' DBData carries every write inside DBDataTran. DBDataRead is a second connection to the
        ' same database, used for reads that run outside the transaction.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBDataRead As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The transaction must exist before the delegated call, because every write below is
            ' enlisted in it.
            DBDataTran = DBData.BeginTransaction()
            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()
            ' DataCreazioneRiga is always today here, in yyyyMMdd form, so callers cannot set a
            ' creation date through this overload.
            Dim ChiaveRiga As Integer = InserisciRigaOrdineContoLavoro(DBDataRead, DBData, DBDataTran, ChiaveOrdine, MagazzinoImpegnoForzato, DataConsegnaRichiesta, DataConsegnaConfermata,
                                                          DateTime.Now.ToString("yyyyMMdd"), Prodotto, UnitaMisura, Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9,
                                                          ConfermaPrz, Riferimenti, DataRiferimenti, CodiceCommessa, CreaComponenteInCommessa, VoceDiCosto, LineaProduzione, ChiaveOrdineProduzione, ChiaveFaseProduzione, Nota, TipoNota,
                                                          RiportaNotaSuOrdine, AggiornaTestataOrdine, InserisciDistintaRigaOrdineCL, AbilitaInsAutoNoteDettagliProdotto, InserisciNoteAutomaticheProdotto,
                                                          GeneraImpegniXProduz, InserisciNoteAutomaticheFasiLavorazione, FaseLavorazione, DescProdotto, TipoRiga, Magazzino, ChiaveOrdineProgrammaOri, ChiaveRigaProgrammaOri, CodiceIVA, CentroDiCosto, CalcolaAutoImballo)
            ' A non-positive key from the inner call counts as failure, so the rollback path in
            ' the Catch runs.
            If ChiaveRiga <= 0 Then Throw New Exception("er_InserisciRigaOrdineContoLavoro")

            ' Commit happens only after the whole line, with its notes and optional distinta, has
            ' been written.
            DBDataTran.Commit()
            DBData.Close()
            DBDataRead.Close()

            Return ChiaveRiga
        Catch ex As Exception
            ' DBDataTran is still Nothing if opening DBData or starting the transaction failed, so
            ' rollback is skipped in that case.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' Closing again in Finally covers exits through the Catch. It also covers a failure
            ' after DBData was opened but before the explicit Close calls.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
        End Try

    End Function
    ''' <summary>
    ''' Overload for callers that already hold connections and a transaction. It only loads the
    ''' header by key and delegates, and it neither commits nor rolls back. The caller must also
    ''' pass DataCreazioneRiga itself.
    ''' </summary>
    Public Function InserisciRigaOrdineContoLavoro(ByRef DBdataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal MagazzinoImpegnoForzato As String,
                                               ByVal DataConsegnaRichiesta As Integer,
                                               ByVal DataConsegnaConfermata As Integer, ByVal DataCreazioneRiga As Integer, ByVal Prodotto As String, ByVal UnitaMisura As String,
                                               ByVal Quantita As Decimal, ByVal Prezzo As Decimal,
                                               ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal,
                                               ByVal ConfermaPrz As StatoConfermaPrezzo, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, ByVal CodiceCommessa As String, ByVal CreaComponenteInCommessa As Boolean,
                                               ByVal VoceDiCosto As String, ByVal LineaProduzione As String, ByVal ChiaveOrdineProduzione As Integer, ByVal ChiaveFaseProduzione As Integer,
                                               ByVal Nota As String, ByVal TipoNota As TipoNotaRigaOrdineContoLavoro, ByVal RiportaNotaSuOrdine As Boolean, ByVal AggiornaTestataOrdine As Boolean, ByVal InserisciDistintaRigaOrdineCL As Boolean,
                                               ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean, ByVal InserisciNoteAutomaticheProdotto As Boolean,
                                               ByVal GeneraImpegniXProduz As Boolean, ByVal InserisciNoteAutomaticheFasiLavorazione As Boolean, ByVal FaseLavorazione As String, ByRef DescProdotto As String,
                                               ByVal TipoRiga As TipoRigaCicloAttivo, ByVal Magazzino As String, ByVal ChiaveOrdineProgrammaOri As Integer, ByVal ChiaveRigaProgrammaOri As Integer, ByVal CodiceIVA As String, ByVal CentroDiCosto As String, ByVal CalcolaAutoImballo As Boolean) As Integer

        Try
            ' Reads the header on the transaction connection, so a header written earlier in the
            ' same transaction is visible.
            Dim StOrdine As TestataOrdineContoLavoro = RecuperaTestataOrdineContoLavoro(DBData, DBDataTran, ChiaveOrdine)
            If StOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineContoLavoro")

            Dim ChiaveRiga As Integer = InserisciRigaOrdineContoLavoro(DBdataRead, DBData, DBDataTran, StOrdine, MagazzinoImpegnoForzato, DataConsegnaRichiesta, DataConsegnaConfermata,
                                               DataCreazioneRiga, Prodotto, UnitaMisura, Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9,
                                               ConfermaPrz, Riferimenti, DataRiferimenti, CodiceCommessa, CreaComponenteInCommessa, VoceDiCosto, LineaProduzione, ChiaveOrdineProduzione, ChiaveFaseProduzione, Nota, TipoNota,
                                               RiportaNotaSuOrdine, AggiornaTestataOrdine, InserisciDistintaRigaOrdineCL, AbilitaInsAutoNoteDettagliProdotto, InserisciNoteAutomaticheProdotto,
                                               GeneraImpegniXProduz, InserisciNoteAutomaticheFasiLavorazione, FaseLavorazione, DescProdotto, TipoRiga, Magazzino, ChiaveOrdineProgrammaOri, ChiaveRigaProgrammaOri, CodiceIVA, CentroDiCosto, CalcolaAutoImballo)
            ' The inner overload signals failure with a non-positive key. Turning that into an
            ' exception sends it to the shared log-and-return -1 path.
            If ChiaveRiga <= 0 Then Throw New Exception("er_InserisciRigaOrdineContoLavoro")

            Return ChiaveRiga
        Catch ex As Exception
            ' As in the other overloads, -1 is the only failure signal. The caller's transaction
            ' stays open for the caller to roll back.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

#End Region

End Class
