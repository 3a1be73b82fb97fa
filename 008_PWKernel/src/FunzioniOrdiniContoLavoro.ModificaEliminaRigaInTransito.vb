' Edits and deletes subcontracting order rows kept in the transit table dt_ordter_tran, together
' with their dependent data: automatic notes, request links to job orders, the linked asset
' activity and the maintenance link. Overloads that take only keys open their own connection. The
' ones that write also begin a transaction, delegate to the overload that takes connection and
' transaction, commit on success and roll back on any failure. The inner overloads work inside the
' caller's transaction and report failure by logging and returning False instead of throwing, so a
' caller that passes its own transaction must check the Boolean and roll back itself. A row's
' discounted price is computed by applying nine percentages in cascade.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniContoLavoro

    ''' <summary>
    ''' Updates a transit row. For Collegata rows tied to a job order, it then rebuilds the requests
    ''' and automatic notes from HashNuoveRichieste, whose key is the job-order row key and whose
    ''' value is the quantity as text. Finally, for Collegata or MDO rows, it re-syncs the linked
    ''' asset activity. It never rolls back: on failure it returns False and leaves earlier writes
    ''' pending on DBdataTran.
    ''' </summary>
    Public Function ModificaRigaOrdineContoLavoroInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal DataConsegnaRichiesta As Integer, ByVal Quantita As Double, ByVal UnitaMisura As String, ByVal Prezzo As Double, ByVal Sconto1 As Double, ByVal Sconto2 As Double, ByVal Sconto3 As Double, ByVal Sconto4 As Double, ByVal Sconto5 As Double, ByVal Sconto6 As Double, ByVal Sconto7 As Double, ByVal Sconto8 As Double, ByVal Sconto9 As Double, ByVal ConfermaPrz As TelnoVan.TelnoVan.StatoConfermaPrezzo, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, ByVal HashNuoveRichieste As Hashtable, ByVal FaseLavorazione As String, ByVal DescProdotto As String, ByVal VoceDiCosto As String, ByVal Magazzino As String, ByVal CodiceIVA As String, ByVal CentroDiCosto As String) As Boolean

        Try


            Dim RigaOrdine As RigaOrdineInTransito
            ' The row is read before the update, so TipoRiga, Prodotto, UnitaMisura, Valuta and
            ' CodiceCommessa used below are the stored values, not the new arguments; for example
            ' the asset activity receives RigaOrdine.UnitaMisura, not the UnitaMisura parameter.
            RigaOrdine = RecuperaRigaOrdineContoLavoroInTransito(DBdata, DBdataTran, ChiaveRiga)

            'si modifica la riga
            If Not ModificaRigaOrdineContoLavoroInTransito_Dati(DBdata, DBdataTran, ChiaveRiga, RigaOrdine.TipoRiga, DataConsegnaRichiesta, Quantita, UnitaMisura, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ConfermaPrz, Riferimenti, DataRiferimenti, FaseLavorazione, DescProdotto, VoceDiCosto, Magazzino, CodiceIVA, CentroDiCosto) Then
                ' Throwing sends control to the Catch below, which logs and returns False, so
                ' nothing after this point runs when the row update fails.
                Throw New Exception("ModificaRigaOrdineContoLavoroInTransito_Dati")
            End If


            'Se la riga è di tipo Collegata allora la riga è collegata ad una commessa 
            If RigaOrdine.TipoRiga = TipoRigaCicloAttivo.Collegata Then

                ' Only rows with a job-order code go through the request rebuild; a Collegata row
                ' with an empty CodiceCommessa keeps its notes and request links as they are.
                If RigaOrdine.CodiceCommessa <> "" Then
                    'Restituisce dt_note relative alla tabella DT_ORDTER_TRAN
                    Dim ListaNote As ArrayList
                    ListaNote = PrelevaNoteRigaInTransito(DBdata, DBdataTran, ChiaveRiga)
                    If ListaNote.Count > 0 Then
                        Dim Nota As FunzioniCommenti.Nota
                        For Each Nota In ListaNote
                            ' Only the two automatic note types are removed, because they are
                            ' recreated below for each new request; manual notes survive the edit
                            ' and automatic ones do not pile up across repeated edits.
                            If Nota.CampiCodice("TIPONOTA") = TipoNotaRigaOrdineContoLavoro.Automatica1 _
                                OrElse Nota.CampiCodice("TIPONOTA") = TipoNotaRigaOrdineContoLavoro.Automatica2 Then
                                If Not EliminaNotaRigaInTransito(DBdata, DBdataTran, Nota.Chiave) Then Throw New Exception("er_EliminaNotaRigaOrdine")
                            End If
                        Next
                    End If
                    Dim FunzCommesse As New FunzioniCommessa(Login)
                    Dim FunzRichieste As New FunzioniRichieste(Login)

                    'Si cancellano le richieste fatte per quella riga
                    'si procede con l'inserimento 
                    Dim ListaRichiesteLegate As ArrayList
                    ' Every existing request for this row is deleted together with its link before
                    ' the new ones are inserted, so afterwards the row carries only the requests
                    ' built from HashNuoveRichieste rather than a merge with the old ones.
                    ListaRichiesteLegate = FunzRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, ChiaveRiga)

                    ' prima cancella le richieste togliendo il legame
                    If ListaRichiesteLegate.Count > 0 Then
                        For Each RichiestaRigaLegame As FunzioniRichieste.RichiestaRigaOrdineLegame In ListaRichiesteLegate
                            Dim Richiesta As FunzioniRichieste.Richiesta
                            ' The request is read first so that its Chiave is still available
                            ' after the link that points to it has been removed.
                            Richiesta = FunzRichieste.RecuperaRichiesta(DBdata, DBdataTran, RichiestaRigaLegame.ChiaveRichiesta, False)
                            If Not FunzRichieste.EliminaRichiestaRigaOrdineLegame(DBdata, DBdataTran, RichiestaRigaLegame.ChiaveRichiesta, RichiestaRigaLegame.ChiaveRigaOrdine, RichiestaRigaLegame.ChiaveOrdine, RichiestaRigaLegame.TipoOrdine, RichiestaRigaLegame.Competenza) Then
                                Throw New Exception("er_EliminaRichiestaRigaOrdineLegame")
                            End If
                            If Not FunzRichieste.EliminaRichiesta(DBdata, DBdataTran, Richiesta.Chiave) Then
                                Throw New Exception("er_EliminaRichiesta")
                            End If
                        Next
                    End If


                    'Si crea una nuova richiesta
                    For Each KeyValue As DictionaryEntry In HashNuoveRichieste
                        ' Entries with an empty value or a value not greater than zero are
                        ' skipped; e.g. a value "3" creates a request of 3, while "0" or ""
                        ' creates nothing. Appending "" turns a Nothing value into an empty string
                        ' before the comparison. A non-numeric value makes decimal.Parse throw,
                        ' which fails the whole edit.
                        If KeyValue.Value & "" <> "" AndAlso decimal.Parse(KeyValue.Value) > 0 Then

                            Dim ChiaveNuovaRichiesta As Integer
                            ' The key is used both as the job-order row for the request and,
                            ' below, to read that row's details for the note text.
                            ChiaveNuovaRichiesta = FunzRichieste.InserisciRichiestaDaCommessa(DBdata, DBdataTran, RigaOrdine.Prodotto, RigaOrdine.UnitaMisura, decimal.Parse(KeyValue.Value), KeyValue.Key, RigaOrdine.CodiceCommessa) 'in questo metodo è prevista la gestione del carico evaso e non evaso
                            '  e di conseguenza anche del loro evento. Non c'è bisogno di gestire gli eventi
                            '  qui
                            If ChiaveNuovaRichiesta <= 0 Then
                                ' A key of zero or less is treated as a failed insertion.
                                Throw New Exception("er_InserisciRichiestaDaCommessa")
                            End If

                            ' The link carries the full requested quantity, the row's production
                            ' line and the new requested delivery date, so it reflects this edit
                            ' rather than the stored row.
                            If Not FunzRichieste.InserisciRichiesteRigheOrdiniLegami(DBdata, DBdataTran, ChiaveNuovaRichiesta, 0, TipoOrdine.ContoLavoro, _
                                                                     ChiaveRiga, decimal.Parse(KeyValue.Value), RigaOrdine.LineaProduzione, _
                                                                     DataConsegnaRichiesta) Then
                                Throw New Exception("er_InserisciRichiesteRigheOrdiniLegami")
                            End If

                            'Se l'inserimento va a buon fine vengono messe due note nella riga
                            Dim dettaglioRigaCommessa As FunzioniCommessa.DettaglioRigaCommessa = FunzCommesse.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, KeyValue.Key)

                            ' The first automatic note holds the job-order row's full code; both
                            ' notes written here are the ones the next edit removes at its start.
                            Dim TestoNota As String = dettaglioRigaCommessa.CodiceCompleto
                            If Not InserisciNotaRigaInTransito(DBdata, DBdataTran, ChiaveRiga, TestoNota, TipoNotaRigaOrdineContoLavoro.Automatica1, False) Then
                                Throw New Exception("er_InserisciNotaRigaInTransito")
                            End If
                            ' The quantity is printed with two decimals in the current culture and
                            ' the date is today's, not the requested delivery date; e.g. a value
                            ' of 12 reads "Richiesta di 12,00 pezzi" under an Italian culture.
                            TestoNota = "Richiesta di " & decimal.Parse(KeyValue.Value).ToString("N2") & " pezzi fatta da " & Login.DescrizioneUtente & " il " & DateTime.Now.ToString("dd/MM/yyyy") & " per il componente " & dettaglioRigaCommessa.CodiceCompleto
                            If Not InserisciNotaRigaInTransito(DBdata, DBdataTran, ChiaveRiga, TestoNota, TipoNotaRigaOrdineContoLavoro.Automatica2, False) Then
                                Throw New Exception("er_InserisciNotaRigaInTransito")
                            End If

                        End If


                    Next

                End If
            End If

            ' The asset activity is synced for both Collegata and MDO rows, independently of the
            ' job-order check above; other row types leave it untouched.
            If RigaOrdine.TipoRiga = TipoRigaCicloAttivo.Collegata OrElse RigaOrdine.TipoRiga = TipoRigaCicloAttivo.MDO Then

                Dim FCespiti As New FunzioniCespiti(Login)

                Dim UsaDitta As Boolean = True
                ' USADITTA defaults to True when the parameter is absent or empty; any text other
                ' than a Boolean literal makes Boolean.Parse throw and fails the edit.
                Dim ParamCespiti As Dictionary(Of String, String) = Utility.GetParameters("GestioneCespiti", "")
                If ParamCespiti.ContainsKey("USADITTA") AndAlso ParamCespiti("USADITTA") <> "" Then
                    UsaDitta = Boolean.Parse(ParamCespiti("USADITTA"))
                End If
                ' The activity is looked up by this row's key; a Chiave of zero or less means no
                ' activity is linked, and the update is skipped without error.
                Dim Attivita As FunzioniCespiti.AttivitaOrdine = FCespiti.RecuperaAttivitaOrdineDaChiaveOrdine(DBdata, DBdataTran, FunzioniCespiti.TipoCosto.ContoLavoro, -1, ChiaveRiga, UsaDitta)
                If Attivita.Chiave > 0 Then
                    Dim ValorePrezzo As Decimal = CDec(Prezzo)
                    Dim TassoDiCambio As Decimal = 0
                    ' The price is converted using today's date, not the order date, so the
                    ' company-currency value can change between two edits of the same price.
                    Dim PrezzoValutaAzienda As Decimal = Utility.CambioValuta(DBdata, DBdataTran, Login.ValutaAzienda, RigaOrdine.Valuta, Date.Now.ToString("yyyyMMdd"), ValorePrezzo, TassoDiCambio)
                    Dim UnitaMisuraRighe As String = RigaOrdine.UnitaMisura 'dt_Pr_Uni
                    ' When the row is already in company currency the rate is forced to 1
                    ' afterwards, whatever the conversion left in TassoDiCambio.
                    If RigaOrdine.Valuta = Login.ValutaAzienda Then TassoDiCambio = 1
                    ' Labour rows are stored with quantity 1, so the activity uses the same quantity.
                    Dim QuantitaAttivita As Double = Quantita
                    ' Lavorazione rows also store quantity 1 in the row update, but they never
                    ' reach this branch, so only MDO needs the override here.
                    If RigaOrdine.TipoRiga = TipoRigaCicloAttivo.MDO Then QuantitaAttivita = 1
                    ' Only price, currency, rate, unit and quantity come from this edit; the
                    ' practice fields, cost type, asset and the Analizzato and Manuale flags are
                    ' passed back as read from the existing activity.
                    If Not FCespiti.ModificaAttivitaOrdine(DBdata, DBdataTran, Attivita.Chiave, Attivita.TipoCosto, Attivita.Cespite, Attivita.ChiavePratica, Attivita.ChiaveAttivitaPratica, Attivita.NumeroPratica, Attivita.DataPratica, Attivita.OggettoPratica, Attivita.TipoCostoPratica, -1, ChiaveRiga, "", 0, "", PrezzoValutaAzienda, RigaOrdine.Valuta, TassoDiCambio, ValorePrezzo, UnitaMisuraRighe, QuantitaAttivita, Attivita.Analizzato, Attivita.Manuale, UsaDitta) Then
                        Throw New Exception("Er_ModificaAttivitaOrdine_" & Attivita.Chiave)
                    End If
                End If


            End If

            Return True

        Catch Err As Exception
            ' Any exception, including those thrown above for helper failures, is logged and
            ' turned into False; writes already made on DBdataTran stay pending until the caller
            ' decides.
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Overwrites every editable column of one transit row by key and stamps the change time, user
    ''' and application. Rows of type MDO or Lavorazione always store quantity 1 whatever the
    ''' argument says.
    ''' </summary>
    Private Function ModificaRigaOrdineContoLavoroInTransito_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal TipoRiga As TipoRigaCicloAttivo, ByVal DataConsegnaRichiesta As Integer, ByVal Quantita As Double, ByVal UnitaMisura As String, ByVal Prezzo As Double, ByVal Sconto1 As Double, ByVal Sconto2 As Double, ByVal Sconto3 As Double, ByVal Sconto4 As Double, ByVal Sconto5 As Double, ByVal Sconto6 As Double, ByVal Sconto7 As Double, ByVal Sconto8 As Double, ByVal Sconto9 As Double, ByVal ConfermaPrz As TelnoVan.TelnoVan.StatoConfermaPrezzo, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, ByVal FaseLavorazione As String, ByVal DescProdotto As String, ByVal VoceDiCosto As String, ByVal Magazzino As String, ByVal CodiceIVA As String, ByVal CentroDiCosto As String) As Boolean

        Try

            If TipoRiga = TipoRigaCicloAttivo.MDO OrElse TipoRiga = TipoRigaCicloAttivo.Lavorazione Then Quantita = 1

            Dim sqlTrim As String
            sqlTrim = "UPDATE dt_ordter_tran"
            sqlTrim &= " SET PWDATA=CURRENT_TIMESTAMP,"
            sqlTrim &= " PWUTENTE='" & Login.Utente & "',"
            sqlTrim &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"

            sqlTrim &= " DATACONSEGNARICHIESTA=" & DataConsegnaRichiesta & ","
            ' Numbers are rounded to six decimals and any comma is replaced with a dot so a
            ' decimal-comma culture still yields a valid SQL literal; e.g. 12.3456789 becomes
            ' "12.345679" whichever decimal separator the culture uses.
            sqlTrim &= " QUANTITA=" & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            sqlTrim &= " UM='" & Utility.ValidateString(UnitaMisura & "") & "',"
            sqlTrim &= " PREZZO=" & Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            sqlTrim &= " SCONTO1=" & Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
            sqlTrim &= " SCONTO2=" & Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
            sqlTrim &= " SCONTO3=" & Math.Round(Sconto3, 6).ToString.Replace(",", ".") & ","
            sqlTrim &= " SCONTO4=" & Math.Round(Sconto4, 6).ToString.Replace(",", ".") & ","
            sqlTrim &= " SCONTO5=" & Math.Round(Sconto5, 6).ToString.Replace(",", ".") & ","
            sqlTrim &= " SCONTO6=" & Math.Round(Sconto6, 6).ToString.Replace(",", ".") & ","
            sqlTrim &= " SCONTO7=" & Math.Round(Sconto7, 6).ToString.Replace(",", ".") & ","
            sqlTrim &= " SCONTO8=" & Math.Round(Sconto8, 6).ToString.Replace(",", ".") & ","
            sqlTrim &= " SCONTO9=" & Math.Round(Sconto9, 6).ToString.Replace(",", ".") & ","
            ' The enum value is concatenated as its underlying integer.
            sqlTrim &= " PREZZODADEFINIRE=" & ConfermaPrz & ","
            sqlTrim &= " RIFERIMENTI='" & Utility.ValidateString(Riferimenti & "") & "',"
            sqlTrim &= " DATARIFERIMENTI=" & DataRiferimenti & ","
            sqlTrim &= " FASELAVORAZIONE='" & Utility.ValidateString(FaseLavorazione & "") & "',"
            sqlTrim &= " DESCPRODOTTO='" & Utility.ValidateString(DescProdotto) & "',"
            sqlTrim &= " VOCEDICOSTO='" & Utility.ValidateString(VoceDiCosto) & "',"
            sqlTrim &= " CENTRODICOSTO='" & Utility.ValidateString(CentroDiCosto) & "',"
            sqlTrim &= " MAGAZZINO='" & Utility.ValidateString(Magazzino & "") & "',"
            sqlTrim &= " CODICEIVA='" & Utility.ValidateString(CodiceIVA) & "'"

            sqlTrim &= " WHERE CHIAVE=" & ChiaveRiga

            Dim sqlPulisci As New OdbcCommand(sqlTrim, DBdata, DBdataTran)
            Dim recordAffetted As Integer = sqlPulisci.ExecuteNonQuery()

            ' Exactly one row must match; a missing key (zero rows) or a duplicate key is reported
            ' as a failure.
            If recordAffetted <> 1 Then
                Throw New Exception("er_ModificaRigaOrdineContoLavoroInTransito")
            End If

            Return True

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Own-transaction wrapper: the delete is committed only if the whole cascade in the inner
    ''' overload succeeds.
    ''' </summary>
    Public Function EliminaRigaOrdineContoLavoroInTransito(ByVal Chiave As Integer) As Boolean

        'Dichiarazione della connessione al database aziendale
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try

            'Apro la connessione al database aziendale
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'Inizio la transazione
            DBdataTran = DBdata.BeginTransaction()

            Dim Result As Boolean = EliminaRigaOrdineContoLavoroInTransito(DBdata, DBdataTran, Chiave)
            If Not Result Then Throw New Exception("er_EliminaRigaOrdineContoLavoroInTransito")

            DBdataTran.Commit()
            DBdata.Close()
            Return Result

        Catch Err As Exception
            ' Rolling back also restores any notes, links and activity the inner method had
            ' already deleted before failing.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(Err, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Deletes a transit row and everything hanging off it, in order: notes, maintenance link, the
    ''' row itself, request links and the asset activity, all inside the caller's transaction.
    ''' </summary>
    Public Function EliminaRigaOrdineContoLavoroInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer) As Boolean
        Try

            Dim FunzLegami As New FunzioniLegami(Login)
            Dim RigaOrdine As RigaOrdineInTransito = RecuperaRigaOrdineContoLavoroInTransito(DBdata, DBdataTran, ChiaveRiga)

            'punto 1)
            If Not RigaOrdine.Chiave > 0 Then
                Throw New Exception("er_RigaOri_" & ChiaveRiga)
            End If

            'punto 2)
            If Not RigaOrdine.ListaNote Is Nothing Then
                Dim NotaRiga As FunzioniCommenti.Nota
                For Each NotaRiga In RigaOrdine.ListaNote
                    ' cancellazione nota
                    If Not EliminaNotaRigaInTransito(DBdata, DBdataTran, NotaRiga.Chiave) Then
                        Throw New Exception("er_EliminaNotaRigaInTransito_" & NotaRiga.Chiave)
                    End If

                Next
            End If

            Dim FAttrezzature As New FunzioniAttrezzature(Login)
            Dim ChiaveLavEst As Integer
            ChiaveLavEst = FAttrezzature.RecuperaChiaveDaLavorazioneEsterna(DBdata, DBdataTran, 0, ChiaveRiga)
            ' The lookup result has three cases: -1 is an error, 0 means no external-work record,
            ' and a positive key means a record whose maintenance link is cleared by passing 0 and
            ' 0.
            If ChiaveLavEst = -1 Then
                Throw New Exception("Er_RecuperaChiaveDaLavorazioneEsterna")
            ElseIf ChiaveLavEst > 0 Then
                ' in questo momento, quando viene eliminata una riga di ordine conto lavoro
                '  dobbiamo scollegare la manutenzione se è in corso di collegamento
                If Not FAttrezzature.CollegaContrManutenOrdineContoLavoro(DBdata, DBdataTran, ChiaveLavEst, 0, 0) Then
                    Throw New Exception("Er_CollegaContrManutenOrdineContoLavoro")
                End If
            End If
            ' cancellazione riga conto lavoro in transito
            Dim ConditionParams As New System.Collections.Specialized.StringCollection()
            ConditionParams.Add("CHIAVE=" & ChiaveRiga)
            ' Exactly one record must be deleted; zero or more than one aborts the cascade.
            Dim RecordAffected As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordter_tran", ConditionParams)
            If RecordAffected <> 1 Then
                Throw New Exception("er_EliminaRigaOrdineContoLavoroInTransito")
            End If


            'punto2bis): elimina legami tra righe ordini ed eventuali commesse su richieste
            Dim FunzRichieste As New FunzioniRichieste(Login)
            Dim ListaRichiesteLegate As ArrayList
            ' The links are found by row key after the row itself is gone; the requests themselves
            ' are not deleted here, only the links, using the overload with the extra True
            ' argument.
            ListaRichiesteLegate = FunzRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, ChiaveRiga)
            If Not ListaRichiesteLegate Is Nothing Then
                For Each RichiestaRigaLegame As FunzioniRichieste.RichiestaRigaOrdineLegame In ListaRichiesteLegate
                    Dim esito As Boolean = FunzRichieste.EliminaRichiestaRigaOrdineLegame(DBdata, DBdataTran, RichiestaRigaLegame.ChiaveRichiesta, RichiestaRigaLegame.ChiaveRigaOrdine, RichiestaRigaLegame.ChiaveOrdine, RichiestaRigaLegame.TipoOrdine, RichiestaRigaLegame.Competenza, True)
                    If Not esito Then
                        Throw New Exception("er_EliminaRichiestaRigaOrdineLegame")
                    End If
                Next
            End If

            'punto 3):
            Dim FCespiti As New FunzioniCespiti(Login)
            Dim UsaDitta As Boolean = True
            Dim ParamCespiti As Dictionary(Of String, String) = Utility.GetParameters("GestioneCespiti", "")
            If ParamCespiti.ContainsKey("USADITTA") AndAlso ParamCespiti("USADITTA") <> "" Then
                UsaDitta = Boolean.Parse(ParamCespiti("USADITTA"))
            End If
            ' The activity is found the same way as in the edit path, and ParamCespiti is passed
            ' on to the delete.
            Dim Attivita As FunzioniCespiti.AttivitaOrdine = FCespiti.RecuperaAttivitaOrdineDaChiaveOrdine(DBdata, DBdataTran, FunzioniCespiti.TipoCosto.ContoLavoro, -1, ChiaveRiga.ToString, UsaDitta)
            If Attivita.Chiave > 0 Then
                If Not FCespiti.EliminaAttivitaOrdine(DBdata, DBdataTran, Attivita.Chiave, UsaDitta, ParamCespiti) Then
                    Throw New Exception("Er_EliminaAttivitaOrdine")
                End If
            End If

            Return True

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Own-transaction wrapper: all transit rows created from the triangulation DDT row are deleted
    ''' together or not at all.
    ''' </summary>
    Public Function EliminaRigaOrdineContoLavoroInTransitoDaChiaveRigaDDTTriangolazione(ByVal ChiaveRigaDDTTriangolazione As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            Dim Result As Boolean = EliminaRigaOrdineContoLavoroInTransitoDaChiaveRigaDDTTriangolazione(DBdata, DBdataTran, ChiaveRigaDDTTriangolazione)
            If Not Result Then Throw New Exception("EliminaRigaOrdineContoLavoroInTransitoDaChiaveRigaDDTTriangolazione")

            DBdataTran.Commit()
            DBdata.Close()
            Return Result

        Catch Err As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(Err, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Deletes every transit row created from a given triangulation DDT row, running the full
    ''' cascade for each. The first failure stops the loop and returns False, with the earlier
    ''' deletions still pending in the transaction.
    ''' </summary>
    Public Function EliminaRigaOrdineContoLavoroInTransitoDaChiaveRigaDDTTriangolazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaDDTTriangolazione As Integer) As Boolean

        Try

            Dim sql As String

            sql = "SELECT CHIAVE FROM dt_ordter_tran WHERE CHIAVERIGADDTTRIANGOLAZIONE=" & ChiaveRigaDDTTriangolazione

            Dim sqlComm As OdbcCommand

            ' With no transaction the query runs on the bare connection, and the deletes below
            ' receive Nothing as their transaction too.
            If DBdataTran Is Nothing Then
                sqlComm = New OdbcCommand(sql, DBdata)
            Else
                sqlComm = New OdbcCommand(sql, DBdata, DBdataTran)
            End If

            Dim objDbReader As OdbcDataReader
            objDbReader = sqlComm.ExecuteReader

            Try
                While objDbReader.Read
                    ' The reader stays open while each row is deleted on the same connection; the
                    ' Finally closes it even when a deletion throws.
                    If Not EliminaRigaOrdineContoLavoroInTransito(DBdata, DBdataTran, objDbReader.Item("CHIAVE")) Then
                        Throw New Exception("er_EliminaRigaOrdineContoLavoroInTransito_" & objDbReader.Item("CHIAVE"))
                    End If
                End While
            Finally
                objDbReader.Close()
            End Try

            Return True

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Opens a connection without a transaction because it only reads. On failure no value is
    ''' returned explicitly, so the caller receives 0, the same as for a row with zero price.
    ''' </summary>
    Public Function CalcolaPrezzoScontatoRigaOrdineInTransito(ByVal ChiaveRigaOrdineInTransito As Integer) As Double

        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim result As Double = CalcolaPrezzoScontatoRigaOrdineInTransito(DBdata, Nothing, ChiaveRigaOrdineInTransito)
            DBdata.Close()
            Return result

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    Public Function CalcolaPrezzoScontatoRigaOrdineInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaOrdineInTransito As Integer) As Double

        Try

            ' The row is read inside the caller's transaction when one is given, so uncommitted
            ' edits are seen.
            Dim RigaOrdine As RigaOrdineInTransito = RecuperaRigaOrdineContoLavoroInTransito(DBdata, DBdataTran, ChiaveRigaOrdineInTransito, False)

            Dim result As Double = CalcolaPrezzoScontatoRigaOrdineInTransito(RigaOrdine)

            Return result

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try

    End Function

    ''' <summary>
    ''' Pure computation on an already loaded row: Prezzo is reduced by each nonzero discount in
    ''' turn. A zero price returns 0 without looking at the discounts, and a negative discount
    ''' raises the price; e.g. 100 with Sconto1=-10 gives 110.
    ''' </summary>
    Public Function CalcolaPrezzoScontatoRigaOrdineInTransito(ByVal RigaOrdine As RigaOrdineInTransito) As Double

        Try

            Dim prezzo As Double = RigaOrdine.Prezzo
            If prezzo <> 0 Then
                ' Discounts are applied in cascade on the already reduced price, not summed. For
                ' example, price 100 with Sconto1=10 and Sconto2=5 gives 100 → 90 → 85.5, not 85.
                ' Sconto1 through Sconto9 are applied in order, and a zero discount leaves the
                ' price unchanged.
                If RigaOrdine.Sconto1 <> 0 Then prezzo -= prezzo * RigaOrdine.Sconto1 / 100
                If RigaOrdine.Sconto2 <> 0 Then prezzo -= prezzo * RigaOrdine.Sconto2 / 100
                If RigaOrdine.Sconto3 <> 0 Then prezzo -= prezzo * RigaOrdine.Sconto3 / 100
                If RigaOrdine.Sconto4 <> 0 Then prezzo -= prezzo * RigaOrdine.Sconto4 / 100
                If RigaOrdine.Sconto5 <> 0 Then prezzo -= prezzo * RigaOrdine.Sconto5 / 100
                If RigaOrdine.Sconto6 <> 0 Then prezzo -= prezzo * RigaOrdine.Sconto6 / 100
                If RigaOrdine.Sconto7 <> 0 Then prezzo -= prezzo * RigaOrdine.Sconto7 / 100
                If RigaOrdine.Sconto8 <> 0 Then prezzo -= prezzo * RigaOrdine.Sconto8 / 100
                If RigaOrdine.Sconto9 <> 0 Then prezzo -= prezzo * RigaOrdine.Sconto9 / 100
            End If

            Return prezzo

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            ' An exception yields 0, which cannot be told apart from a genuine zero price.
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Inserimento nota di una riga d'ordine in transito
    ''' </summary>
    ''' <param name="ChiaveRiga">Chiave della riga d'ordine in transito</param>
    ''' <param name="Nota">Testo della nota</param>
    ''' <param name="TipoNota">Tipo della nota</param>
    ''' <param name="RiportaNotaSuOrdine">True se la nota riga va riportata anche sull'ordine</param>
    ''' <returns>True O False</returns>
    Public Function InserisciNotaRigaInTransito(ByVal ChiaveRiga As Integer, ByVal Nota As String, ByVal TipoNota As TipoNotaRigaOrdineContoLavoro, ByVal RiportaNotaSuOrdine As Boolean) As Boolean

        'Dichiarazione della connessione al database aziendale
        Dim DBdata As New OdbcConnection
        ' Kept as Nothing until BeginTransaction succeeds so the Catch rolls back only a
        ' transaction that actually exists.
        Dim DBdataTran As OdbcTransaction = Nothing
        Try

            'Apro la connessione al database aziendale
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'Inizio la transazione
            DBdataTran = DBdata.BeginTransaction()

            ' The note is written in its own transaction, so it is committed alone and nothing is
            ' left behind if the insertion fails.
            If Not InserisciNotaRigaInTransito(DBdata, DBdataTran, ChiaveRiga, Nota, TipoNota, RiportaNotaSuOrdine) Then Throw New Exception("er_InserisciNotaRigaInTransito")

            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch Err As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(Err, Login.Utente)
            Return False
        Finally
            ' The Finally closes the connection on every path, including after a failed Commit or
            ' Rollback.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

End Class
