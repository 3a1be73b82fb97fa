' Builds derived movement lists from an existing warehouse movement list, and updates a movement
' list header. GeneraListeDerivate reads each row of the origin list and spreads its quantity over
' the product's stock locations. It groups the rows into derived list headers, one per list
' configuration, and writes all of them through the caller's transaction. Master data such as
' configurations, products, locations, areas and stock is read on a second connection and cached
' in dictionaries for the length of one call. The two ModificaListaMovimentazione overloads form a
' pair: the connection-only overload opens its own transaction and delegates to the overload that
' takes one.
Imports PWKernel
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Namespace Global.PWKernel
Partial Public Class FunzioniMagazzino

    ''' <summary>
    ''' Returns True when derivation is switched off, skipped, or completed, and False after logging
    ''' any exception. It never commits or rolls back DBDataTran, so the caller owns the outcome of
    ''' every insert, update and flag written here. HashDescrizioni is only passed through to
    ''' CreaDescrizioneLista.
    ''' </summary>
    Public Function GeneraListeDerivate(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As OdbcTransaction, ObjListaOri As ListaMovimentazione, ObjConfListaOri As ListaMagazzinoDefault, HashDescrizioni As Hashtable) As Boolean

        ' Second connection on the company database, used only for reads of configuration,
        ' warehouse, product, location, area and stock data. The Finally block closes it on every
        ' exit path.
        Dim DBDataOri As New OdbcConnection

        Try

            ' When the origin configuration does not ask for derived lists, the method returns at
            ' once without changing the origin list's state or flag.
            If ObjConfListaOri.GeneraListeDerivate = False Then
                Return True
            End If

            ' A recreated origin list (ListaOrigineRicrea > 0) whose configuration says
            ' NonRiaprire produces no derived lists.
            If ObjConfListaOri.TipoRiaperturaListeDerivate = TipoRiaperturaLista.NonRiaprire Then
                If ObjListaOri.ListaOrigineRicrea > 0 Then
                    If ObjConfListaOri.TipoRiaperturaListeDerivate = TipoRiaperturaLista.NonRiaprire Then
                        Return True
                    End If
                End If
            End If

            ' At least one of the two settings must be filled in: a single derived list code, or a
            ' comma-separated list of areas that each get their own list.
            If (ObjConfListaOri.CodiceListaDerivata & "").Trim = "" And (ObjConfListaOri.AreePerListeParziali & "").Trim = "" Then
                Throw New Exception("er_ConfListeDerivateNonValida")
            End If

            DBDataOri.ConnectionString = Login.DBAziendaString
            DBDataOri.Open()

            ' ConfDeriv is the fallback configuration. When only areas are configured,
            ' CodiceListaDerivata can be empty and this lookup may return a record with an empty
            ' Codice.
            Dim ConfDeriv As ListaMagazzinoDefault = RecuperaConfigurazioneListaDefault(DBDataOri, ObjConfListaOri.CodiceListaDerivata)

            ' Without area partitioning every row goes to ConfDeriv, so it must exist. With areas
            ' it may be empty, as long as each area that is used names its own dedicated list.
            If (ObjConfListaOri.AreePerListeParziali & "").Trim = "" Then
                If (ConfDeriv.Codice & "").Trim = "" Then
                    Throw New Exception("er_RecuperaConfigurazioneListaDefault_" & ObjConfListaOri.CodiceListaDerivata)
                End If
            End If

            If ObjConfListaOri.TipoLista = TipoListaMovimentazione.PrelievoOrdTer Then
                ConfDeriv.MagazzinoOrigine = ObjConfListaOri.MagazzinoOrigine
                ConfDeriv.MagazzinoDestinazione = ObjConfListaOri.MagazzinoDestinazione
            End If

            Dim FnProdotti As New FunzioniProdotti(Login)

            ' Per-call caches keyed by product code, upper-cased location code, area code and
            ' configuration code. They prevent repeated reads while the origin rows are processed.
            Dim TableProdotti As New Dictionary(Of String, FunzioniProdotti.Prodotto)
            Dim TableUbicazioni As New Dictionary(Of String, Ubicazione)
            Dim TableAree As New Dictionary(Of String, Area)
            Dim TableConfListe As New Dictionary(Of String, ListaMagazzinoDefault)

            If (ConfDeriv.Codice & "").Trim <> "" Then
                TableConfListe.Add(ConfDeriv.Codice, ConfDeriv)
            End If

            ' Maps a configuration code to the key of the derived list header created during this
            ' call. Each configuration therefore yields at most one header, created on first need,
            ' and a counter number is consumed only then.
            Dim TablePgoListe As New Dictionary(Of String, Integer)

            Dim ObjMag As Magazzino = RecuperaInformazioniMazzino(DBDataOri, ObjListaOri.MagazzinoOrigine)

            If (ObjMag.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaInformazioniMazzino_" & ObjListaOri.MagazzinoOrigine)
            End If

            Dim Ubi As BooleanFilter = TelnoVan.TelnoVan.BooleanFilter.NoValue
            If ObjMag.Ubicazioni = True Then
                Ubi = TelnoVan.TelnoVan.BooleanFilter.Vero
            Else
                Ubi = TelnoVan.TelnoVan.BooleanFilter.NoValue
            End If

            ' Origin rows are read through the caller's transaction. A Nothing result is treated
            ' as a failure, while an empty list simply creates nothing.
            Dim ListaRigheMovOri As ArrayList = RecuperaRigheListaMovimentazione(DBData, DBDataTran, ObjListaOri.Chiave, False, "CHIAVE", Nothing)
            If ListaRigheMovOri Is Nothing Then
                Throw New Exception("er_RecuperaRigheListaMovimentazione_" & ObjListaOri.Chiave)
            End If

            Dim ListaAree As New List(Of String)

            If (ObjConfListaOri.AreePerListeParziali & "").Trim <> "" Then
                ListaAree.AddRange((ObjConfListaOri.AreePerListeParziali & "").Trim.Split(","))
            End If

            For Each Rm As FunzioniMagazzino.RigaListaMovimentazione In ListaRigheMovOri

                ' QtaDaSpostare is what is still to be placed for this row. It is decreased as
                ' stock is returned or assigned, and QtaGiaRientrata records how much was already
                ' found at the origin location.
                Dim QtaDaSpostare As Decimal = Rm.Quantita
                Dim QtaGiaRientrata As Decimal = 0

                'Prima cerco di far rientrare la quantità dalle liste di origine chiuse.
                If ObjConfListaOri.TipoRiaperturaListeDerivate = TipoRiaperturaLista.RiapriConControlloGiacenze Then
                    ' This return step applies only to recreated lists with
                    ' RiapriConControlloGiacenze and a configured origin location. Positive stock
                    ' already sitting at that location, summed over the warehouses, counts as
                    ' already returned.
                    If ObjListaOri.ListaOrigineRicrea > 0 Then
                        If (ObjConfListaOri.UbicazioneOrigine & "").Trim <> "" Then

                            Dim ListaMagazzini As New ArrayList
                            ListaMagazzini.Add(ObjMag)
                            ' With UsaGruppoMagazzino on the derived configuration, the list is
                            ' replaced by all warehouses of the origin warehouse's group, so it no
                            ' longer holds only ObjMag.
                            If ConfDeriv.UsaGruppoMagazzino = True Then
                                ListaMagazzini = RecuperaListaMagazziniDaGruppoMagazzino(DBDataOri, ObjMag.CodiceGruppo)
                                If ListaMagazzini Is Nothing Then
                                    Throw New Exception("er_RecuperaListaMagazziniDaGruppoMagazzino_" & ObjMag.CodiceGruppo)
                                End If
                            End If

                            For Each Mag As Magazzino In ListaMagazzini

                                Dim ListaGiacenze As ArrayList = RecuperaListaGiacenzeDaUbicazione(DBData, DBDataTran, 0, ObjConfListaOri.UbicazioneOrigine, Rm.CodiceProdotto, Mag.Codice, True, TelnoVan.TelnoVan.BooleanFilter.NoValue)
                                If ListaGiacenze Is Nothing Then
                                    Throw New Exception("er_RecuperaListaGiacenzeDaUbicazione_" & ObjConfListaOri.UbicazioneOrigine & "_" & Rm.CodiceProdotto & "_" & Mag.Codice)
                                End If

                                ' Example: a row of 10 with 4 units at the origin location leaves
                                ' QtaDaSpostare at 6 and QtaGiaRientrata at 4. Zero and negative
                                ' stock are ignored.
                                For Each GiacUbi As GiacenzaUbicazione In ListaGiacenze
                                    If GiacUbi.Quantita > 0 Then
                                        QtaDaSpostare = QtaDaSpostare - GiacUbi.Quantita
                                        QtaGiaRientrata = QtaGiaRientrata + GiacUbi.Quantita
                                    End If
                                Next

                            Next

                        End If
                    End If
                End If

                Dim Prod As FunzioniProdotti.Prodotto
                If TableProdotti.ContainsKey(Rm.CodiceProdotto) Then
                    Prod = TableProdotti(Rm.CodiceProdotto)
                Else
                    Prod = FnProdotti.PrelevaProdotto(DBDataOri, Rm.CodiceProdotto, False, False)
                    If (Prod.Codice & "").Trim = "" Then
                        Throw New Exception("er_PrelevaProdotto_" & Rm.CodiceProdotto)
                    End If
                    TableProdotti.Add(Rm.CodiceProdotto, Prod)
                End If

                If QtaDaSpostare <= 0 Then Continue For

                ' The product's quality-control parameters supply the traceability setting used by
                ' the stock query below.
                Dim StrutturaParamDatiManovie As FunzioniProdotti.ParametriControlloQualita = FnProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBDataOri, Prod.Codice)

                'Prima mi preparola giacenza per prodotto fino alle ubicazioni
                Dim TableProdUbi As Hashtable = RecuperaGiacenzeProdottoUbicazione(DBDataOri, Rm.CodiceProdotto, ObjListaOri.MagazzinoOrigine, 0, 0, "", Ubi, True, StrutturaParamDatiManovie.Tracciabilita, "")
                If TableProdUbi Is Nothing Then
                    Throw New Exception("er_RecuperaGiacenzeProdottoUbicazione_" & Rm.CodiceProdotto)
                End If

                If TableProdUbi.ContainsKey(Rm.CodiceProdotto) Then

                    Dim ListaUbi As ArrayList = CType(TableProdUbi.Item(Rm.CodiceProdotto), ArrayList)
                    If ListaUbi Is Nothing Then
                        Throw New Exception("er_RecuperaGiacenzeProdottoUbicazione2_" & Rm.CodiceProdotto)
                    End If

                    Dim UbicazioneDocumento As New FunzioniMagazzino.Ubicazione

                    ' Stock entries are walked in the order returned. Each entry with a location
                    ' takes up to its own quantity until nothing is left to place.
                    For Each Giac As GiacenzaUbicazione In ListaUbi

                        If (Giac.Ubicazione & "").Trim <> "" Then
                            ' Example: the origin location holds 4 and QtaGiaRientrata is 4, so 4
                            ' - 4 = 0 and the entry is skipped, since that stock was already
                            ' counted as returned.
                            If Giac.Ubicazione = ObjConfListaOri.UbicazioneOrigine Then
                                'Questa ubicazine(se data) deve essere la prima da far spostare!!
                                If Giac.Quantita - QtaGiaRientrata <= 0 Then
                                    Continue For
                                End If
                            End If

                            ' Locations are cached under the upper-cased code, so codes that
                            ' differ only in case share one lookup.
                            If TableUbicazioni.ContainsKey(Giac.Ubicazione.ToUpper) Then
                                UbicazioneDocumento = TableUbicazioni(Giac.Ubicazione.ToUpper)
                            Else
                                UbicazioneDocumento = RecuperaUbicazione(DBDataOri, Giac.Ubicazione)
                                If (UbicazioneDocumento.Codice & "").Trim = "" Then
                                    Throw New Exception("er_RecuperaUbicazione_" & Giac.Ubicazione)
                                End If
                                TableUbicazioni.Add(Giac.Ubicazione.ToUpper, UbicazioneDocumento)
                            End If

                            Dim Ar As Area = New Area

                            ' Area records are cached by CodiceArea exactly as stored on the
                            ' location.
                            If TableAree.ContainsKey(UbicazioneDocumento.CodiceArea) Then
                                Ar = TableAree(UbicazioneDocumento.CodiceArea)
                            Else
                                Ar = RecuperaArea(DBDataOri, UbicazioneDocumento.CodiceArea)
                                If (Ar.Codice & "").Trim = "" Then
                                    Throw New Exception("er_RecuperaArea_" & UbicazioneDocumento.CodiceArea)
                                End If
                                TableAree.Add(UbicazioneDocumento.CodiceArea, Ar)
                            End If

                            ' With areas configured, stock in any other area is skipped, and that
                            ' quantity stays in QtaDaSpostare for later entries.
                            If ListaAree.Count > 0 Then
                                If ListaAree.Contains(Ar.Codice) = False Then
                                    Continue For
                                End If
                            End If

                            Dim CodiceListaConfiguarzione As String = ""
                            'Aggiunto il 05/07/2020: prima mi cerco la lista dedicata presente nella configurazione dell'area.
                            If (Ar.CodiceListaDedicataScarico & "").Trim <> "" Then
                                CodiceListaConfiguarzione = Ar.CodiceListaDedicataScarico
                            Else
                                If ConfDeriv.Codice <> "" Then
                                    CodiceListaConfiguarzione = ConfDeriv.Codice
                                End If
                            End If

                            If (CodiceListaConfiguarzione & "").Trim = "" Then
                                Throw New Exception("er_NoConfigurazioneLista")
                            End If

                            Dim ConfListaMov As New ListaMagazzinoDefault

                            'Prima di tutto me la cerco nella prima configurazione
                            If TableConfListe.ContainsKey(CodiceListaConfiguarzione) Then
                                ConfListaMov = TableConfListe(CodiceListaConfiguarzione)
                            Else
                                ConfListaMov = RecuperaConfigurazioneListaDefault(DBDataOri, CodiceListaConfiguarzione)
                                If (ConfListaMov.Codice & "").Trim = "" Then
                                    Throw New Exception("er_RecuperaConfigurazioneListaDefault_" & CodiceListaConfiguarzione)
                                End If

                                ' The cache key is the requested code, so later lookups of the
                                ' same code find it.
                                TableConfListe.Add(CodiceListaConfiguarzione, ConfListaMov)

                            End If

                            ' Key of the derived header for this configuration. It is reused from
                            ' TablePgoListe or created once below.
                            Dim ChiaveLista As Integer = 0

                            If TablePgoListe.ContainsKey(ConfListaMov.Codice) Then
                                ChiaveLista = TablePgoListe(ConfListaMov.Codice)
                            Else
                                ' The list number is drawn from the configuration's counter only
                                ' when a header is actually inserted, so configurations that
                                ' receive no rows consume no numbers.
                                Dim NumeroLista As String = RecuperaProssimoNumeroLista(DBData, DBDataTran, (ConfListaMov.CodiceContatore & "").Trim, True)
                                If (NumeroLista & "").Trim = "" Then
                                    Throw New Exception("er_RecuperaProssimoNumeroLista_" & (ConfListaMov.CodiceContatore & "").Trim)
                                End If
                                Dim DescrLista As String = (ConfListaMov.DescrizioneLista & "").Trim
                                ' The description built from the configuration goes through
                                ' CreaDescrizioneLista with HashDescrizioni. A False result aborts
                                ' the derivation.
                                If CreaDescrizioneLista(DescrLista, HashDescrizioni, True) = False Then
                                    Throw New Exception("er_CreaDescrizioneLista")
                                End If
                                ' The header takes the origin list's date and key as its source
                                ' and starts Aperta. It inherits the configuration's reopen type.
                                ' Here the entity comes from the chosen configuration, while the
                                ' ConfDeriv branches below pass the origin list's entity.
                                ChiaveLista = InserisciListaMovimentazione(DBData, DBDataTran, NumeroLista, ObjListaOri.Data, DescrLista, ConfListaMov.TipoLista, ConfListaMov.MagazzinoOrigine, ConfListaMov.MagazzinoDestinazione, "",
                                                                           "", ConfListaMov.CodiceEntita, ConfListaMov.Codice, ObjListaOri.Chiave, TipoListaChiaviOrigine.Nessuna, ConfListaMov.TipoRiaperturaListeDerivate, 0, StatoListaMovimentazione.Aperta)
                                If ChiaveLista <= 0 Then
                                    Throw New Exception("er_InserisciListaMovimentazione_" & ConfListaMov.Codice & "_" & Rm.CodiceProdotto)
                                End If
                                TablePgoListe.Add(ConfListaMov.Codice, ChiaveLista)
                            End If

                            ' Example: 6 still to place and 5 at this location gives 5 now and
                            ' leaves 1. A next location with 3 gives Min(1, 3) = 1.
                            Dim QtaDaSpostoSulleUbi As Decimal = Math.Min(QtaDaSpostare, Giac.Quantita)

                            Dim InserRiga As Integer = 0

                            'Prima cerco se esiste già una riga con lo stesso componente.
                            Dim StrutRiga As RigaListaMovimentazione = RecuperaRigaListaMovimentazioneDaChiaveListaProdotto(DBData, DBDataTran, ChiaveLista, Rm.CodiceProdotto)
                            ' If the derived list already has a row for this product, its quantity
                            ' is increased. Stock from several locations therefore collapses into
                            ' one row, whose locations come from the configuration rather than
                            ' from Giac.Ubicazione.
                            If StrutRiga.Chiave = 0 Then
                                InserRiga = InserisciRigaListaMovimentazione(DBData, DBDataTran, ChiaveLista, Prod.Codice, Prod.UnitaMisura, QtaDaSpostoSulleUbi, ConfListaMov.TipoLista,
                                                                          0, "", 0, 0, True, ConfListaMov.UbicazioneOrigine, ConfListaMov.UbicazioneDestinazione, Rm.MagazzinoOrigine, TipoListaChiaviOrigine.Nessuna)
                            Else
                                Dim NuovaQta As Decimal = StrutRiga.Quantita + QtaDaSpostoSulleUbi
                                If ModificaRigaListaMovimentazione(DBData, DBDataTran, StrutRiga.Chiave, StrutRiga.ChiaveLista, StrutRiga.Data, StrutRiga.MagazzinoOrigine, StrutRiga.MagazzinoDestinazione,
                                                                   StrutRiga.CodiceProdotto, StrutRiga.UM, NuovaQta, StrutRiga.TipoLista, StrutRiga.ChiaveOrigine, StrutRiga.ListaChiaviRigheOrigine, StrutRiga.ChiaveTestataLotto,
                                                                   StrutRiga.ChiaveLotto, True, StrutRiga.UbicazioneOrigine, StrutRiga.UbicazioneDestinazione, StrutRiga.TipoListaChiaviOrigine) = False Then
                                    Throw New Exception("er_ModificaRigaListaMovimentazione_" & Prod.Codice)
                                End If
                            End If


                            QtaDaSpostare = QtaDaSpostare - QtaDaSpostoSulleUbi

                            ' Stops scanning locations once the row's quantity is fully placed.
                            If QtaDaSpostare <= 0 Then Exit For
                        Else
                            ' Stock without a location is used only when no areas are configured.
                            ' The remaining quantity is inserted as a new row without merging into
                            ' an existing one.
                            If ListaAree.Count = 0 Then

                                ' Uses the same TablePgoListe entry as the other ConfDeriv
                                ' branches, so unlocated stock, leftovers and located stock under
                                ' ConfDeriv all share one header.
                                Dim ChiaveLista As Integer = 0

                                If TablePgoListe.ContainsKey(ConfDeriv.Codice) Then
                                    ChiaveLista = TablePgoListe(ConfDeriv.Codice)
                                Else
                                    Dim NumeroLista As String = RecuperaProssimoNumeroLista(DBData, DBDataTran, (ConfDeriv.CodiceContatore & "").Trim, True)
                                    If (NumeroLista & "").Trim = "" Then
                                        Throw New Exception("er_RecuperaProssimoNumeroLista_" & (ConfDeriv.CodiceContatore & "").Trim)
                                    End If
                                    Dim DescrLista As String = (ConfDeriv.DescrizioneLista & "").Trim
                                    If CreaDescrizioneLista(DescrLista, HashDescrizioni, True) = False Then
                                        Throw New Exception("er_CreaDescrizioneLista")
                                    End If
                                    ChiaveLista = InserisciListaMovimentazione(DBData, DBDataTran, NumeroLista, ObjListaOri.Data, DescrLista, ConfDeriv.TipoLista, ConfDeriv.MagazzinoOrigine, ConfDeriv.MagazzinoDestinazione, "",
                                                                               "", ObjListaOri.Entita, ConfDeriv.Codice, ObjListaOri.Chiave, TipoListaChiaviOrigine.Nessuna, ConfDeriv.TipoRiaperturaListeDerivate, 0, StatoListaMovimentazione.Aperta)
                                    If ChiaveLista <= 0 Then
                                        Throw New Exception("er_InserisciListaMovimentazione_" & ConfDeriv.Codice & "_" & Rm.CodiceProdotto)
                                    End If
                                    TablePgoListe.Add(ConfDeriv.Codice, ChiaveLista)
                                End If

                                Dim InserRiga As Integer = InserisciRigaListaMovimentazione(DBData, DBDataTran, ChiaveLista, Prod.Codice, Prod.UnitaMisura, QtaDaSpostare, ConfDeriv.TipoLista,
                                                                          0, "", 0, 0, True, ConfDeriv.UbicazioneOrigine, ConfDeriv.UbicazioneDestinazione, ObjListaOri.MagazzinoOrigine, TipoListaChiaviOrigine.Nessuna)
                                If InserRiga <= 0 Then
                                    Throw New Exception("er_InserisciRigaListaMovimentazione_" & ConfDeriv.Codice & "_" & Rm.CodiceProdotto)
                                End If

                                QtaDaSpostare = 0
                                Exit For

                            End If

                        End If

                    Next

                    ' Quantity left after every stock entry goes to ConfDeriv only when no areas
                    ' are configured. With areas, the remainder is not written to any list.
                    If QtaDaSpostare > 0 Then
                        If ListaAree.Count = 0 Then

                            Dim ChiaveLista As Integer = 0

                            If TablePgoListe.ContainsKey(ConfDeriv.Codice) Then
                                ChiaveLista = TablePgoListe(ConfDeriv.Codice)
                            Else
                                Dim NumeroLista As String = RecuperaProssimoNumeroLista(DBData, DBDataTran, (ConfDeriv.CodiceContatore & "").Trim, True)
                                If (NumeroLista & "").Trim = "" Then
                                    Throw New Exception("er_RecuperaProssimoNumeroLista_" & (ConfDeriv.CodiceContatore & "").Trim)
                                End If
                                Dim DescrLista As String = (ConfDeriv.DescrizioneLista & "").Trim
                                If CreaDescrizioneLista(DescrLista, HashDescrizioni, True) = False Then
                                    Throw New Exception("er_CreaDescrizioneLista")
                                End If
                                ChiaveLista = InserisciListaMovimentazione(DBData, DBDataTran, NumeroLista, ObjListaOri.Data, DescrLista, ConfDeriv.TipoLista, ConfDeriv.MagazzinoOrigine, ConfDeriv.MagazzinoDestinazione, "",
                                                                           "", ObjListaOri.Entita, ConfDeriv.Codice, ObjListaOri.Chiave, TipoListaChiaviOrigine.Nessuna, ConfDeriv.TipoRiaperturaListeDerivate, 0, StatoListaMovimentazione.Aperta)
                                If ChiaveLista <= 0 Then
                                    Throw New Exception("er_InserisciListaMovimentazione_" & ConfDeriv.Codice & "_" & Rm.CodiceProdotto)
                                End If
                                TablePgoListe.Add(ConfDeriv.Codice, ChiaveLista)
                            End If

                            Dim InserRiga As Integer = 0

                            Dim StrutRiga As RigaListaMovimentazione = RecuperaRigaListaMovimentazioneDaChiaveListaProdotto(DBData, DBDataTran, ChiaveLista, Rm.CodiceProdotto)
                            If StrutRiga.Chiave = 0 Then
                                InserRiga = InserisciRigaListaMovimentazione(DBData, DBDataTran, ChiaveLista, Prod.Codice, Prod.UnitaMisura, QtaDaSpostare, ConfDeriv.TipoLista,
                                                                          0, "", 0, 0, True, ConfDeriv.UbicazioneOrigine, ConfDeriv.UbicazioneDestinazione, Rm.MagazzinoOrigine, TipoListaChiaviOrigine.Nessuna)
                            Else
                                Dim NuovaQta As Decimal = StrutRiga.Quantita + QtaDaSpostare
                                If ModificaRigaListaMovimentazione(DBData, DBDataTran, StrutRiga.Chiave, StrutRiga.ChiaveLista, StrutRiga.Data, StrutRiga.MagazzinoOrigine, StrutRiga.MagazzinoDestinazione,
                                                                   StrutRiga.CodiceProdotto, StrutRiga.UM, NuovaQta, StrutRiga.TipoLista, StrutRiga.ChiaveOrigine, StrutRiga.ListaChiaviRigheOrigine, StrutRiga.ChiaveTestataLotto,
                                                                   StrutRiga.ChiaveLotto, True, StrutRiga.UbicazioneOrigine, StrutRiga.UbicazioneDestinazione, StrutRiga.TipoListaChiaviOrigine) = False Then
                                    Throw New Exception("er_ModificaRigaListaMovimentazione_" & Prod.Codice)
                                End If
                            End If

                        End If
                    End If

                Else

                    ' No stock entry exists for the product in the origin warehouse. Without
                    ' areas, a new row is inserted into the ConfDeriv list using the origin row's
                    ' full quantity Rm.Quantita.
                    If ListaAree.Count = 0 Then

                        Dim ChiaveLista As Integer = 0

                        If TablePgoListe.ContainsKey(ConfDeriv.Codice) Then
                            ChiaveLista = TablePgoListe(ConfDeriv.Codice)
                        Else
                            Dim NumeroLista As String = RecuperaProssimoNumeroLista(DBData, DBDataTran, (ConfDeriv.CodiceContatore & "").Trim, True)
                            If (NumeroLista & "").Trim = "" Then
                                Throw New Exception("er_RecuperaProssimoNumeroLista_" & (ConfDeriv.CodiceContatore & "").Trim)
                            End If
                            Dim DescrLista As String = (ConfDeriv.DescrizioneLista & "").Trim
                            If CreaDescrizioneLista(DescrLista, HashDescrizioni, True) = False Then
                                Throw New Exception("er_CreaDescrizioneLista")
                            End If
                            ChiaveLista = InserisciListaMovimentazione(DBData, DBDataTran, NumeroLista, ObjListaOri.Data, DescrLista, ConfDeriv.TipoLista, ConfDeriv.MagazzinoOrigine, ConfDeriv.MagazzinoDestinazione, "",
                                                                           "", ObjListaOri.Entita, ConfDeriv.Codice, ObjListaOri.Chiave, TipoListaChiaviOrigine.Nessuna, ConfDeriv.TipoRiaperturaListeDerivate, 0, StatoListaMovimentazione.Aperta)
                            If ChiaveLista <= 0 Then
                                Throw New Exception("er_InserisciListaMovimentazione_" & ConfDeriv.Codice & "_" & Rm.CodiceProdotto)
                            End If
                            TablePgoListe.Add(ConfDeriv.Codice, ChiaveLista)
                        End If

                        Dim InserRiga As Integer = InserisciRigaListaMovimentazione(DBData, DBDataTran, ChiaveLista, Prod.Codice, Prod.UnitaMisura, Rm.Quantita, ConfDeriv.TipoLista,
                                                                          0, "", 0, 0, True, ConfDeriv.UbicazioneOrigine, ConfDeriv.UbicazioneDestinazione, Rm.MagazzinoOrigine, TipoListaChiaviOrigine.Nessuna)
                        If InserRiga <= 0 Then
                            Throw New Exception("er_InserisciRigaListaMovimentazione_" & ConfDeriv.Codice & "_" & Rm.CodiceProdotto)
                        End If

                    End If

                End If

            Next

            ' The origin list becomes Attesa only when at least one derived header was created in
            ' this call and the configuration does not ignore waiting. Otherwise it is written
            ' back as Aperta.
            If TablePgoListe.Count > 0 AndAlso ObjConfListaOri.IgnoraStatoAttesa = False Then
                If Not SettaStatoListaMovimentazione(DBData, DBDataTran, ObjListaOri.Chiave, StatoListaMovimentazione.Attesa) Then
                    Throw New Exception("er_ImpostaStatoListaMovimentazione_" & ObjListaOri.Chiave)
                End If
            Else
                'Utilizzo questa variabile come serialzzazione del processo. L'ho fatto in seguito ad un problema riscontrato da parte di un cliente.
                If Not SettaStatoListaMovimentazione(DBData, DBDataTran, ObjListaOri.Chiave, StatoListaMovimentazione.Aperta) Then
                    Throw New Exception("er_ImpostaStatoListaMovimentazione_" & ObjListaOri.Chiave)
                End If
            End If

            'Disabilito che sia stato già derivata.
            Dim ListaCampi As New System.Collections.Specialized.StringCollection
            ' Restricts the flag update to the origin list's row by its key.
            ListaCampi.Add("CHIAVE=" & ObjListaOri.Chiave)

            ' Writes NonRiaprire into the TIPORIAPERTURALISTEDERIVATE field of the origin list in
            ' dt_maga_list, inside the caller's transaction.
            Utility.SetFlag(DBData, DBDataTran, "dt_maga_list", TipoRiaperturaLista.NonRiaprire, "TIPORIAPERTURALISTEDERIVATE", ListaCampi)

            'NON SI CHIUDE PIù  LA LISTA!!!!

            DBDataOri.Close()

            Return True

        Catch ex As Exception
            ' Failures are logged with the current user and reported as False. Partial inserts
            ' remain in DBDataTran for the caller to roll back.
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            ' Covers early returns and exceptions, which leave the read connection open.
            If DBDataOri.State <> ConnectionState.Closed Then
                DBDataOri.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Standalone version: opens its own connection and transaction, runs the transactional
    ''' overload, and commits only if it returns True.
    ''' </summary>
    Public Function ModificaListaMovimentazione(Chiave As Integer, Numero As String, Data As Integer, Descrizione As String, Tipo As TipoListaMovimentazione, MagazzinoOrigine As String, MagazzinoDestinazione As String, Magazziniere As String, StatoLista As StatoListaMovimentazione, Entita As String, TipoChiaviOrigine As TipoListaChiaviOrigine, DataMovimenti As Integer) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            ' A False result from the inner overload, which has already logged its own error, is
            ' turned into an exception so the rollback path runs.
            If ModificaListaMovimentazione(DBData, DBDataTran, Chiave, Numero, Data, Descrizione, Tipo, MagazzinoOrigine, MagazzinoDestinazione, Magazziniere, StatoLista, Entita, TipoChiaviOrigine, DataMovimenti) = False Then
                Throw New Exception("er_ModificaListaMovimentazione_" & Chiave)
            End If

            DBDataTran.Commit()

            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                ' The transaction is Nothing when opening the connection failed, so there is
                ' nothing to roll back in that case.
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
    ''' Updates one header row of dt_maga_list through the caller's transaction. Success means
    ''' exactly one row changed.
    ''' </summary>
    Public Function ModificaListaMovimentazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer, Numero As String, Data As Integer, Descrizione As String, Tipo As TipoListaMovimentazione, MagazzinoOrigine As String, MagazzinoDestinazione As String, Magazziniere As String, StatoLista As StatoListaMovimentazione, Entita As String, TipoChiaviOrigine As TipoListaChiaviOrigine, DataMovimenti As Integer) As Boolean

        Try

            ' Numeric and enum values are concatenated into the SQL as literals. Strings go
            ' through ODBC "?" placeholders, which are bound by position.
            Dim StrSql As String = "UPDATE dt_maga_list"
            ' The timestamp comes from the database server, and PWUTENTE and PWPROGRAMMA record
            ' the current login and application.
            StrSql &= " SET PWDATA=CURRENT_TIMESTAMP,"
            StrSql = StrSql & " PWUTENTE=?,"
            StrSql = StrSql & " PWPROGRAMMA=?,"
            StrSql = StrSql & " NUMERO=?,"
            StrSql = StrSql & " DATA=" & Data & ","
            StrSql = StrSql & " DESCRIZIONE=?,"
            StrSql = StrSql & " TIPO=" & CInt(Tipo) & ","
            StrSql = StrSql & " MAGAZZINOORIGINE=?,"
            StrSql = StrSql & " MAGAZZINODESTINAZIONE=?,"
            StrSql = StrSql & " MAGAZZINIERE=?,"
            StrSql = StrSql & " STATOLISTA=" & CInt(StatoLista) & ","
            StrSql = StrSql & " ENTITA=?,"
            StrSql = StrSql & " TIPOCHIAVIORIGINE =" & CInt(TipoChiaviOrigine) & ","
            StrSql = StrSql & " DATAMOVIMENTI =" & DataMovimenti
            ' Rows with no company, or with the current login's company, can be updated. Rows of
            ' other companies count as not found.
            StrSql = StrSql & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            StrSql = StrSql & " AND CHIAVE=" & Chiave

            Dim Cmd As New OdbcCommand(StrSql, DBdata, DBdataTran)
            ' ODBC ignores parameter names, so these AddWithValue calls must stay in the same
            ' order as the "?" marks above. Each value is concatenated with "" so that Nothing is
            ' sent as an empty string.
            Cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Cmd.Parameters.AddWithValue("@NUMERO", Numero & "")
            Cmd.Parameters.AddWithValue("@DESCRIZIONE", Descrizione & "")
            Cmd.Parameters.AddWithValue("@MAGAZZINOORIGINE", MagazzinoOrigine & "")
            Cmd.Parameters.AddWithValue("@MAGAZZINODESTINAZIONE", MagazzinoDestinazione & "")
            Cmd.Parameters.AddWithValue("@MAGAZZINIERE", Magazziniere & "")
            Cmd.Parameters.AddWithValue("@ENTITA", Entita & "")
            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            ' Zero rows, meaning an unknown key or another company, or more than one row makes the
            ' method log and return False.
            If Cmd.ExecuteNonQuery() <> 1 Then
                Throw New Exception("er_ModificaListaMovimentazione_" & Chiave)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

End Class
End Namespace
