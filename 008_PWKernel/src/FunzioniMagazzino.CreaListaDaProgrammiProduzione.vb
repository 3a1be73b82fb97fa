' Builds warehouse picking lists from a comma-separated set of production program keys. Each
' program is loaded once and grouped by plant. For each plant, the committed quantities on the
' bill-of-materials lines of its orders are first recalculated against their job-order detail
' rows. GeneraListaProdottiPerListaPrelievo then supplies the products to pick, and each group it
' returns becomes a list header with rows and derived lists. Every program of the plant is then
' flagged as having its list generated. Order and job-order detail lookups are cached in
' dictionaries shared by all plants, and any exception is logged and turns the result into
' Nothing.
Imports TelnoVan
Imports System.Web
Partial Public Class FunzioniMagazzino

    ''' <summary>
    ''' Returns the keys of the created lists in creation order, or Nothing on any failure. All
    ''' writes go through DBdata and DBdataTran, and no rollback happens here, so rows written
    ''' before a failure remain until the caller rolls back its transaction. ChiaveListaRicreazione
    ''' is passed unchanged to every inserted list header.
    ''' </summary>
    Public Function CreaListaMovimentazioneDaProgrammiProduzione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                                 ChiaviProgrammi As String, EscludiProdotti As String, UbicazioneOrigine As String, UbicazioneDestinazione As String, _
                                                                 CreaListaPerOrdine As Boolean, DisabilitaControlloListe As Boolean, Optional ChiaveListaRicreazione As Integer = 0) As List(Of Integer)

        ' Second connection used only for reads (job-order detail rows and product descriptions),
        ' kept outside DBdataTran; the Finally block closes it on every exit path.
        Dim DBLocal As New Odbc.OdbcConnection
        Try
            DBLocal.ConnectionString = Login.DBAziendaString
            DBLocal.Open()

            Dim FunzioniOrdini As New FunzioniOrdiniProduzione(Login)
            Dim FunzioniCommessa As New FunzioniCommessa(Login)

            Dim ListeCreate As New List(Of Integer)
            Dim CodiceCommesse As New List(Of String)
            ' Caches shared across all plants: each order and each job-order detail row is read at
            ' most once per call, even when several programs point to it.
            Dim OrdiniProcessati As New Dictionary(Of Integer, FunzioniOrdiniProduzione.OrdineProduzione)
            Dim ProgrammiProcessati As New Dictionary(Of Integer, FunzioniOrdiniProduzione.ProgrammaProduzione)
            ' Order key to comma-joined program keys, built as programs are visited; for example,
            ' order 12 reached from programs 5 and 7 becomes "5,7".
            Dim ElencoProgrammiPerOrdine As New Dictionary(Of Integer, String)
            Dim DettagliRigheCommessaProcessate As New Dictionary(Of Integer, FunzioniCommessa.DettaglioRigaCommessa)

            Dim ObjOrdineProduzione As New FunzioniOrdiniProduzione.OrdineProduzione
            Dim ObjDettaglioRigaCommessa As New FunzioniCommessa.DettaglioRigaCommessa

            ' The CONFLISTPRELORDPROD parameter names the list configuration to use; when it is
            ' absent or blank, the default-constructed ListaMagazzinoDefault is used as is.
            Dim ConfigGestioneMagazzino = Utility.GetParameters("GestioneMagazzino", "", True)
            Dim ConfigListaMagazzino As New ListaMagazzinoDefault
            If ConfigGestioneMagazzino.ContainsKey("CONFLISTPRELORDPROD") AndAlso (ConfigGestioneMagazzino("CONFLISTPRELORDPROD") & "").Trim <> "" Then
                ConfigListaMagazzino = RecuperaConfigurazioneListaDefault(DBdata, DBdataTran, ConfigGestioneMagazzino("CONFLISTPRELORDPROD"))
                ' A configured name that resolves to no configuration is treated as an error
                ' rather than silently falling back to the default.
                If (ConfigListaMagazzino.Codice & "").Trim = "" Then
                    Throw New Exception("er_RecuperaConfigurazioneListaDefault_" & ConfigGestioneMagazzino("CONFLISTPRELORDPROD"))
                End If
            End If

            ' Plant code to its programs, so that lists and progress flags are produced one plant
            ' at a time.
            Dim ProgrammiDiProduzione As New Dictionary(Of String, List(Of FunzioniOrdiniProduzione.ProgrammaProduzione))
            Dim TempKeys As New HashSet(Of Integer)
            ' Each piece is converted to Integer when added to the HashSet, so "5,7,5" processes
            ' programs 5 and 7 once each, while an empty or non-numeric piece throws and the call
            ' returns Nothing.
            For Each ChiaveProgramma In ChiaviProgrammi.Split(",")
                'Controllo doppioni
                If Not TempKeys.Add(ChiaveProgramma) Then Continue For
                Dim ObjProgrammaProduzione As FunzioniOrdiniProduzione.ProgrammaProduzione = FunzioniOrdini.RecuperaProgrammaProduzione(DBdata, DBdataTran, Integer.Parse(ChiaveProgramma))
                ' A key of zero or less from the lookup means the program was not found.
                If ObjProgrammaProduzione.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaProgrammaProduzione_" & ChiaveProgramma)
                End If

                TempKeys.Add(ChiaveProgramma)
                Dim ListaProgrammaImpianto As List(Of FunzioniOrdiniProduzione.ProgrammaProduzione) = Nothing
                If Not ProgrammiDiProduzione.TryGetValue(ObjProgrammaProduzione.Impianto, ListaProgrammaImpianto) Then
                    ListaProgrammaImpianto = New List(Of FunzioniOrdiniProduzione.ProgrammaProduzione)
                    ProgrammiDiProduzione(ObjProgrammaProduzione.Impianto) = ListaProgrammaImpianto
                End If

                ListaProgrammaImpianto.Add(ObjProgrammaProduzione)
            Next

            'Controllo presenza di distinta per l'ordine
            'e decremento in QUANTITAIMPEGNATA
            'MULTIMPIANTO
            For Each KVPair In ProgrammiDiProduzione
                ' Program keys of the current plant, used both to generate the product list and to
                ' set the progress flag at the end.
                Dim ChiaviProgrammiImpianto As List(Of Integer) = KVPair.Value.Select(Function(P) P.Chiave).ToList

                For Each programma In KVPair.Value
                    ' Looks in the order cache first and fetches from the database only on a miss,
                    ' collecting each non-empty job-order code once into CodiceCommesse.
                    If Not OrdiniProcessati.TryGetValue(programma.ChiaveOrdine, ObjOrdineProduzione) Then
                        ObjOrdineProduzione = FunzioniOrdini.RecuperaRigaOrdineProduzione(DBdata, DBdataTran, programma.ChiaveOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                        If ObjOrdineProduzione.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaRigaOrdineProduzione_" & programma.Chiave)
                        Else
                            If ObjOrdineProduzione.CodiceCommessa <> "" AndAlso Not CodiceCommesse.Contains(ObjOrdineProduzione.CodiceCommessa) Then CodiceCommesse.Add(ObjOrdineProduzione.CodiceCommessa)
                            OrdiniProcessati.Add(programma.ChiaveOrdine, ObjOrdineProduzione)
                        End If
                    End If

                    If ObjOrdineProduzione.Chiave <= 0 Then
                        Throw New Exception("er_ObjOrdineProduzione_" & programma.Chiave)
                    Else
                        If ElencoProgrammiPerOrdine.ContainsKey(ObjOrdineProduzione.Chiave) Then
                            ElencoProgrammiPerOrdine(ObjOrdineProduzione.Chiave) &= "," & programma.Chiave
                        Else
                            ElencoProgrammiPerOrdine.Add(ObjOrdineProduzione.Chiave, programma.Chiave)
                        End If
                    End If
                    ' Nothing signals a failed read; an empty bill of materials simply skips the
                    ' quantity recalculation.
                    Dim ObjDistinta As ArrayList = FunzioniOrdini.RecuperaDistinteOrdine(DBdata, DBdataTran, ObjOrdineProduzione.Chiave, "")
                    If ObjDistinta Is Nothing Then
                        Throw New Exception("er_RecuperaDistinteOrdine_" & ObjOrdineProduzione.Chiave)
                    Else
                        For Each ObjDistintaOrdine As FunzioniOrdiniProduzione.DistintaOrdine In ObjDistinta
                            ' Only bill-of-materials lines linked to a job-order detail row take
                            ' part in the committed-quantity recalculation.
                            If ObjDistintaOrdine.ChiaveDettaglioRigaCommessa > 0 Then
                                If Not DettagliRigheCommessaProcessate.ContainsKey(ObjDistintaOrdine.ChiaveDettaglioRigaCommessa) Then
                                    ' The detail row is read through DBLocal, not through DBdata
                                    ' and its transaction.
                                    ObjDettaglioRigaCommessa = FunzioniCommessa.RecuperaDettaglioRigaCommessa(DBLocal, ObjDistintaOrdine.ChiaveDettaglioRigaCommessa)
                                    If ObjDettaglioRigaCommessa.Chiave <= 0 Then
                                        Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & ObjDistintaOrdine.ChiaveDettaglioRigaCommessa)
                                    Else
                                        DettagliRigheCommessaProcessate.Add(ObjDistintaOrdine.ChiaveDettaglioRigaCommessa, ObjDettaglioRigaCommessa)
                                    End If
                                End If
                                ObjDettaglioRigaCommessa = DettagliRigheCommessaProcessate(ObjDistintaOrdine.ChiaveDettaglioRigaCommessa)

                                ' Remaining job-order quantity after this line's own commitment;
                                ' for example, 100 in the job order with 30 committed here leaves
                                ' 70.
                                ObjDettaglioRigaCommessa.QuantitaInCommessa -= ObjDistintaOrdine.QuantitaImpegnata
                                ' Finds the other active lines (empty STATO, matching or empty
                                ' DITTA) that commit against the same detail row, excluding this
                                ' line and lines whose production order has status 'C'.
                                Dim SQLCheckCommessa As String = "SELECT * FROM dt_ordprz_dis AS DIS LEFT JOIN dt_ordprz AS PROD ON DIS.CHIAVEORDINE = PROD.CHIAVE " & _
                                                                 " WHERE (DIS.STATO IS NULL OR DIS.STATO='') AND (DIS.DITTA IS NULL OR DIS.DITTA='' OR DIS.DITTA=?)" & _
                                                                 " AND DIS.CHIAVE <> " & ObjDistintaOrdine.Chiave & " AND DIS.CHIAVEDETTAGLIORIGACOMMESSA = " & ObjDettaglioRigaCommessa.Chiave & _
                                                                 " AND PROD.STATOORDINE NOT IN ('C')"
                                Dim CommandSelect As Odbc.OdbcCommand = Nothing
                                If DBdataTran Is Nothing Then
                                    CommandSelect = New Odbc.OdbcCommand(SQLCheckCommessa, DBdata)
                                Else
                                    CommandSelect = New Odbc.OdbcCommand(SQLCheckCommessa, DBdata, DBdataTran)
                                End If
                                ' ODBC binds "?" placeholders by position, so this single value
                                ' fills the DITTA test; a missing company becomes an empty string.
                                CommandSelect.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
                                Dim Adapter As New Odbc.OdbcDataAdapter(CommandSelect)
                                Dim TableDistinteCommessa As New DataTable
                                Adapter.Fill(TableDistinteCommessa)
                                ' Subtracts the other lines' commitments until nothing remains:
                                ' with 70 left and other lines committing 50 and 40, the value
                                ' goes to 20 and then to -20, and the loop stops.
                                For Each ObjDistintaCommessa In TableDistinteCommessa.Rows
                                    ObjDettaglioRigaCommessa.QuantitaInCommessa -= ObjDistintaCommessa("QUANTITAIMPEGNATA")
                                    If ObjDettaglioRigaCommessa.QuantitaInCommessa <= 0 Then
                                        Exit For
                                    End If
                                Next
                                ' Only a positive remainder is written back to this line; with 70
                                ' left and a single other line of 50, the update receives 20.
                                If ObjDettaglioRigaCommessa.QuantitaInCommessa > 0 Then
                                    'Aggiornamento rimanenza
                                    If Not FunzioniOrdini.AggiornaQuantitaImpegnataDistintaOrdnieProduzione(DBdata, DBdataTran, _
                                                                                                 ObjDistintaOrdine, ObjDettaglioRigaCommessa.QuantitaInCommessa) Then
                                        Throw New Exception("er_AggiornaQuantitaImpegnataDistintaOrdnieProduzione_" & ObjDistintaOrdine.Chiave)
                                    End If
                                End If
                            End If
                        Next

                    End If
                Next


                'Generazione liste
                'Dictionary chiave ordine - hashtable (codice commessa - hashtable prodotti)
                Dim RisultatoListaMovimentazione As Dictionary(Of Integer, Hashtable) = FunzioniOrdini.GeneraListaProdottiPerListaPrelievo(DBdata, DBdataTran, String.Join(",", ChiaviProgrammiImpianto), EscludiProdotti, CreaListaPerOrdine, DisabilitaControlloListe)
                ' Nothing means the generation failed; the error text carries the plant's program
                ' keys.
                If RisultatoListaMovimentazione Is Nothing Then
                    Throw New Exception("er_GeneraListaProdottiPerListaPrelievo_" & String.Join(",", ChiaviProgrammiImpianto))
                End If

                For Each KeyValueImpianto In RisultatoListaMovimentazione
                    ' A fresh number is drawn from the configured counter for every list about to
                    ' be created, before its header is written.
                    Dim NuovoNumeroLista As String = RecuperaProssimoNumeroLista(DBdata, DBdataTran, (ConfigListaMagazzino.CodiceContatore & "").Trim, True)
                    If (NuovoNumeroLista & "").Trim = "" Then
                        Throw New Exception("er_RecuperaProssimoNumeroLista_" & (ConfigListaMagazzino.CodiceContatore & "").Trim)
                    End If
                    ' Per list: job-order code to product key to the first row key and quantity
                    ' inserted for that product.
                    Dim ProdottiOrdiniProduzione As New Dictionary(Of String, Dictionary(Of String, Tuple(Of Integer, Decimal)))
                    Dim RigheListeCreate As New Dictionary(Of Integer, RigaListaMovimentazione)
                    Dim PresenteDistinta As New Dictionary(Of Integer, Boolean)

                    Dim CodiceCommessa As String = ""
                    Dim Numeri_Progr As String = ""
                    Dim CodiceProdotto As String = ""
                    Dim DescrizioneProdotto As String = ""
                    Dim ChiaviProgrammiLista As String = ""

                    ' Key 0 marks a list spanning several orders of the plant; any other key is
                    ' the production order the list belongs to.
                    If KeyValueImpianto.Key = 0 Then
                        'Lista con piu ordini
                        Dim OrdiniImpianto As List(Of FunzioniOrdiniProduzione.OrdineProduzione) = KVPair.Value.Select(Function(P) P.ChiaveOrdine).Distinct().Select(Function(C) OrdiniProcessati(C)).ToList
                        ' Distinct non-empty job-order codes of the plant's orders: one code gets
                        ' its description appended as "code - description", several are joined
                        ' with commas.
                        Dim CommesseImpianto As List(Of String) = OrdiniImpianto.Select(Function(O) O.CodiceCommessa).Where(Function(C) C <> "").Distinct().ToList
                        If CommesseImpianto.Count = 1 Then
                            CodiceCommessa = (Utility.GetCodeValue(Login.DBAziendaString, "dt_commes", CommesseImpianto(0), "CODICE", "DESCRIZIONE", True, Nothing, "") & "").Trim
                            CodiceCommessa = CommesseImpianto(0) & If((CodiceCommessa & "").Trim <> "", " - " & CodiceCommessa, "")
                        ElseIf CommesseImpianto.Count > 1 Then
                            For Each codice In CommesseImpianto
                                CodiceCommessa &= codice & ","
                            Next
                            If CodiceCommessa.EndsWith(",") Then
                                CodiceCommessa = CodiceCommessa.Trim(",")
                            End If
                        End If
                        ' Product code and description are filled only when the plant has a single
                        ' order; otherwise only the order numbers are joined, for example
                        ' "101,102".
                        If OrdiniImpianto.Count = 1 Then
                            ObjOrdineProduzione = OrdiniImpianto(0)
                            Numeri_Progr = ObjOrdineProduzione.NumeroOrdine
                            CodiceProdotto = ObjOrdineProduzione.CodiceProdotto
                            DescrizioneProdotto = (Utility.GetCodeValue(DBLocal, "an_prod", ObjOrdineProduzione.CodiceProdotto, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").Trim
                            ' Product description is cut to its first 25 characters before going
                            ' into the list description.
                            If DescrizioneProdotto.Length > 25 Then
                                DescrizioneProdotto = DescrizioneProdotto.Substring(0, 25)
                            End If
                        Else
                            For Each ObjOrdineProduzione In OrdiniImpianto
                                Numeri_Progr &= ObjOrdineProduzione.NumeroOrdine & ","
                            Next
                            If Numeri_Progr.EndsWith(",") Then
                                Numeri_Progr = Numeri_Progr.TrimEnd(",")
                            End If
                        End If
                        ' A multi-order list references all programs of the plant.
                        ChiaviProgrammiLista = String.Join(",", ChiaviProgrammiImpianto)
                    Else
                        ' The order may not have been cached during the quantity step, so it is
                        ' fetched and cached here under the same rules.
                        If Not OrdiniProcessati.ContainsKey(KeyValueImpianto.Key) Then
                            ObjOrdineProduzione = FunzioniOrdini.RecuperaRigaOrdineProduzione(DBdata, DBdataTran, KeyValueImpianto.Key, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                            If ObjOrdineProduzione.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaRigaOrdineProduzione_" & KeyValueImpianto.Key)
                            Else
                                If ObjOrdineProduzione.CodiceCommessa <> "" AndAlso Not CodiceCommesse.Contains(ObjOrdineProduzione.CodiceCommessa) Then CodiceCommesse.Add(ObjOrdineProduzione.CodiceCommessa)
                                OrdiniProcessati.Add(KeyValueImpianto.Key, ObjOrdineProduzione)
                            End If
                        End If
                        ObjOrdineProduzione = OrdiniProcessati(KeyValueImpianto.Key)
                        Numeri_Progr = ObjOrdineProduzione.NumeroOrdine
                        CodiceProdotto = ObjOrdineProduzione.CodiceProdotto
                        CodiceCommessa = (Utility.GetCodeValue(Login.DBAziendaString, "dt_commes", ObjOrdineProduzione.CodiceCommessa, "CODICE", "DESCRIZIONE", True, Nothing, "") & "").Trim
                        CodiceCommessa = ObjOrdineProduzione.CodiceCommessa & If((CodiceCommessa & "").Trim <> "", " - " & CodiceCommessa, "")
                        DescrizioneProdotto = (Utility.GetCodeValue(DBLocal, "an_prod", ObjOrdineProduzione.CodiceProdotto, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").Trim
                        If DescrizioneProdotto.Length > 25 Then
                            DescrizioneProdotto = DescrizioneProdotto.Substring(0, 25)
                        End If
                        ' A single-order list references only the programs of this order collected
                        ' earlier.
                        ChiaviProgrammiLista = ElencoProgrammiPerOrdine(ObjOrdineProduzione.Chiave)
                    End If

                    Dim DescrizioneLista As String = ConfigListaMagazzino.DescrizioneLista

                    ' Placeholder values for the configured description template; %IMPIANTO% takes
                    ' the plant code of the current group.
                    Dim CaratteriEsempio As New Hashtable
                    CaratteriEsempio.Add("%IMPIANTO%", KVPair.Key)
                    CaratteriEsempio.Add("%COMMESSA%", CodiceCommessa)
                    CaratteriEsempio.Add("%NUMERO%", Numeri_Progr)
                    CaratteriEsempio.Add("%CODICEPRODOTTO%", CodiceProdotto)
                    CaratteriEsempio.Add("%DESCRIZIONEPRODOTTO%", DescrizioneProdotto)
                    ' The description uses day/month/year, while the list header date below is
                    ' stored as yyyyMMdd.
                    CaratteriEsempio.Add("%DATA%", DateTime.Now.ToString("dd/MM/yyyy"))
                    If Not CreaDescrizioneLista(DescrizioneLista, CaratteriEsempio, True) Then
                        Throw New Exception("er_CreaDescrizioneLista_OrdineProduzione")
                    End If

                    ' Header is written as an open picking list for production orders, with
                    ' warehouses from the configuration and the selected program keys as its
                    ' origin keys; a key of zero or less means the insert failed.
                    Dim ChiaveLista As Integer = InserisciListaMovimentazione(DBdata, DBdataTran, NuovoNumeroLista, DateTime.Now.ToString("yyyyMMdd"), DescrizioneLista, _
                                                                              TipoListaMovimentazione.PrelievoOrdPrz, If(ConfigListaMagazzino.MagazzinoOrigine, ""), If(ConfigListaMagazzino.MagazzinoDestinazione, ""), _
                                                                              "", ChiaviProgrammiLista, "", (ConfigListaMagazzino.Codice & "").Trim, 0, TipoListaChiaviOrigine.OrdiniProduzione, ConfigListaMagazzino.TipoRiaperturaListeDerivate, ChiaveListaRicreazione, _
                                                                              StatoListaMovimentazione.Aperta)
                    If ChiaveLista <= 0 Then
                        Throw New Exception("er_InserisciListaMovimentazione")
                    End If

                    ' Each entry is a job-order code whose value is a Hashtable of products to
                    ' pick, each product carrying its quantity, unit and originating
                    ' bill-of-materials keys.
                    For Each coppiaCommessaProdotti As DictionaryEntry In KeyValueImpianto.Value
                        'ad ogni commessa è associato un dictionary contenente la distinta del ordine di produzione
                        If Not ProdottiOrdiniProduzione.ContainsKey(coppiaCommessaProdotti.Key) Then
                            ProdottiOrdiniProduzione.Add(coppiaCommessaProdotti.Key, New Dictionary(Of String, Tuple(Of Integer, Decimal)))
                        End If
                        For Each coppiaProdottoRiga As DictionaryEntry In coppiaCommessaProdotti.Value
                            Dim ObjFiglio As FunzioniOrdiniProduzione.ProdottoListaPrelievo = coppiaProdottoRiga.Value
                            ' Every product becomes one row with the caller's source and
                            ' destination locations and the configured source warehouse.
                            Dim ChiaveRiga As Integer = InserisciRigaListaMovimentazione(DBdata, DBdataTran, ChiaveLista, ObjFiglio.CodiceProdotto, ObjFiglio.UM, ObjFiglio.Quantita, _
                                                                                         TipoListaMovimentazione.PrelievoOrdPrz, 0, ObjFiglio.ListaChiaviDistinte, 0, 0, _
                                                                                         False, UbicazioneOrigine, UbicazioneDestinazione, ConfigListaMagazzino.MagazzinoOrigine, TipoListaChiaviOrigine.OrdiniProduzione)
                            If ChiaveRiga <= 0 Then
                                Throw New Exception("er_InserisciRigaListaMovimentazione_" & ObjFiglio.ListaChiaviDistinte)
                            End If
                            ' When the same product key appears again under the same job order,
                            ' the row is still inserted but only the first row key and quantity
                            ' stay recorded.
                            If Not ProdottiOrdiniProduzione(coppiaCommessaProdotti.Key).ContainsKey(coppiaProdottoRiga.Key) Then
                                ProdottiOrdiniProduzione(coppiaCommessaProdotti.Key).Add(coppiaProdottoRiga.Key, New Tuple(Of Integer, Decimal)(ChiaveRiga, ObjFiglio.Quantita))
                            End If

                            RigheListeCreate.Add(ChiaveRiga, RecuperaRigaListaMovimentazione(DBdata, DBdataTran, ChiaveRiga))
                            ' Marks whether the row's product came with job-order detail keys.
                            PresenteDistinta.Add(ChiaveRiga, ObjFiglio.ListaChiaviDettagliCommessa <> "")
                        Next
                    Next


                    ' The list is re-read so that derived lists are generated from its stored
                    ' state; a key of 0 means it could not be read back.
                    Dim ListaMovimentazione As FunzioniMagazzino.ListaMovimentazione = RecuperaListaMovimentazione(DBdata, DBdataTran, ChiaveLista)
                    If ListaMovimentazione.Chiave = 0 Then
                        Throw New Exception("er_RecuperaListaMovimentazione_NuovaListaProduzione")
                    Else
                        ' Derived lists are generated only when the stored list has no
                        ' ListaOrigineRicrea, with an empty Hashtable of extra values.
                        If ListaMovimentazione.ListaOrigineRicrea <= 0 Then
                            If Not GeneraListeDerivate(DBdata, DBdataTran, ListaMovimentazione, ConfigListaMagazzino, New Hashtable()) Then
                                Throw New Exception("er_GeneraListeDerivate_" & ListaMovimentazione.Chiave)
                            End If
                        End If
                    End If
                    ListeCreate.Add(ChiaveLista)
                Next

                'Settaggio flag di lista prelievo genrata 
                'per i programmi selezionati
                For Each ChiaveProgramma In ChiaviProgrammiImpianto
                    ' Runs after all lists of the plant are created, marking each of its programs
                    ' as having its picking list generated; any failure stops the whole call.
                    If Not FunzioniOrdini.SettaAvanzamentoPrelievoProgrammaProduzione(DBdata, DBdataTran, ChiaveProgramma, FunzioniMagazzino.AvanzPrelievo.ListaGenerata) Then
                        Throw New Exception("er_SettaAvanzamentoPrelievoprogrammaProduzione_" & ChiaveProgramma)
                    End If
                Next
            Next


            DBLocal.Close()

            Return ListeCreate
        Catch ex As Exception
            ' Every error, including the coded "er_" messages above, ends here: it is logged for
            ' the current user and the caller receives Nothing instead of a partial list of keys.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Closes the read connection on failure paths too, where the explicit Close in the Try
            ' block was never reached.
            If DBLocal.State <> ConnectionState.Closed Then
                DBLocal.Close()
            End If
        End Try
    End Function

End Class
