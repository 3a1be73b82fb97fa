' Builds warehouse movement lists from a commercial return or from a recall list, and checks
' whether open lists already reference given commission detail or component keys. Both builders
' follow the same sequence: load a default list configuration, draw the next list number from its
' counter, insert the list header, then insert or update its rows, returning the new list key. On
' failure they log the error and return -1. They write through the caller's connection and
' optional transaction, and the return builder also opens a second company-database connection for
' lookups. The coexistence check has three overloads, and all of them end in the one that takes a
' transaction and returns success, warning or fatal.
Imports System.Data.Odbc
Imports TelnoVan
Imports System.IO
Imports System.Linq
Imports Siberix.ReportWriter


Partial Public Class FunzioniMagazzino

    ''' <summary>
    ''' Creates a commercial-return movement list and returns its key, or -1 after logging. The
    ''' GestioneMagazzino parameter CONFLISTARESOCOMM must name a list configuration; otherwise an
    ''' error is raised and caught.
    ''' </summary>
    Public Function CreaListaMovimentazioneDaResoComm(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                      ObjResoComm As FunzioniResiComm.TestataReso) As Integer
        ' Second connection on Login.DBAziendaString, outside the caller's transaction, used for
        ' the customer-name lookup and the received-quantity sums.
        Dim TmpDBdata As New OdbcConnection
        Dim StrValore As String
        Dim StrTMP As String


        Try
            TmpDBdata.ConnectionString = Login.DBAziendaString
            TmpDBdata.Open()

            Dim FunctionReso As New FunzioniResiComm(Login)

            Dim conf As Dictionary(Of String, String)
            conf = Utility.GetParameters("GestioneMagazzino", "", True)

            Dim lista As FunzioniMagazzino.ListaMagazzinoDefault = New ListaMagazzinoDefault
            ' A present, non-blank code that resolves to a configuration with a blank Codice
            ' raises an error naming that code, which separates a bad code from a missing one.
            If conf.ContainsKey("CONFLISTARESOCOMM") = True AndAlso If(conf.Item("CONFLISTARESOCOMM"), "").Trim <> "" Then
                lista = RecuperaConfigurazioneListaDefault(DBdata, DBdataTran, conf.Item("CONFLISTARESOCOMM"))
                If If(lista.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaConfigurazioneListaDefault_" & conf.Item("CONFLISTARESOCOMM"))
            End If
            If If(lista.Codice, "").Trim = "" Then
                'provo a usare le liste dirette
                'non le uso.. manca il riferimento verso reso comm
                Throw New Exception("er_configurazionelista")
            End If

            Dim numeroLista As String
            ' The list number comes from the configuration's counter; a blank result aborts before
            ' any header is written.
            numeroLista = RecuperaProssimoNumeroLista(DBdata, DBdataTran, If(lista.CodiceContatore, "").Trim, True)
            If If(numeroLista, "").Trim = "" Then Throw New Exception("er_RecuperaProssimoNumeroLista_" & If(lista.CodiceContatore, "").Trim)

            Dim DescrizioneLista As String
            ' Fills the placeholders: %DATA% becomes today's date as dd/MM/yyyy, %NUMERO% the
            ' return number, and %RAGIONE% the RAGIONE column of the vl_enti_dipen row whose
            ' CODICE is the return's customer.
            DescrizioneLista = If(lista.DescrizioneLista, "").Trim.Replace("%DATA%", DateTime.Today.ToString("dd/MM/yyyy")).Replace("%NUMERO%", ObjResoComm.Numero).Replace("%RAGIONE%", Utility.GetCodeValue(TmpDBdata, "vl_enti_dipen", ObjResoComm.Cliente, "CODICE", "RAGIONE", True, Nothing, "", -1))

            Dim Chiave As Integer
            ' The receiving warehouse is passed as both origin and destination, and the return key
            ' and customer are the origin key and entity. The list starts in the Aperta state.
            Chiave = InserisciListaMovimentazione(DBdata, DBdataTran, numeroLista,
                                                     ObjResoComm.Data, DescrizioneLista,
                                                     TipoListaMovimentazione.ResoCommerciale, ObjResoComm.magaRice, ObjResoComm.magaRice, "", ObjResoComm.Chiave, ObjResoComm.Cliente,
                                                     If(lista.Codice, "").Trim, 0,
                                                     FunzioniMagazzino.TipoListaChiaviOrigine.ResoCommerciale,
                                                     lista.TipoRiaperturaListeDerivate, 0, StatoListaMovimentazione.Aperta)
            ' A non-positive key means the header insert failed, so no rows are attempted.
            If Chiave <= 0 Then Throw New Exception("er_InserisciListaMovimentazione")

            Dim ListaRighe As ArrayList
            ' A Nothing result aborts the whole creation, while an empty list yields a header with
            ' no rows.
            ListaRighe = FunctionReso.RecuperaRigheReso(DBdata, DBdataTran, ObjResoComm.Chiave)
            If ListaRighe Is Nothing Then Throw New Exception("er_RecuperaRigheReso_" & ObjResoComm.Chiave)

            For Each RigaReso As FunzioniResiComm.RigaReso In ListaRighe
                StrValore = ""
                Dim Qta As Decimal

                ' Sums the quantity already received on supplier DDT rows linked to this return
                ' row, so that only the remainder goes into the list.
                StrTMP = "SELECT SUM(QUANTITA) FROM dt_ddtfor_rows WHERE CHIAVERIGARESO = '" & RigaReso.ChiaveRiga & "'"

                Dim Comando As New OdbcCommand(StrTMP, TmpDBdata)
                StrValore = Comando.ExecuteScalar & ""

                Qta = 0
                ' A NULL sum arrives as an empty string, and a zero or negative sum leaves Qta at
                ' 0. Example: a return row of 10 with 4 already received leaves a remainder of 6.
                If If(StrValore, "").Trim <> "" AndAlso Decimal.Parse(If(StrValore, "").Trim) > 0 Then Qta = Decimal.Parse(If(StrValore, "").Trim)
                ' Looks for a row already created in this list for the same return and product, so
                ' that several return rows of one product are merged into a single list row.
                StrTMP = "SELECT * FROM dt_maga_list_rows WHERE CHIAVELISTA=" & Chiave & " AND CHIAVEORIGINE=" & ObjResoComm.Chiave & " AND CODICEPRODOTTO='" & Utility.ValidateString(RigaReso.CodiceProdotto, TelnoVan.TelnoVan.MatchType.Stringa) & "'"
                If DBdataTran Is Nothing Then
                    Comando = New OdbcCommand(StrTMP, DBdata)
                Else
                    Comando = New OdbcCommand(StrTMP, DBdata, DBdataTran)
                End If
                Dim odbcDataAdapterDettagliListaTOT As New OdbcDataAdapter(Comando)
                Dim dtDettagliListaTot As New DataTable
                odbcDataAdapterDettagliListaTOT.Fill(dtDettagliListaTot)
                If dtDettagliListaTot.Rows.Count > 0 Then
                    Dim RigaListaMovimentazione As New FunzioniMagazzino.RigaListaMovimentazione
                    Dim row As DataRow
                    Dim enumerator As IEnumerator(Of DataRow)

                    ' Each row read overwrites RigaListaMovimentazione, so the values used below
                    ' come from the last row returned.
                    enumerator = dtDettagliListaTot.Rows.Cast(Of DataRow)().GetEnumerator
                    Do While enumerator.MoveNext
                        RigaListaMovimentazione = RiempiStrutturaRigaListaMovimentazione(enumerator)
                    Loop
                    If RigaListaMovimentazione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaListaConStessoProdotto_" & RigaReso.ChiaveRiga)

                    Dim NewQta As Decimal
                    ' Adds this row's remainder to the merged row. Example: an existing quantity
                    ' of 6 plus a new return row of 5 with 2 received gives 6 + 3 = 9.
                    NewQta = RigaListaMovimentazione.Quantita + (RigaReso.Quantita - Qta)

                    Dim ListaChiaviOrigine As String
                    ' The origin keys stay a comma-separated list, so the merged row records every
                    ' return row it covers.
                    ListaChiaviOrigine = RigaListaMovimentazione.ListaChiaviRigheOrigine & "," & RigaReso.ChiaveRiga

                    ' Every other field is written back as read; only the quantity and the origin
                    ' key list change.
                    If Not ModificaRigaListaMovimentazione(DBdata, DBdataTran, RigaListaMovimentazione.Chiave, RigaListaMovimentazione.ChiaveLista, RigaListaMovimentazione.Data, RigaListaMovimentazione.MagazzinoOrigine, RigaListaMovimentazione.MagazzinoDestinazione, RigaListaMovimentazione.CodiceProdotto, RigaListaMovimentazione.UM, NewQta, RigaListaMovimentazione.TipoLista, RigaListaMovimentazione.ChiaveOrigine, ListaChiaviOrigine, RigaListaMovimentazione.ChiaveTestataLotto, RigaListaMovimentazione.ChiaveLotto, False, RigaListaMovimentazione.UbicazioneOrigine, RigaListaMovimentazione.UbicazioneDestinazione, RigaListaMovimentazione.TipoListaChiaviOrigine) Then Throw New Exception("er_ModificaRigalistaMovimentazione_" & RigaListaMovimentazione.Chiave)
                Else
                    Dim ChiaveRigaTMP As Integer
                    ' Return rows already fully received, with a remainder of zero or less, get no
                    ' new list row.
                    If RigaReso.Quantita - Qta > 0 Then
                        ' The new row carries the return key and the return row key as origins,
                        ' the locations from the list configuration, and the receiving warehouse.
                        ChiaveRigaTMP = InserisciRigaListaMovimentazione(DBdata, DBdataTran, Chiave, RigaReso.CodiceProdotto, RigaReso.UM, RigaReso.Quantita - Qta, TipoListaMovimentazione.ResoCommerciale, ObjResoComm.Chiave, RigaReso.ChiaveRiga, 0, 0, False, lista.UbicazioneOrigine, lista.UbicazioneDestinazione, ObjResoComm.magaRice, TipoListaChiaviOrigine.ResoCommerciale)

                        If ChiaveRigaTMP <= 0 Then Throw New Exception("er_InserisciRigaListaMovimentazione_" & RigaReso.ChiaveRiga)
                    End If
                End If
            Next

            ' Closes the lookup connection on success; the Finally block closes it when an
            ' exception skips this line.
            TmpDBdata.Close()

            Return Chiave
        Catch Err As Exception
            ' Nothing is rolled back here: rows already written through DBdataTran stay in the
            ' caller's transaction, and the caller decides what to do with them on -1.
            Utility.LogRecord(Err, Login.Utente)
            Return -1
        Finally
            If TmpDBdata.State <> ConnectionState.Closed Then TmpDBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Creates a logistics list from a recall list and from RigheDati, whose current item is
    ''' indexed by the column names MAGAZZINOINTERNO, MAGAZZINO, PRODOTTO, IMPV, IMPP, IMPT,
    ''' LOTTOMINIMO, QTAINT, FABBISOGNO, QTAEST and UM. Returns the new key, or -1 after logging.
    ''' </summary>
    Public Function CreaListaMovimentazioneDaRigheListaRichiamo(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                                                ByRef Lista As FunzioniLogistica.TestataListaRichiamo,
                                                                ByRef RigheDati As IEnumerator, CodiceLista As String) As Integer
        Try

            ' per ogni componente va aggiunta una riga
            Dim conf As Dictionary(Of String, String)
            conf = Utility.GetParameters("GestioneLogistica", "", True)
            Dim ImpegniVendita As Boolean
            ImpegniVendita = False
            ' Each flag turns on minimum-lot rounding for rows with sales (IMPV), production
            ' (IMPP) or outsourcing (IMPT) commitments. A missing or blank value leaves the flag
            ' False, and a value that Boolean.Parse rejects makes the whole creation fail.
            If conf.ContainsKey("ARROTONDAQTAIMBORDVEN") = True AndAlso If(conf.Item("ARROTONDAQTAIMBORDVEN"), "").Trim <> "" Then
                ImpegniVendita = Boolean.Parse(If(conf.Item("ARROTONDAQTAIMBORDVEN"), "").Trim)
            End If

            Dim ImpegniProd As Boolean
            ImpegniProd = False
            If conf.ContainsKey("ARROTONDAQTAIMBORDPRZ") = True AndAlso If(conf.Item("ARROTONDAQTAIMBORDPRZ"), "").Trim <> "" Then
                ImpegniProd = Boolean.Parse(If(conf.Item("ARROTONDAQTAIMBORDPRZ"), "").Trim)
            End If

            Dim ImpegniOutsourcing As Boolean
            ImpegniOutsourcing = False
            If conf.ContainsKey("ARROTONDAQTAIMBORDTER") = True AndAlso If(conf.Item("ARROTONDAQTAIMBORDTER"), "").Trim <> "" Then
                ImpegniOutsourcing = Boolean.Parse(If(conf.Item("ARROTONDAQTAIMBORDTER"), "").Trim)
            End If

            Dim listaDefault As FunzioniMagazzino.ListaMagazzinoDefault
            listaDefault = RecuperaConfigurazioneListaDefault(DBData, DBDataTran, CodiceLista)
            If If(listaDefault.Codice, "").Trim = "" Then Throw New Exception("er_configurazionelista_" & CodiceLista) 'La lista di richiamo è obbligatoria
            Dim numeroLista As String


            ' The number drawn here is used both as the list number and as the %NUMERO%
            ' placeholder.
            numeroLista = RecuperaProssimoNumeroLista(DBData, DBDataTran, If(listaDefault.CodiceContatore, "").Trim, True)
            If If(numeroLista, "").Trim = "" Then Throw New Exception("er_RecuperaProssimoNumeroLista_" & If(listaDefault.CodiceContatore, "").Trim)

            'Uso il numero lista generato come numero definitivo
            Dim DescrizioneLista As String
            DescrizioneLista = If(listaDefault.DescrizioneLista, "").Trim
            Dim parametri As Hashtable
            parametri = New Hashtable
            ' %UTENTE% is left empty, and %RAGIONE% receives the configuration's entity code
            ' itself, not a looked-up name.
            parametri.Add("%GRUPPOMAGAZZINO%", Lista.GruppoMagazzino)
            parametri.Add("%DATA%", DateTime.Today.ToString("dd/MM/yyyy"))
            parametri.Add("%NUMERO%", numeroLista)
            parametri.Add("%UTENTE%", "")
            parametri.Add("%RAGIONE%", listaDefault.CodiceEntita)
            If Not CreaDescrizioneLista(DescrizioneLista, parametri, True) Then Throw New Exception("er_CreaDescrizioneLista")

            Dim Chiave As Integer
            ' The list date is today as a yyyyMMdd integer, the warehouses and entity come from
            ' the configuration, and the recall list key is the origin key.
            Chiave = InserisciListaMovimentazione(DBData, DBDataTran, numeroLista,
                                                     Integer.Parse(DateTime.Today.ToString("yyyyMMdd")), DescrizioneLista,
                                                     TipoListaMovimentazione.Logistica, listaDefault.MagazzinoOrigine, listaDefault.MagazzinoDestinazione, "", Lista.Chiave, listaDefault.CodiceEntita,
                                                     If(listaDefault.Codice, "").Trim, 0,
                                                     FunzioniMagazzino.TipoListaChiaviOrigine.ListaRichiamo,
                                                     listaDefault.TipoRiaperturaListeDerivate, 0, StatoListaMovimentazione.Aperta)
            If Chiave <= 0 Then Throw New Exception("er_InserisciListaMovimentazione")
            ' calcolo dei fabbisogni totali per componente per magazzino origine per gestire il lotto minimo su più righe di richiamo 
            ' per lo stesso componente
            ' vado prima a calcolare le quantità di componenti impegnate nella lista di mov 
            Dim DizionarioQuantitaImpegnateANostroMagazzinoDaAltri As Dictionary(Of String, Decimal)
            ' Totals, per internal warehouse, origin warehouse and component, the quantity of
            ' recall rows already assigned to a movement list, so that existing commitments are
            ' counted once across several recall rows.
            DizionarioQuantitaImpegnateANostroMagazzinoDaAltri = New Dictionary(Of String, Decimal)
            Dim L As FunzioniLogistica
            L = New FunzioniLogistica(Login)
            Dim ListaRighe As List(Of FunzioniLogistica.RigaListaRichiamo)
            ListaRighe = L.RecuperaRigheListaRichiamoDaChiaveLista(DBData, DBDataTran, Lista.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            For Each RigaListaRichiamo As FunzioniLogistica.RigaListaRichiamo In ListaRighe
                ' Rows not yet linked to a movement list commit nothing and are skipped.
                If RigaListaRichiamo.ChiaveListaMovimentazione <= 0 Then Continue For
                'sto impegnando il componente
                Dim ChiaveInserimentoDictionary As String
                ' The key parts are joined with ':' through SafeJoin, with '\' passed as its
                ' second character argument. The same call at the data-row lookup below must
                ' produce matching keys.
                ChiaveInserimentoDictionary = TelnoVan.TelnoVan.SafeJoin(New String() {RigaListaRichiamo.MagazzinoInterno.Trim, RigaListaRichiamo.MagazzinoOrigine.Trim, RigaListaRichiamo.Componente.Trim}, ":"c, "\"c)
                If DizionarioQuantitaImpegnateANostroMagazzinoDaAltri.ContainsKey(ChiaveInserimentoDictionary) = False Then
                    DizionarioQuantitaImpegnateANostroMagazzinoDaAltri.Item(ChiaveInserimentoDictionary) = RigaListaRichiamo.Quantita
                Else
                    DizionarioQuantitaImpegnateANostroMagazzinoDaAltri.Item(ChiaveInserimentoDictionary) = DizionarioQuantitaImpegnateANostroMagazzinoDaAltri.Item(ChiaveInserimentoDictionary) + RigaListaRichiamo.Quantita
                End If
            Next
            While RigheDati.MoveNext
                'devo verificare se la disponibilita che mi vedo arrivare nella riga dati, considera gia gli impegni fatti
                Dim ChiaveDictionary As String

                ChiaveDictionary = TelnoVan.TelnoVan.SafeJoin(New String() {RigheDati.Current("MAGAZZINOINTERNO").ToString.Trim, RigheDati.Current("MAGAZZINO").ToString.Trim, RigheDati.Current("PRODOTTO").ToString.Trim}, ":"c, "\"c)

                Dim ControlloLotto As Boolean
                ' Lot rounding applies only when an enabled commitment type has a count above 0 on
                ' this row and LOTTOMINIMO is positive.
                ControlloLotto = ((ImpegniVendita AndAlso Integer.Parse(RigheDati.Current("IMPV")) > 0) OrElse (ImpegniProd AndAlso Integer.Parse(RigheDati.Current("IMPP")) > 0) OrElse (ImpegniOutsourcing AndAlso Integer.Parse(RigheDati.Current("IMPT")) > 0)) AndAlso (Decimal.Parse(RigheDati.Current("LOTTOMINIMO"))) > 0

                Dim QtaImpegnataNelDocInterno As Decimal
                QtaImpegnataNelDocInterno = 0
                ' A key not in the dictionary leaves the committed quantity at 0.
                DizionarioQuantitaImpegnateANostroMagazzinoDaAltri.TryGetValue(ChiaveDictionary, QtaImpegnataNelDocInterno)

                Dim QtaImpostataSuRigaRichiamo As Decimal
                Dim FabbisognoRigaRichiamo As Decimal

                Dim QtaDaProgrammare As Decimal


                QtaImpostataSuRigaRichiamo = RigheDati.Current("QTAINT")
                FabbisognoRigaRichiamo = RigheDati.Current("FABBISOGNO")

                ' The recall quantity counts only beyond what is already committed. Example:
                ' FABBISOGNO 100, QTAINT 30 and 10 committed give 100 - (30 - 10) = 80. With 40
                ' committed the inner term floors at 0, so the full 100 is programmed.
                QtaDaProgrammare = System.Math.Max(0, FabbisognoRigaRichiamo - System.Math.Max(0, QtaImpostataSuRigaRichiamo - QtaImpegnataNelDocInterno))

                If QtaDaProgrammare <= 0 Then
                    ' When nothing remains to program, no row is added for this item.
                    Continue While
                End If
                Dim QtaDaImpostare As Decimal
                QtaDaImpostare = QtaDaProgrammare
                ' Rounds up to a whole number of minimum lots. Example: 80 with a lot of 25 gives
                ' Ceiling(3.2) = 4, so 4 × 25 = 100.
                If ControlloLotto = True Then QtaDaImpostare = Math.Ceiling(QtaDaImpostare / Decimal.Parse(RigheDati.Current("LOTTOMINIMO"))) * Decimal.Parse(RigheDati.Current("LOTTOMINIMO"))
                Dim Chiaveriga As Integer
                ' The quantity is capped at QTAEST, so the 100 above becomes 90 when QTAEST is 90.
                ' The row's origin warehouse comes from the MAGAZZINO column.
                Chiaveriga = InserisciRigaListaMovimentazione(DBData, DBDataTran, Chiave, RigheDati.Current("PRODOTTO"), RigheDati.Current("UM"), Math.Min(QtaDaImpostare, Decimal.Parse(RigheDati.Current("QTAEST"))), TipoListaMovimentazione.Logistica, Lista.Chiave, 0, 0, 0, False, listaDefault.UbicazioneOrigine, listaDefault.UbicazioneDestinazione, RigheDati.Current("MAGAZZINO"), TipoListaChiaviOrigine.ListaRichiamo)
                If Chiaveriga <= 0 Then Throw New Exception("er_InserisciRigaListaMovimentazione_ListaRichiamo")
            End While

            parametri = New Hashtable
            parametri.Add("%GRUPPOMAGAZZINO%", Lista.GruppoMagazzino)
            parametri.Add("%DATA%", DateTime.Today.ToString("dd/MM/yyyy"))
            parametri.Add("%NUMERO%", numeroLista)
            parametri.Add("%UTENTE%", "")
            ' Reloads the header just inserted, because GeneraListeDerivate takes the full list
            ' structure. A key of 0 means it was not found.
            Dim st As ListaMovimentazione = RecuperaListaMovimentazione(DBData, DBDataTran, Chiave)
            If st.Chiave = 0 Then Throw New Exception("er_RecuperaListaMovimentazione_NuovaListaRichiamo")

            ' Derived lists are generated from the new header and the default configuration, with
            ' an empty parameter table.
            If Not GeneraListeDerivate(DBData, DBDataTran, st, listaDefault, New Hashtable) Then Throw New Exception("er_GeneraListeDerivate_" & st.Chiave)


            Return Chiave
        Catch Err As Exception
            ' Rows inserted before the error stay in the caller's transaction, and -1 signals the
            ' failure.
            Utility.LogRecord(Err, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Opens its own company-database connection, runs the check without a transaction, and maps
    ''' any failure to fatal after logging.
    ''' </summary>
    Public Function ControllaCoesistenzaListeODPCommessa(ListaChiaviDettagli As List(Of Integer), Optional ListaChiaviComponenti As List(Of Integer) = Nothing) As TelnoVan.TelnoVan.stResult

        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Ris As TelnoVan.TelnoVan.stResult

            Ris = ControllaCoesistenzaListeODPCommessa(DBdata, Nothing, ListaChiaviDettagli, ListaChiaviComponenti)

            ' Turning fatal into an exception routes it through the same logging and Finally
            ' cleanup as any other error.
            If Ris = TelnoVan.TelnoVan.stResult.fatal Then Throw New Exception("er_ControllaCoesistenzaListeODPCommessa")

            DBdata.Close()

            Return Ris
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.fatal
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Same check on the caller's connection, with no transaction.
    ''' </summary>
    Public Function ControllaCoesistenzaListeODPCommessa(ByRef DBdata As OdbcConnection, ListaChiaviDettagli As List(Of Integer), Optional ListaChiaviComponenti As List(Of Integer) = Nothing) As TelnoVan.TelnoVan.stResult
        Try

            Return ControllaCoesistenzaListeODPCommessa(DBdata, Nothing, ListaChiaviDettagli, ListaChiaviComponenti)

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.fatal
        End Try

    End Function


    ''' <summary>
    ''' Returns warning as soon as any open list references one of the keys, success when none does
    ''' or when both key lists are empty, and fatal on error.
    ''' </summary>
    Public Function ControllaCoesistenzaListeODPCommessa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ListaChiaviDettagli As List(Of Integer), Optional ListaChiaviComponenti As List(Of Integer) = Nothing) As TelnoVan.TelnoVan.stResult
        Try

            If (ListaChiaviDettagli Is Nothing OrElse ListaChiaviDettagli.Count = 0) And (ListaChiaviComponenti Is Nothing OrElse ListaChiaviComponenti.Count = 0) Then Return TelnoVan.TelnoVan.stResult.success

            Dim SQLstring As String
            SQLstring = ""

            Dim Comando As OdbcCommand
            Comando = Nothing
            Dim SQLStringDettagli As String
            ' Wrapping both the column and the pattern in commas matches whole keys only. Example:
            ' "12,45" becomes ",12,45,", so key 45 matches '%,45,%' while key 4 does not. Lists in
            ' the PronaDaEvadere or Evasa states are not counted.
            SQLStringDettagli = "SELECT COUNT(*) FROM vl_maga_list_rows " &
              "WHERE TIPO IN (" & TipoListaMovimentazione.OrdineProduzione & "," & TipoListaMovimentazione.SpostaAttivazioneOrdineProduzione & ") AND " &
              "STATOLISTA NOT IN (" & StatoListaMovimentazione.PronaDaEvadere & "," & StatoListaMovimentazione.Evasa & ") AND " &
              "TIPOLISTACHIAVIORIGINE=" & TipoListaChiaviOrigine.DettagliCommessa & " AND CONCAT(',', LISTACHIAVIRIGHEORIGINE, ',') LIKE '%,{0},%'"

            Dim SQLStringComponenti As String
            ' Same whole-key match, applied to inter-warehouse transport lists whose origin keys
            ' are commission components.
            SQLStringComponenti = "SELECT COUNT(*) FROM vl_maga_list_rows " &
              "WHERE TIPO = " & TipoListaMovimentazione.TrasportoTraMagazzini & " AND " &
              "STATOLISTA NOT IN (" & StatoListaMovimentazione.PronaDaEvadere & "," & StatoListaMovimentazione.Evasa & ") AND " &
              "TIPOLISTACHIAVIORIGINE=" & TipoListaChiaviOrigine.ComponenteCommessa & " AND CONCAT(',', LISTACHIAVIRIGHEORIGINE, ',') LIKE '%,{0},%'"


            ' Detail keys are checked first, and the first hit returns without checking
            ' components.
            If ListaChiaviDettagli IsNot Nothing Then
                For Each ChiaveDettaglio As Integer In ListaChiaviDettagli
                    'controllo se ho modifiche allo stesso dettaglio commessa
                    SQLstring = String.Format(SQLStringDettagli, ChiaveDettaglio)
                    If DBdataTran Is Nothing Then
                        Comando = New OdbcCommand(SQLstring, DBdata)
                    Else
                        Comando = New OdbcCommand(SQLstring, DBdata, DBdataTran)
                    End If
                    If Comando.ExecuteScalar > 0 Then Return TelnoVan.TelnoVan.stResult.warning
                Next
            End If

            ' When no components are given, they are taken from dt_ordprz_dis rows of the current
            ' or blank company, with an empty state, linked to the given details. The early return
            ' guarantees that the detail list is non-empty here, so the IN clause always has
            ' values.
            If ListaChiaviComponenti Is Nothing Then
                SQLstring = "SELECT DISTINCT CHIAVE FROM dt_ordprz_dis WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.Stringa) & "') AND (STATO IS NULL OR STATO = '')"
                SQLstring = SQLstring & " AND CHIAVEDETTAGLIORIGACOMMESSA IN (" & String.Join(",", ListaChiaviDettagli.ToArray) & ")"
                Dim [Enum] As IEnumerator(Of DataRow)
                [Enum] = Utility.GetIEnumerator(DBdata, DBdataTran, SQLstring, Nothing)
                If [Enum] Is Nothing Then Throw New Exception("er_GetIEnumerator " & SQLstring)
                While ([Enum].MoveNext)
                    ' Each derived component key is checked with the same transport-list query
                    ' used for explicit component keys.
                    SQLstring = String.Format(SQLStringComponenti, [Enum].Current("CHIAVE"))
                    If DBdataTran Is Nothing Then
                        Comando = New OdbcCommand(SQLstring, DBdata)
                    Else
                        Comando = New OdbcCommand(SQLstring, DBdata, DBdataTran)
                    End If
                    If Comando.ExecuteScalar > 0 Then Return TelnoVan.TelnoVan.stResult.warning
                End While
                [Enum].Dispose()
            Else
                ' Components passed explicitly are checked directly, without looking up the
                ' production-order rows.
                For Each ChiaveComponente As Integer In ListaChiaviComponenti
                    'controllo se ho modifiche ai componenti coinvolti negli ordini con cui sto interagendo
                    SQLstring = String.Format(SQLStringComponenti, ChiaveComponente)
                    If DBdataTran Is Nothing Then
                        Comando = New OdbcCommand(SQLstring, DBdata)
                    Else
                        Comando = New OdbcCommand(SQLstring, DBdata, DBdataTran)
                    End If
                    If Comando.ExecuteScalar > 0 Then Return TelnoVan.TelnoVan.stResult.warning
                Next
            End If

            Return TelnoVan.TelnoVan.stResult.success

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.fatal
        End Try
    End Function

End Class
